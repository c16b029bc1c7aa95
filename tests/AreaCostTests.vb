' Areas (FL), cost centres (KOST, Markup) and cleaning (Rein).
Public Class AreaCostTests

  ''' <summary>
  ''' Floor 000014-001-106 has area versions 4 (flag 1) and 5 (flag 0), cost version 6 and cleaning
  ''' versions 7 (flag 1) and 8 (flag 0); room 0001 has 10 m2 with three cost shares of 33.333 %,
  ''' and room 0002 has 30 m2 with two rows of centre 11 at 60 and 40 %.
  ''' </summary>
  Private Const Floor As String = "
    INSERT INTO T_FM_VERSION VALUES (4, 3, '000014-001-106', 'F1', 'Flächen', 1), (5, 3, '000014-001-106', 'F2', 'Plan', 0), (6, 4, '000014-001-106', 'K1', 'Kosten', 1),
      (7, 5, '000014-001-106', 'R1', 'Reinigung', 1), (8, 5, '000014-001-106', 'R0', 'alt', 0);
    INSERT INTO QRR_RAUM VALUES ('000014-001-106-0001', '1.01', 'T1', 'Büro', 10.0, 2), ('000014-001-106-0002', '1.02', 'T2', 'Lager', 30.0, 1);
    INSERT INTO T_FLNUTZ VALUES ('BU', 1, 'Büroarbeit', 'NF2', '2', '1', 'Nutzfläche', '', '', '', 'NF', '', '', ''), ('BU', 2, 'Büro', 'B', '7', '3', '', '', '', '', '', '', '', '');
    INSERT INTO T_FM_BELEGFLAECHE VALUES ('000014-001-106-0001', 4, 'BU', 'Ja', '2024-03-01', 'Nord', ''), ('000014-001-106-0001', 5, 'BU', 'Nein', NULL, '', '');
    INSERT INTO T_KOSTEN VALUES ('11', 'Vertrieb', 'Verkauf', '', 'Zentral'), ('12', 'Technik', NULL, '', 'Zentral'), ('13', 'Lager', NULL, '', 'Zentral');
    INSERT INTO T_FM_BELEGKOSTEN VALUES ('000014-001-106-0001', '11', 6, 33.333, NULL), ('000014-001-106-0001', '12', 6, 33.333, NULL), ('000014-001-106-0001', '13', 6, 33.333, NULL),
      ('000014-001-106-0002', '11', 6, 60, NULL), ('000014-001-106-0002', '11', 6, 40, NULL);
    INSERT INTO T_REIN_BER VALUES (1, 'Büros');
    INSERT INTO T_REIN_KAT VALUES (10, 1, 'Standard');
    INSERT INTO T_REIN_RAUM (RKV_ID, VERS_ID, REINKAT_ID, CHDAT, CHNAME, CHUID, CRDAT, RAUM_REIN_INT, RAUM_REIN_INT_EINHEIT) VALUES
      ('000014-001-106-0001', 7, 10, '2024-05-02 10:00:00', 'Meier', 5, '2023-01-15', '2', 'W'), ('000014-001-106-0002', 7, NULL, '2024-05-02', 'Meier', 5, '2023-01-15', NULL, NULL),
      ('000014-001-106-0001', 8, 10, '2020-05-02', 'Alt', 1, '2020-01-15', '9', 'W');"

  ''' <summary>
  ''' Both rooms go in as document elements of trade 49.
  ''' </summary>
  Private Shared Function Options(host As Host) As PropertyPublishSessionOptions
    Return host.DocumentOptions({"49", "000014-001-106-0001"}, {"49", "000014-001-106-0002"})
  End Function

  <Fact>
  Public Sub Areas_PublishEveryVersionWithTheNormInTheQuery()
    Dim host As New Host(Floor)
    Dim provider As New FLDataProvider() With {.Norm = 2}
    Dim result = host.Publish(Options(host), provider)

    ' Version 5 is published too although its flag is 0, so area data is expected for every
    ' version, not only the flagged one.
    Assert.Equal({"4", "5"}, result("000014-001-106-0001").Where(Function(p) p.Name = "FLVersID").Select(Function(p) p.Value.ToString()))
    ' With Norm 2 the expected text comes from the norm-2 T_FLNUTZ row for code BU, its code parts
    ' 7 and 3 joined by a dot.
    Assert.Equal("Büro (7.3)", Host.Value(result, "000014-001-106-0001", "FLNutzMitCode"))
    Assert.Equal(FLDataProvider.NOFLDate, Host.Value(result, "000014-001-106-0001", "FLDate"))
  End Sub

  <Fact>
  Public Sub Areas_TakeQuotedListsAsTheyAreAndQuoteOtherIds()
    ' The extra area row belongs to an id that holds an apostrophe, doubled inside the SQL
    ' literal.
    Dim host As New Host(Floor & "INSERT INTO T_FM_BELEGFLAECHE VALUES ('O''Neil', 4, 'BU', 'Ja', NULL, '', '');")
    Dim session = host.Sink.CreateSession()
    session.Publish(Options(host))
    Dim provider As New FLDataProvider()

    ' A list already starting with a quote is expected to be used as given, so only room 0001, the
    ' one room with a version-4 area row, comes out, and X matches nothing.
    provider.PublishAllInternal(4, True, "'000014-001-106', 'X'", session)
    ' A bare id is expected to be quoted with its apostrophe doubled, so it finds its own row.
    provider.PublishAllInternal(4, True, "O'Neil", session)

    Assert.Equal({"000014-001-106-0001", "O'Neil"}, host.Sink.GetProperties().Keys.ToArray())
  End Sub

  <Fact>
  Public Sub Areas_WithoutCodeColumnsPublishNoCodeProperties()
    Dim host As New Host("")
    Dim session = host.Sink.CreateSession()
    ' The row has no code columns, so the expected list below carries no FLNutzMitCode.
    Dim rows = host.DS.RunQuery("SELECT 'R1' AS RKV_ID, 'K' AS FLNUTZ_KAT_Kombi, 'T' AS FLNUTZ_TEXT_Kombi, '' AS mietflaeche, NULL AS CHDAT, '' AS Bauteil, " &
                                "'' AS vermietet_kommentar, 'V' AS Version, 'N' AS Name, 1 AS VersionID, '' AS FLNUTZKAT_TEXT1, '' AS FLNUTZKAT_TEXT2, '' AS FLNUTZKAT_TEXT3, " &
                                "'' AS FLNUTZKAT_TEXT4, '' AS flnutz_kat_eb1, '' AS flnutz_kat_eb2, '' AS flnutz_kat_eb3, '' AS flnutz_kat_eb4")

    Call New FLDataProvider().PublishData(session, rows.Select())

    Assert.Equal({"FLNutzKat", "FLNutz", "FLMietflaeche", "FLDate", "FLBTTEXT", "FLKommentar", "FLVersion", "FLVersName", "FLVersID"},
                 host.Sink.GetProperties()("R1").Select(Function(p) p.Name))
  End Sub

  <Fact>
  Public Sub CostCentres_GiveTheRoundingGapToTheLargestShareAndMarkSeveral()
    ' Room 0003 is added without area (FLAECHE NULL) and with one 100 % share, so its KOSTS2 line
    ' is expected to have no m2 part.
    Dim host As New Host(Floor & "INSERT INTO QRR_RAUM (RKV_ID) VALUES ('000014-001-106-0003'); INSERT INTO T_FM_BELEGKOSTEN VALUES ('000014-001-106-0003', '12', 6, 100, NULL);")
    Dim result = host.Publish(Options(host), New KOSTDataProvider())

    ' More than one cost centre on room 0001 gives the marker **MB** instead of a centre name.
    Assert.Equal("**MB**", Host.Value(result, "000014-001-106-0001", "KOST"))
    ' The three 33.333 shares round to 33.33 and would sum to 99.99, so the 0.01 gap is expected
    ' on the first of the equal largest shares, giving 33.34; the 10 m2 split the same way into
    ' 3.34, 3.33 and 3.33.
    Assert.Equal("Vertrieb (33.34), Technik (33.33), Lager (33.33)", Host.Value(result, "000014-001-106-0001", "KOSTS"))
    Assert.Equal("KSt0: 11 33.34% 3.34m2" & vbCrLf & "KSt1: 12 33.33% 3.33m2" & vbCrLf & "KSt2: 13 33.33% 3.33m2",
                 Host.Value(result, "000014-001-106-0001", "KOSTS2"))
    ' The two rows of centre 11 on room 0002, 60 and 40 %, are expected merged into one line of
    ' 100 % carrying the whole 30 m2.
    Assert.Equal("Vertrieb", Host.Value(result, "000014-001-106-0002", "KOST"))
    Assert.Equal("KSt0: 11 100.00% 30.00m2", Host.Value(result, "000014-001-106-0002", "KOSTS2"))
    Assert.Equal("KSt0: 12 100.00%", Host.Value(result, "000014-001-106-0003", "KOSTS2"))
  End Sub

  <Fact>
  Public Sub CostCentres_QuoteEachFormOfGesIds()
    Dim host As New Host(Floor & "INSERT INTO QRR_RAUM (RKV_ID, FLAECHE) VALUES ('A''B', 5); INSERT INTO T_FM_BELEGKOSTEN VALUES ('A''B', '12', 6, 100, NULL);")
    Dim session = host.Sink.CreateSession()
    session.Publish(Options(host))
    Dim provider As New KOSTDataProvider()

    ' Spaces around the comma still make a quoted list, giving both rooms of the floor and room
    ' A'B; without the comma nothing is expected, and the bare A'B is quoted like any other id.
    provider.PublishAllInternal(6, True, "'000014-001-106' , 'A''B'", session)
    Assert.Equal({"000014-001-106-0001", "000014-001-106-0002", "A'B"}, host.Sink.GetProperties().Keys.ToArray())
    host.Sink.ClearAll()
    provider.PublishAllInternal(6, True, "'000014-001-106' 'A''B'", session)
    Assert.Empty(host.Sink.GetProperties())
    provider.PublishAllInternal(6, True, "A'B", session)
    Assert.Equal({"A'B"}, host.Sink.GetProperties().Keys.ToArray())
  End Sub

  <Fact>
  Public Sub CostCentreRows_PublishedByMarkupGetAnEmptySetAndColouring()
    Dim host As New Host("")
    Dim rows = host.DS.RunQuery("SELECT 'R1' AS RKV_ID UNION ALL SELECT 'R2'")

    Call New MarkupDataProvider().PublishData(host.Sink.CreateSession(), rows.Select())

    ' Markup is expected to publish no properties for these rows, yet still send one colouring
    ' event with FLMan as sender.
    Assert.Empty(host.Sink.GetProperties())
    Assert.Equal("FLMan", Host.Events.Single().Sender)
  End Sub

  <Fact>
  Public Sub Cleaning_PublishesCurrentVersionsAndMarksRoomsWithoutCategory()
    Dim host As New Host(Floor)
    Dim result = host.Publish(Options(host), New ReinDataProvider())

    ' Only version 7, flagged 1, is expected; version 8 with flag 0 is left out, although it also
    ' belongs to room 0001.
    Assert.Equal({"R1"}, result("000014-001-106-0001").Where(Function(p) p.Name = "REINVersion").Select(Function(p) p.Value.ToString()))
    ' Interval 2 and unit W are joined as 2xW, and the stamp 2024-05-02 10:00:00 is shown as its
    ' date alone, day first.
    Assert.Equal("2xW", Host.Value(result, "000014-001-106-0001", "REINInt"))
    Assert.Equal("02.05.2024", Host.Value(result, "000014-001-106-0001", "REINChangedt"))
    ' Room 0002's cleaning row has no category, so its assignment reads Nein and its category
    ' shows the marker **ND**.
    Assert.Equal("Nein", Host.Value(result, "000014-001-106-0002", "REINZuweisung"))
    Assert.Equal("**ND**", Host.Value(result, "000014-001-106-0002", "REINKat"))
  End Sub

  <Fact>
  Public Sub DeniedRead_PublishesNoRowsButStillColours()
    ' The three policy rows carry no GESID, so for these three names they deny read on every
    ' floor.
    Dim host As New Host(Floor & "INSERT INTO SEC_POLICY VALUES ('Flaechenmanagement', NULL, 0, 0, 0), ('Kostenstellen_Bestand', NULL, 0, 0, 0), ('Reinigungsmanagement', NULL, 0, 0, 0);")
    Dim result = host.Publish(Options(host), New FLDataProvider(), New KOSTDataProvider(), New ReinDataProvider())

    ' No rows are published, yet each provider still sends its colouring event, giving one
    ' distinct sender per provider.
    Assert.Empty(result)
    Assert.Equal({"FLMan", "KOSTMan", "REINMan"}, Host.Events.Where(Function(e) e.Receiver = "Eigenschaftenfärbung").Select(Function(e) e.Sender).Distinct())
  End Sub

End Class
