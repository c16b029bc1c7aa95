' Burial plots (Best, BestFuhrpark), energy areas (BHF) and estates (LIG).
Public Class EstateTests

  ''' <summary>
  ''' BEST_LINK ties persons (id with a P prefix) to plots by role code, with optional
  ''' yyyyMMddHHmmss start and end times. P0000009 has no BEST_PERSON row. BEST_BAUM is keyed by a
  ''' plot key without its last segment.
  ''' </summary>
  Private Const Graves As String = "
    INSERT INTO BEST_PERSON VALUES ('0000001', 'Muster', 'Max'), ('0000002', 'Roth', 'Ida'), ('0000003', 'Kurz', 'Kai');
    INSERT INTO BEST_LINK VALUES ('P0000001', '000500-01-001-02-03', 'X40', '20200101000000', '20400101000000'), ('P0000002', '000500-01-001-02-03', 'X60', '20200101000000', NULL),
      ('P0000003', '000500-01-001-02-03', 'X70', NULL, NULL), ('P0000009', '000500-01-001-02-03', 'X40', NULL, NULL),
      ('P0000002', '000500-01-002-0005-07', 'X50', '20210301000000', '20310301000000');
    INSERT INTO BEST_BAUM VALUES ('000500-01-002-0005', 'gut', 'Eiche');"

  Private Shared Function GraveOptions(host As Host) As PropertyPublishSessionOptions
    ' Four distinct objects; the last key is listed twice, and the gewerk 502 object has a
    ' trailing LI on its last segment.
    Return host.DocumentOptions({"500", "000500-01-001-02-03"}, {"500", "000500-01-002-0005-07"}, {"502", "000500-01-001-02-012LI"}, {"500", "000500-02-003-04"}, {"500", "000500-02-003-04"})
  End Function

  <Fact>
  Public Sub Graves_PublishPersonListsAndLocationPartsByCategory()
    Dim host As New Host(Graves)
    Dim result = host.Publish(GraveOptions(host), New BestDataProvider())

    ' X40 rows land in BEST_Kunden as last name and first name, then both dates as yyyy.MM.dd,
    ' each entry ending in "; ". The P0000009 link yields no entry.
    Assert.Equal("Muster Max, 2020.01.01 - 2040.01.01; ", Host.Value(result, "000500-01-001-02-03", "BEST_Kunden"))
    Assert.NotNull(result("000500-01-001-02-03").First().Converter)
    ' Segments lose their leading zeros, so 02 becomes 2 and 03 becomes 3.
    Assert.Equal({"1", "2", "3"}, {"BEST_Bereich", "BEST_Spalte", "BEST_Reihe"}.Select(Function(n) Host.Value(result, "000500-01-001-02-03", n)))
    ' Quality and species come from the BEST_BAUM row for 000500-01-002-0005, the plot key without
    ' its last segment.
    Assert.Equal({"5", "7", "gut", "Eiche"}, {"BEST_Baum", "BEST_Platz", "BEST_Qualität", "BEST_Baumart"}.Select(Function(n) Host.Value(result, "000500-01-002-0005-07", n)))
    ' The last segment 012LI splits into row 12 and the place links.
    Assert.Equal({"12", "links"}, {"BEST_Reihe", "BEST_Platz"}.Select(Function(n) Host.Value(result, "000500-01-001-02-012LI", n)))
    Assert.Equal({"2", "4"}, {"BEST_Bereich", "BEST_Grab"}.Select(Function(n) Host.Value(result, "000500-02-003-04", n)))
    ' Although the options list this object twice, it gets five properties in total.
    Assert.Equal(5, result("000500-02-003-04").Count)
  End Sub

  <Fact>
  Public Sub Graves_ListPersonsByRoleWithDatesOnlyWhenBothAreSet()
    Dim host As New Host(Graves)
    Dim result = host.Publish(GraveOptions(host), New BestDataProvider())

    ' The X60 row has a start but no end, so the entry carries only the name. The X70 row for the
    ' same plot appears in none of the asserted lists.
    Assert.Equal("Roth Ida; ", Host.Value(result, "000500-01-001-02-03", "BEST_Bestatteter"))
    ' A role with no persons gives an empty string rather than Nothing.
    Assert.Equal("", Host.Value(result, "000500-01-001-02-03", "BEST_Interessenten"))
    ' An X50 link with both dates lands in BEST_Interessenten in the dated form.
    Assert.Equal("Roth Ida, 2021.03.01 - 2031.03.01; ", Host.Value(result, "000500-01-002-0005-07", "BEST_Interessenten"))
  End Sub

  <Fact>
  Public Sub Fleet_PublishesTheListsOfItsGravesAndClearsItsOldData()
    Dim host As New Host(Graves)
    host.Sink.AddData("BestFuhrparkDataProvider", "alt", New Dictionary(Of String, PropertyValue) From {{"X", New PropertyValue("X", "", "", "", "", "System.String")}})
    Dim session = host.Sink.CreateSession()
    session.Publish(GraveOptions(host))

    Dim provider As New BestFuhrparkDataProvider()
    provider.PublishAll(session)

    Dim result = host.Sink.GetProperties()
    ' Only the three gewerk 500 plots are keys; the 502 object is absent and the duplicated plot
    ' appears once. Names drop the BEST_ prefix.
    Assert.Equal({"000500-01-001-02-03", "000500-01-002-0005-07", "000500-02-003-04"}, result.Keys.ToArray())
    Assert.Equal("Muster Max, 2020.01.01 - 2040.01.01; ", Host.Value(result, "000500-01-001-02-03", "Kunden"))
    Assert.Equal("Eiche", Host.Value(result, "000500-01-002-0005-07", "Baumart"))

    ' A hand-made row with the columns PublishData reads, to test the row path without the person
    ' tables.
    Dim rows = host.DS.RunQuery("SELECT 'A-1-001' AS RKV_ID, 'K; ' AS Kunde, '' AS Interessent, '' AS Bestatteter")
    provider.PublishData(session, rows.Select())
    ' The three list columns become Kunden, Interessenten and Bestatteter, in that order.
    Assert.Equal({"Kunden", "Interessenten", "Bestatteter"}, host.Sink.GetProperties()("A-1-001").Select(Function(p) p.Name))
  End Sub

  <Fact>
  Public Sub EnergyAreas_PublishEachAreaAndCountAMissingPercentAsNone()
    Dim host As New Host("
      INSERT INTO t_em_energieflaechen_bereiche VALUES (1, 'Heizung'), (2, 'Kühlung');
      INSERT INTO t_em_energieflaechen VALUES ('000014-001-106-0001', 1, 50, '21', 'ok'), ('000014-001-106-0001', 2, NULL, '', '');")
    Dim result = host.Publish(host.DocumentOptions({"49", "000014-001-106-0001"}), New BHFDataProvider())

    ' Each name is the field word plus the area's name. A set percent yields Zustand Ja.
    Assert.Equal({"50", "21", "ok", "Ja"}, {"ProzentHeizung", "TemperaturHeizung", "AnmerkungHeizung", "ZustandHeizung"}.Select(Function(n) Host.Value(result, "000014-001-106-0001", n)))
    ' The NULL percent is published as 0, and Zustand becomes Nein.
    Assert.Equal({"0", "Nein"}, {"ProzentKühlung", "ZustandKühlung"}.Select(Function(n) Host.Value(result, "000014-001-106-0001", n)))
    Assert.Equal("Eigenschaftenfärbung", Host.Events.Single().Receiver)
  End Sub

  ''' <summary>
  ''' The estate name has surrounding spaces. T_OBJEKT and T_GESCHOSS each hold a row keyed one
  ''' level too short. Parcel element 4712's last column has no GNR part. Of the sections, 7 and 8
  ''' lie on parcel 01234 56/1 and section 3 on parcel 99.
  ''' </summary>
  Private Const Estates As String = "
    INSERT INTO T_LIEGENSCHAFT VALUES ('000014', ' Campus Nord ', 'WK1');
    INSERT INTO T_OBJEKT VALUES ('000014-001', 'Haus A'), ('000014', 'nicht diese');
    INSERT INTO T_GESCHOSS VALUES ('000014-001-106', 'EG'), ('000014-001', 'nicht dieses');
    INSERT INTO T_WEBPLAN VALUES ('00000000-0000-0000-0000-000000000009', 9);
    INSERT INTO T_WEBPLAN_ELEMENT VALUES ('00000000-0000-0000-0000-000000000009', 9, '000014-001-106-0001', 'K1', '', 49, ''),
      ('00000000-0000-0000-0000-000000000009', 9, '4711', '4711', '', 206, 'KG=01234;GNR=56/1'), ('00000000-0000-0000-0000-000000000009', 9, '4712', '4712', '', 206, 'KG=01234');
    INSERT INTO T_LIEG_ZUW_GRST VALUES ('000014', '01234', '56/1');
    INSERT INTO LDB_TBLGrundstueck VALUES ('01234', '56/1', 'Anmerkung');
    INSERT INTO LDB_TBLBenuetzArt VALUES (1, 'vermietet');
    INSERT INTO LDB_TBLNutzung VALUES (1, 'Wohnen');
    INSERT INTO LDB_TBLBenuetzAbschn VALUES (7, 'EZ1', 120.5, '01234', '56/1', 'Bau', 'Wohnbau', 1, 1), (3, 'EZ9', 9, '01234', '99', '', '', NULL, NULL), (8, 'EZ1', 30, '01234', '56/1', 'Grün', '', 1, NULL);"

  <Fact>
  Public Sub Estates_NameEachElementsEstateObjectAndFloorFirstNameWinning()
    Dim host As New Host(Estates)
    ' The second object, 000014-002, matches no T_OBJEKT row.
    Dim result = host.Publish(host.DocumentOptions({"49", "000014-001-106-0001"}, {"49", "000014-002"}), New LIGDataProvider())

    ' The estate, object and floor are found by the key prefixes 000014, 000014-001 and
    ' 000014-001-106. The estate name is trimmed, and the shorter-keyed decoy rows are not used.
    Assert.Equal({"Campus Nord", "Haus A", "EG"}, {"LIG_LiegName", "LIG_ObjName", "LIG_GesName"}.Select(Function(n) Host.Value(result, "000014-001-106-0001", n)))
    ' With no matching object or floor row, only the estate name is published.
    Assert.Equal({"LIG_LiegName"}, result("000014-002").Select(Function(p) p.Name))
  End Sub

  <Fact>
  Public Sub Estates_ReadTheNamesAgainAfterARunThatFailedOnThem()
    ' Adds a second floor row with a NULL name alongside the element's floor.
    Dim host As New Host(Estates & "INSERT INTO T_GESCHOSS VALUES ('000014-001-105', NULL);")
    Dim options = host.DocumentOptions({"49", "000014-001-106-0001"})
    Dim session = host.Sink.CreateSession()
    Dim provider As New LIGDataProvider()
    session.Publish(options)
    provider.PublishAll(session)
    ' Filling in the NULL between two runs on the same session and provider.
    host.DS.ExecuteScript("UPDATE T_GESCHOSS SET NAME = 'UG' WHERE NAME IS NULL;")

    provider.PublishAll(session)

    ' The second run still publishes EG, the name of the element's own floor.
    Assert.Equal("EG", Host.Value(host.Sink.GetProperties(), "000014-001-106-0001", "LIG_GesName"))
  End Sub

  <Fact>
  Public Sub Parcels_NumberTheSectionsOfEachParcelInProjectMode()
    Dim host As New Host(Estates)
    Dim result = host.Publish(host.ProjectOptions(9), New LIGDataProvider())

    ' Parcel 4711's KG and GNR match the T_LIEG_ZUW_GRST row, which gives estate 000014; WK1 comes
    ' from that estate's T_LIEGENSCHAFT row.
    Assert.Equal({"000014", "WK1"}, {"LIG_GRST_LIEGID", "LIG_GRST_Wirtschaftskoerper"}.Select(Function(n) Host.Value(result, "4711", n)))
    ' Sections 7 and 8 of 56/1 get the numbers 1 and 2 in ascending id order. Usage id 1 resolves
    ' to Wohnen; section 8 has no usage id.
    Assert.Equal({"7", "120.5", "Wohnen", "8", "30"}, {"LIG_GRST_Abschnitt1", "LIG_GRST_Flaeche1", "LIG_GRST_Nutzung1", "LIG_GRST_Abschnitt2", "LIG_GRST_Flaeche2"}.Select(Function(n) Host.Value(result, "4711", n)))
    Assert.Null(Host.Value(result, "4711", "LIG_GRST_Abschnitt3"))
    ' Element 4712 has only KG, so it gets no key.
    Assert.False(result.ContainsKey("4712"))
  End Sub

End Class
