' Document framework properties (DOXGlobal with DOX, ITDoc).
Public Class DoxTests

  ''' <summary>
  ''' Three object types: only the first has a display template, filled from an element's NAME and
  ''' SERIAL. pidx holds three elements of that type, one of the second type and three of the third,
  ''' plus H/XX/1, whose type has no OBJECT_TYPE row and which has no ELEMENT_ASSIGN row. H/IT/3
  ''' differs from H/IT/1 only by 5 in place of 10 in its fifth column. H/SC/3 is listed in SEC_HID
  ''' with 0.
  ''' </summary>
  Private Const Elements As String = "
    INSERT INTO torterio_dox.OBJECT_TYPE VALUES ('00000000-0000-0000-0000-0000000000a1', 'TABLE_OT_IT_KOMPONENTE', '{NAME} ({SERIAL})'),
      ('00000000-0000-0000-0000-0000000000a2', 'TABLE_OT_BODEN', ''), ('00000000-0000-0000-0000-0000000000a3', 'TABLE_OT_SCHRANK', '');
    INSERT INTO torterio_dox.OBJECT_TYPE_FIELD VALUES
      ('00000000-0000-0000-0000-0000000000a1', 'NAME', 'Gerät', 'IT', 'System.String', 1, 1, 0), ('00000000-0000-0000-0000-0000000000a1', 'SERIAL', '', 'IT', 'System.String', 2, 1, 0),
      ('00000000-0000-0000-0000-0000000000a2', 'BELAG', 'Belag', 'Boden', 'System.String', 1, 0, 1),
      ('00000000-0000-0000-0000-0000000000a3', 'NAME', 'Schrank', 'Möbel', 'System.String', 2, 1, 0), ('00000000-0000-0000-0000-0000000000a3', 'FARBE', 'Farbe', 'Möbel', 'System.String', 1, 1, 0);
    INSERT INTO torterio_dox.pidx VALUES ('00000000-0000-0000-0000-000000000001', 'H/IT/1', 'Laptop', '00000000-0000-0000-0000-0000000000a1', 10, NULL, NULL),
      ('00000000-0000-0000-0000-000000000002', 'H/IT/2', 'Drucker', '00000000-0000-0000-0000-0000000000a1', 10, 'Peripherie', NULL),
      ('00000000-0000-0000-0000-000000000003', 'H/IT/3', 'Altgerät', '00000000-0000-0000-0000-0000000000a1', 5, NULL, NULL),
      ('00000000-0000-0000-0000-000000000004', 'H/BO/1', 'Boden', '00000000-0000-0000-0000-0000000000a2', 10, NULL, NULL),
      ('00000000-0000-0000-0000-000000000005', 'H/SC/1', 'Schrank A', '00000000-0000-0000-0000-0000000000a3', 10, NULL, NULL),
      ('00000000-0000-0000-0000-000000000006', 'H/SC/2', 'Schrank B', '00000000-0000-0000-0000-0000000000a3', 10, NULL, NULL),
      ('00000000-0000-0000-0000-000000000007', 'H/SC/3', 'Schrank C', '00000000-0000-0000-0000-0000000000a3', 10, NULL, NULL),
      ('00000000-0000-0000-0000-000000000008', 'H/XX/1', 'Fremd', '00000000-0000-0000-0000-0000000000ff', 10, NULL, NULL);
    INSERT INTO torterio_dox.ELEMENT_ASSIGN VALUES ('00000000-0000-0000-0000-000000000001', '000014-001-106-0001', 'Raum'), ('00000000-0000-0000-0000-000000000002', '000014-001-106-0001', 'Raum'),
      ('00000000-0000-0000-0000-000000000003', '000014-001-106-0002', 'Raum'), ('00000000-0000-0000-0000-000000000004', '000014-001-106-0001', 'Raum'),
      ('00000000-0000-0000-0000-000000000005', '000014-001-106-0002', 'Raum'), ('00000000-0000-0000-0000-000000000006', '000014-001-106-0002', 'Raum'),
      ('00000000-0000-0000-0000-000000000007', '000014-001-106-0002', 'Raum');
    INSERT INTO torterio_dox.ELEMENT_VALUE VALUES ('00000000-0000-0000-0000-000000000001', 'SERIAL', 'S-1', NULL), ('00000000-0000-0000-0000-000000000002', 'SERIAL', 'S-2', NULL),
      ('00000000-0000-0000-0000-000000000004', 'BELAG', 'Teppich', '25 m²'), ('00000000-0000-0000-0000-000000000005', 'FARBE', 'weiß', NULL),
      ('00000000-0000-0000-0000-000000000006', 'FARBE', 'grau', NULL), ('00000000-0000-0000-0000-000000000007', 'FARBE', 'rot', NULL);
    INSERT INTO torterio_dox.SEC_HID VALUES ('H/SC/3', 0);"

  ''' <summary>
  ''' Wraps a single DOXDataProvider in the global provider, so each test that uses it publishes
  ''' through the global provider's delegation.
  ''' </summary>
  Private Shared Function GlobalProvider() As DOXGlobalDataProvider
    Dim provider As New DOXGlobalDataProvider()
    provider.DOXDataProviders.Add(New DOXDataProvider())
    Return provider
  End Function

  <Fact>
  Public Sub GlobalPublishAll_PublishesAssignedElementsPerRoomAndFieldsPerPlanObject()
    Dim host As New Host(Elements)
    ' Two objects for rooms 0001 and 0002, and one with an empty rkvid, hid H/SC/1 and name 77.
    ' Rooms are keyed by rkvid and the plan object by its name.
    Dim result = host.Publish(host.DocumentOptions({"49", "000014-001-106-0001"}, {"49", "000014-001-106-0002"}, {"207", "", "H/SC/1", "77"}), GlobalProvider())

    ' The name joins the field category (IT), " - ", the assign type (Raum), the type and the
    ' field. The value fills '{NAME} ({SERIAL})' with the element's pidx name and its SERIAL value
    ' S-1.
    Assert.Equal("Laptop (S-1)", Host.Value(result, "000014-001-106-0001", "IT - Raum_Raum__TABLE_OT_IT_KOMPONENTE_NAME"))
    ' H/IT/2 has Peripherie in its sixth pidx column, and that replaces the field category IT at
    ' the start of the name.
    Assert.Equal("Drucker (S-2)", Host.Value(result, "000014-001-106-0001", "Peripherie - Raum_Raum__TABLE_OT_IT_KOMPONENTE_NAME"))
    ' The BELAG field is named by type plus the stored value Teppich, and its value is the fourth
    ' ELEMENT_VALUE column, not Teppich.
    Assert.Equal("25 m²", Host.Value(result, "000014-001-106-0001", "TABLE_OT_BODEN_Teppich"))
    Dim colours = result("000014-001-106-0002").Single(Function(p) p.Name = "Möbel - Raum_Raum__TABLE_OT_SCHRANK_FARBE")
    ' Elements 5 and 6 both lie in room 0002, so their FARBE values are joined with ", ". Element
    ' 7's value rot is absent; its hid is the one listed in SEC_HID.
    Assert.Equal("weiß, grau", colours.Value.ToString())
    Assert.NotNull(colours.Converter)
    ' On the plan object, fields are named DOX_ plus the field name. FARBE comes before NAME,
    ' matching their sort column values 1 and 2.
    Assert.Equal({"DOX_FARBE", "DOX_NAME"}, result("77").Select(Function(p) p.Name))
    Assert.Equal({"Eigenschaftenfärbung", "Beschriften"}, Host.Events.Select(Function(e) e.Receiver))

    ' Clearing the sink and calling PublishData on a fresh global provider checks that the
    ' per-session path yields the same floor value as Publish.
    host.Sink.ClearAll()
    Dim session = host.Sink.CreateSession()
    session.Publish(host.DocumentOptions({"49", "000014-001-106-0001"}))
    GlobalProvider().PublishData(session)
    Assert.Equal("25 m²", Host.Value(host.Sink.GetProperties(), "000014-001-106-0001", "TABLE_OT_BODEN_Teppich"))
  End Sub

  <Fact>
  Public Sub GlobalPublishAll_InProjectModeKeysAnElementsFieldsByItsRoom()
    ' Project 9's only element ties room 0002 to hid H/SC/1, so the plan object's fields should be
    ' keyed by that room, not by a name.
    Dim host As New Host(Elements & "INSERT INTO T_WEBPLAN VALUES ('00000000-0000-0000-0000-000000000009', 9);
      INSERT INTO T_WEBPLAN_ELEMENT VALUES ('00000000-0000-0000-0000-000000000009', 9, '000014-001-106-0002', 'K2', 'H/SC/1', 49, '');")
    Dim result = host.Publish(host.ProjectOptions(9), GlobalProvider())

    ' weiß is the FARBE of H/SC/1, element 5.
    Assert.Equal("weiß", Host.Value(result, "000014-001-106-0002", "DOX_FARBE"))
  End Sub

  <Fact>
  Public Sub Filters_LeaveOutOtherStatesUnknownTypesAndUnassignedHids()
    Dim host As New Host(Elements)
    ' The plan object points at H/XX/1, whose object type has no OBJECT_TYPE row, and its name 78
    ' must not become a key.
    Dim result = host.Publish(host.DocumentOptions({"49", "000014-001-106-0002"}, {"207", "", "H/XX/1", "78"}), GlobalProvider())

    ' Room 0002 also holds H/IT/3, but only the two cabinet fields appear. FARBE is listed before
    ' NAME.
    Assert.Equal({"Möbel - Raum_Raum__TABLE_OT_SCHRANK_FARBE", "Möbel - Raum_Raum__TABLE_OT_SCHRANK_NAME"}, result("000014-001-106-0002").Select(Function(p) p.Name))
    Assert.Equal("weiß, grau", Host.Value(result, "000014-001-106-0002", "Möbel - Raum_Raum__TABLE_OT_SCHRANK_FARBE"))
    Assert.False(result.ContainsKey("78"))
  End Sub

  ''' <summary>
  ''' No object in the document carries gewerk 49, and room 0009 has no assigned element.
  ''' </summary>
  <Fact>
  Public Sub WithoutFloors_FallsBackToThePrefixesOfAllElements()
    Dim host As New Host(Elements)
    Dim result = host.Publish(host.DocumentOptions({"100", "000014-001-106-0009"}), GlobalProvider())

    ' The keys are exactly the two rooms that have assigned elements, and 0009 is not among them.
    Assert.Equal({"000014-001-106-0001", "000014-001-106-0002"}, result.Keys.ToArray())
  End Sub

  <Fact>
  Public Sub GetAllData_KeepsExistingPropertiesAndPublishAllDataRefusesNone()
    Dim host As New Host(Elements)
    Dim session = host.Sink.CreateSession()
    session.Publish(host.DocumentOptions({"49", "000014-001-106-0001"}))
    ' The pre-existing entry has the same name as room 0001's floor property but the value alt, to
    ' show whether GetAllData overwrites it.
    Dim existing As New PropertyValue("TABLE_OT_BODEN_Teppich", "alt", "", "", "", "System.String")
    Dim data As New Dictionary(Of String, Dictionary(Of String, PropertyValue)) From {{"000014-001-106-0001", New Dictionary(Of String, PropertyValue) From {{existing.Name, existing}}}}
    Dim provider As New DOXDataProvider()

    provider.GetAllData(session, data)

    ' The existing value survives; GetAllData adds only names not yet present.
    Assert.Equal("alt", data("000014-001-106-0001")("TABLE_OT_BODEN_Teppich").Value.ToString())
    ' Room 0001 ends with five entries, counting the kept one.
    Assert.Equal(5, data("000014-001-106-0001").Count)
    ' An empty data dictionary makes PublishAllData return -1, and neither call sends a platform
    ' event.
    Assert.Equal(-1, provider.PublishAllData(session, New Dictionary(Of String, Dictionary(Of String, PropertyValue))))
    Assert.Empty(Host.Events)
  End Sub

  <Fact>
  Public Sub ITDoc_PublishesSortedDeviceNamesPerRoomThroughThePlugInManager()
    Dim host As New Host(Elements)
    ' ITDocDataProvider sends its data as plug-in manager events, one per room in document order,
    ' instead of as session properties.
    Dim result = host.Publish(host.DocumentOptions({"49", "000014-001-106-0001"}, {"49", "000014-001-106-0002"}), New ITDocDataProvider())

    ' No properties reach the sink.
    Assert.Empty(result)
    Assert.Equal({"000014-001-106-0001", "000014-001-106-0002"}, Host.Events.Select(Function(e) e.Key))
    Dim devices = CType(Host.Events(0).Data, Dictionary(Of String, PropertyValue))("Key")
    ' Both device texts of room 0001 use the type's template, sorted by text and joined with CrLf.
    Assert.Equal("Drucker (S-2)" & vbCrLf & "Laptop (S-1)", devices.Value.ToString())
    ' Room 0002's only IT element is H/IT/3, which the filter test also leaves out, so its entry
    ' has no value.
    Assert.Null(CType(Host.Events(1).Data, Dictionary(Of String, PropertyValue))("Key").Value)
  End Sub

End Class
