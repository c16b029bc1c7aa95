-- Sample data for the README's start command: one floor (000014-001-106) with three rooms.
INSERT INTO T_FM_LOOKUP (ID, NAME) VALUES (1, 'Blau'), (2, 'Gelb');
INSERT INTO T_FM_RAUM_BEZ (RKV_ID, BEZ, BEZ2, COLOR_ID) VALUES
  ('000014-001-106-0001', 'Besprechung', 'Raum A', 1),
  ('000014-001-106-0002', 'Büro', 'Raum B', 2),
  ('000014-001-106-0003', 'Teeküche', '', NULL);
