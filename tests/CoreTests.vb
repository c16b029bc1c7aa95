' The publishing core: sink, session and options, as the host joins them.
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.XMLStructure.XMLDocument

Public Class CoreTests

  ''' <summary>
  ''' Room 0001 of floor 106 points at colour 1 in T_FM_LOOKUP, and room 0001 of floor 107 has a
  ''' NULL colour id.
  ''' </summary>
  Private Const DoorSigns As String = "
    INSERT INTO T_FM_LOOKUP VALUES (1, 'Blau');
    INSERT INTO T_FM_RAUM_BEZ VALUES ('000014-001-106-0001', 'Büro', 'A', 1), ('000014-001-107-0001', 'Lager', 'B', NULL);"

  ''' <summary>
  ''' Project 7's plan holds room 0001 in trade 49 with two attributes, one of them empty, room 0002
  ''' in trade 120, and an id 0000 in trade 49.
  ''' </summary>
  Private Const WebPlan As String = "
    INSERT INTO T_WEBPLAN VALUES ('6f1c2d3e-0000-4000-8000-000000000001', 7);
    INSERT INTO T_WEBPLAN_ELEMENT VALUES
      ('6f1c2d3e-0000-4000-8000-000000000001', 7, '000014-001-106-0001', 'K1', 'H1', 49, 'Farbe=rot;Leer='),
      ('6f1c2d3e-0000-4000-8000-000000000001', 7, '000014-001-106-0002', 'K2', '', 120, ''),
      ('6f1c2d3e-0000-4000-8000-000000000001', 7, '0000', 'K3', '', 49, '');"

  <Fact>
  Public Sub PublishDocument_ClearsEachProviderThenGroupsByRoom()
    Dim host As New Host(DoorSigns)
    Dim options = host.DocumentOptions({"49", "000014-001-106-0001"}, {"49", "000014-001-107-0001"}, {"120", "000014-001-108-0001"})
    ' Data left under the provider's name for room stale is expected to be cleared before the
    ' provider publishes.
    host.Sink.AddData("TuerSchildDataProvider", "stale", New Dictionary(Of String, PropertyValue) From {{"X", New PropertyValue("X", "old", "X", "C", "", "System.String")}})

    Dim result = host.Publish(options, New TuerSchildDataProvider())

    ' The trade-120 element on floor 108 has no door sign row, so only the two rooms appear, in
    ' the order they were requested.
    Assert.Equal({"000014-001-106-0001", "000014-001-107-0001"}, result.Keys.ToArray())
    Assert.Equal("Büro", Host.Value(result, "000014-001-106-0001", "TU_RBEZ"))
    Assert.Equal("Blau", Host.Value(result, "000014-001-106-0001", "TU_RCOLOR"))
    ' A NULL colour id gives an empty string, not a missing property.
    Assert.Equal("", Host.Value(result, "000014-001-107-0001", "TU_RCOLOR"))
  End Sub

  <Fact>
  Public Sub DoorSignsByDocument_CarryTheirColour()
    Dim host As New Host(DoorSigns)
    Dim session = host.Sink.CreateSession()
    session.Publish(host.DocumentOptions({"49", "000014-001-106-0001"}))

    Call New TuerSchildDataProvider().PublishData(session)

    Assert.Equal("Blau", Host.Value(host.Sink.GetProperties(), "000014-001-106-0001", "TU_RCOLOR"))
  End Sub

  <Fact>
  Public Sub PublishProject_TakesFloorsAndElementsFromTheWebPlan()
    Dim host As New Host(DoorSigns & WebPlan)
    Dim session = host.Sink.CreateSession()
    host.Sink.AddProvider(New TuerSchildDataProvider())

    ' Only floor 000014-001-106 is expected, and only once, although two plan elements lie on it;
    ' id 0000 adds no floor.
    Dim result = session.Publish(host.ProjectOptions(7))

    Assert.Equal({"000014-001-106"}, session.GesIds.ToArray())
    Assert.Equal({"000014-001-106-0001"}, result.Keys.ToArray())
    ' Element K1 is expected to take its HID and its parsed attributes from the plan row, so
    ' Farbe=rot gives rot.
    Dim room = session.GetElementsByGewerkID(49).Single(Function(o) o.RKVKEY = "K1")
    Assert.Equal("H1", room.HID)
    Assert.Equal("rot", room.Attributes("Farbe").Value.ToString())
  End Sub

  <Fact>
  Public Sub AddProvider_LimitsTheRunAndKeepsOtherProvidersData()
    Dim host As New Host(DoorSigns)
    ' The first run stores door sign data for room 0001, and its source rows are deleted
    ' afterwards.
    host.Publish(host.DocumentOptions({"49", "000014-001-106-0001"}), New TuerSchildDataProvider(), New MarkupDataProvider())
    host.DS.ExecuteScript("DELETE FROM T_FM_RAUM_BEZ")

    Dim options = host.DocumentOptions({"49", "000014-001-106-0001"})
    ' Naming only Markup limits the second run to that provider, so the first run's door sign data
    ' survives although its rows are gone.
    options.AddProvider("MarkupDataProvider")
    Dim result = host.Sink.CreateSession().Publish(options)

    Assert.Equal("Büro", Host.Value(result, "000014-001-106-0001", "TU_RBEZ"))
  End Sub

  <Fact>
  Public Sub GetElementsByGewerkID_FiltersTradesAndServesTheCache()
    Dim host As New Host("")
    Dim options = host.DocumentOptions({"49", "R1"}, {"120", "P1"}, {"188", "P2"})
    Dim session = host.Sink.CreateSession()
    session.Publish(options)

    Assert.Equal({"R1"}, session.GetElementsByGewerkID(49).Select(Function(o) o.RKVID))
    Assert.Equal({"P1", "P2"}, session.GetElementsByGewerkID({120, 188}).Select(Function(o) o.RKVID))
    Assert.Equal(3, session.GetAllElements().Count)
    ' Emptying the document's graph objects changes nothing: the elements are expected to come
    ' from a cache, as the same list instance each time.
    options.XmlDoc.GraphDoc.GraphObjects.Clear()
    Assert.Same(session.GetElementsByGewerkID(49), session.GetElementsByGewerkID(49))
    Assert.Single(session.GetElementsByGewerkID(188))

    ' A new Publish replaces that cache, so trade 49 now gives only R9.
    session.Publish(host.DocumentOptions({"49", "R9"}))
    Assert.Equal({"R9"}, session.GetElementsByGewerkID(49).Select(Function(o) o.RKVID))
  End Sub

  <Fact>
  Public Sub GetDefaultProperties_LeavesEmptyValuesOutUnlessAsked()
    Dim host As New Host(WebPlan & "INSERT INTO T_WEBPLAN_ELEMENT VALUES ('6f1c2d3e-0000-4000-8000-000000000001', 7, '000014-001-106-0009', 'K1', '', 46, 'Typ=Tür');")
    Dim session = host.Sink.CreateSession()
    session.Publish(host.ProjectOptions(7))

    ' K1 labels two plan elements, and their attributes are expected merged under one key; with
    ' False, Leer, whose value is empty, is dropped, and K2, which has no attributes, gets no
    ' entry.
    Assert.Equal({"Farbe", "Leer", "Typ"}, session.GetDefaultProperties(True)("K1").Select(Function(p) p.Name))
    Assert.Equal({"Farbe", "Typ"}, session.GetDefaultProperties(False)("K1").Select(Function(p) p.Name))
    Assert.False(session.GetDefaultProperties(True).ContainsKey("K2"))
  End Sub

  <Fact>
  Public Sub Sink_RefusesADuplicateNameClearsIgnoringCaseAndGroupsInOrder()
    Dim sink As New PropertyDataDataSink()
    Assert.True(sink.AddProvider(New TuerSchildDataProvider()))
    ' A second provider with the same name is refused with False.
    Assert.False(sink.AddProvider(New TuerSchildDataProvider()))
    sink.AddData("A", "R2", New Dictionary(Of String, PropertyValue) From {{"1", New PropertyValue("1", "a", "", "", "", "System.String")}})
    sink.AddData("B", "R1", New Dictionary(Of String, PropertyValue) From {{"2", New PropertyValue("2", "b", "", "", "", "System.String")}})
    sink.AddData("A", "R2", New Dictionary(Of String, PropertyValue) From {{"3", New PropertyValue("3", "c", "", "", "", "System.String")}})

    ' Room keys keep the order of their first AddData, and one room's properties append in call
    ' order.
    Assert.Equal({"R2", "R1"}, sink.GetProperties().Keys.ToArray())
    Assert.Equal({"1", "3"}, sink.GetProperties()("R2").Select(Function(p) p.Name))
    ' ClearData matches the provider name ignoring case, so a clears A, and with it all of R2's
    ' data.
    sink.ClearData("a")
    Assert.Equal({"R1"}, sink.GetProperties().Keys.ToArray())
  End Sub

  <Fact>
  Public Sub PropertyValue_WritesJsonAndResolvesTheVbTypeNames()
    Dim value As New PropertyValue("N", 5, "Anzahl", "Kat", "", "System.Integer")
    value.Color = Drawing.Color.Red

    ' Red is ARGB FFFF0000, which as a signed 32-bit Color_Int is -65536; CategoryDisplayName is
    ' expected to repeat Category.
    Assert.Equal("{""Name"":""N"",""Value"":5,""Category"":""Kat"",""CategoryDisplayName"":""Kat"",""DisplayName"":""Anzahl"",""Description"":"""",""Color_Int"":-65536,""HatchStyle"":0,""ProviderName"":"""",""RkvKey"":"""",""Enabled"":true,""Visible"":true}", value.ToJson())
    ' VB type names such as System.Integer and System.Date are expected to resolve to Integer and
    ' Date.
    Assert.Equal(GetType(Integer), value.DataType)
    Assert.Equal(GetType(Date), New PropertyValue("D", "", "", "", "", "System.Date").DataType)
  End Sub

  <Fact>
  Public Sub ProviderEvents_ReachThePlugInManager()
    Dim host As New Host(DoorSigns)
    host.Publish(host.DocumentOptions({"49", "000014-001-106-0001"}), New TuerSchildDataProvider())

    Dim published = Host.Events.Single()
    ' The door sign provider's single event goes to the colouring receiver with KOSTMan as sender.
    Assert.Equal({"Eigenschaftenfärbung", "KOSTMan"}, {published.Receiver, published.Sender})
  End Sub

  <Fact>
  Public Sub WithoutASource_NoFloorsAndNoElements()
    Dim host As New Host(DoorSigns)
    Dim session = host.Sink.CreateSession()
    ' Options with neither a document nor a project are expected to give no floors, Nothing rather
    ' than an empty list for elements, and no rows.
    Dim result = session.Publish(New PropertyPublishSessionOptions(host.DS, New Secure.Interface.TableSecurityProvider(host.DS)))

    Assert.Empty(session.GesIds)
    Assert.Null(session.GetElementsByGewerkID(49))
    Assert.Empty(result)
  End Sub

  <Fact>
  Public Sub DeniedRead_LeavesThatFloorsRoomsOut()
    ' The policy row names floor 106 only, so floor 107 has no row and gets the default, which
    ' allows read, leaving just its room.
    Dim host As New Host(DoorSigns & "INSERT INTO SEC_POLICY VALUES ('Tuerschilder', '000014-001-106', 0, 0, 0);")
    Dim result = host.Publish(host.DocumentOptions({"49", "000014-001-106-0001"}, {"49", "000014-001-107-0001"}), New TuerSchildDataProvider())

    Assert.Equal({"000014-001-107-0001"}, result.Keys.ToArray())
  End Sub

End Class
