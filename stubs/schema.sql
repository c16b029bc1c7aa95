-- Stand-in for the host's SQL Server database: its tables as far as the project's SQL and the
-- stand-ins read them, in SQLite. Schemas rkv, torterio_dox, BGH and sys are attached databases.

-- Security policies (Secure.Interface stand-in); GESID NULL applies to every floor.
CREATE TABLE SEC_POLICY (NAME NVARCHAR(200), GESID NVARCHAR(50), ALLOW_READ BIT, ALLOW_WRITE BIT, GROUP_LEVEL INT);

-- Web plans of projects and their element rows.
CREATE TABLE T_WEBPLAN (ID UNIQUEIDENTIFIER, PROJECT_ID INT);
CREATE TABLE T_WEBPLAN_ELEMENT (WEBPLAN_ID UNIQUEIDENTIFIER, ProjectID INT, RKV_ID NVARCHAR(50), RKV_KEY NVARCHAR(50), HID NVARCHAR(200), GEWERK_ID INT, ATTRIBUTES NVARCHAR(4000));

-- Stored procedures: a row per procedure, its body the SQL it runs with its parameters.
CREATE TABLE sys.procedures (name NVARCHAR(200), body NVARCHAR(4000));

-- Door signs.
CREATE TABLE T_FM_LOOKUP (ID INT, NAME NVARCHAR(200));
CREATE TABLE T_FM_RAUM_BEZ (RKV_ID NVARCHAR(50), BEZ NVARCHAR(200), BEZ2 NVARCHAR(200), COLOR_ID INT);
