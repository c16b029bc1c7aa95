' Occupancy (BEL): rough and detail occupancy, workstations and the delete calls.
Public Class OccupancyTests

  ''' <summary>
  ''' The floor has four versions: a current rough version G1, a detail version D1 whose last column
  ''' is 0, and two further detail versions D2 and D3 whose last column is 1. Detail rows lie in
  ''' version 3, except one older row in version 2. T_CAD_AP also lists workstation A of room 0009,
  ''' which the document does not contain.
  ''' </summary>
  Private Const Floor As String = "
    INSERT INTO T_FM_VERSION VALUES (1, 1, '000014-001-106', 'G1', 'Grob', 1), (2, 2, '000014-001-106', 'D1', 'alt', 0), (3, 2, '000014-001-106', 'D2', 'Detail', 1), (4, 2, '000014-001-106', 'D3', 'auch', 1);
    INSERT INTO QRR_RAUM VALUES ('000014-001-106-0001', '1.01', 'T1', 'Büro', 20.0, 3), ('000014-001-106-0002', '1.02', 'T2', 'Lager', 10.0, 1);
    INSERT INTO T_FM_GBELEG VALUES ('000014-001-106-0001', 1, 'IT', 'Informatik', 'Dir A'), ('000014-001-106-0001', 1, 'HR', 'Personal', ''),
      ('000014-001-106-0001', 1, 'FI', 'Finanzen', 'Dir C'), ('000014-001-106-0002', 1, 'FI', 'Finanzen', 'Dir B');
    INSERT INTO T_FM_DBELEG (RAUM_ID, VERS_ID, DESK, AP_RKV_ID, NAME, FNAM, VNAM, PKRK, BEXAUSM, BESCHAEFTIGUNGSART, ABTEILUNG, ABTEILUNG_LANG, UABTEILUNG, DIREKTION, KLAPPE) VALUES
      ('000014-001-106-0001', 3, 'A', '000014-001-106-0001-A', 'Muster, Max', 'Muster', 'Max', 'E9', 50, 'Teilzeit', 'IT', 'Informatik', 'IT-1', 'Dir A', '123'),
      ('000014-001-106-0001', 3, 'A', '000014-001-106-0001-A', 'Roth, Ida', 'Roth', 'Ida', '', NULL, '', 'HR', 'Personal', 'HR-1', '', '12'),
      ('000014-001-106-0001', 3, NULL, NULL, '*** FREIER AP', '', '', '', NULL, '', 'IT', 'Informatik', 'IT-1', '', ''),
      ('000014-001-106-0002', 3, NULL, NULL, 'Kurz, Kai', 'Kurz', 'Kai', '', NULL, '', 'FI', 'Finanzen', '', '', ''),
      ('000014-001-106-0001', 2, NULL, NULL, 'Alt, Otto', '', '', '', NULL, '', 'IT', 'Informatik', '', '', '');
    INSERT INTO T_CAD_AP VALUES ('000014-001-106-0001-A', '000014-001-106-0001'), ('000014-001-106-0009-A', '000014-001-106-0009');"

  Private Shared Function Publish(host As Host) As Dictionary(Of String, List(Of PropertyValue))
    ' Room 0001 plus workstations A and B; B has no occupancy rows.
    Return host.Publish(host.DocumentOptions({"49", "000014-001-106-0001"}, {"196", "000014-001-106-0001-A"}, {"196", "000014-001-106-0001-B"}), New BELDataProvider())
  End Function

  <Fact>
  Public Sub PublishAll_PublishesTheFirstCurrentVersionsPerRoomAndDesk()
    ' The policy row's last column is 100 here and 101 in the detail test, which changes the
    ' person text.
    Dim host As New Host(Floor & "INSERT INTO SEC_POLICY VALUES ('Belegungsmanagement_Bestand', NULL, 1, 1, 100);")
    Dim result = Publish(host)

    ' With 100 the text holds the grade E9, 20h derived from BEXAUSM 50, and the employment type.
    Assert.Equal("Muster, Max (E9,20h) (Teilzeit)", Host.Value(result, "000014-001-106-0001", "DBPers1"))
    ' D2, not D1 (last column 0) and not D3.
    Assert.Equal("D2", Host.Value(result, "000014-001-106-0001", "DBVersion"))
    Assert.Equal("G1", Host.Value(result, "000014-001-106-0001", "GBELEGVersion"))
    ' Both persons whose AP_RKV_ID is workstation A, joined with CrLf.
    Assert.Equal("Muster, Max" & vbCrLf & "Roth, Ida", Host.Value(result, "000014-001-106-0001-A", "DBAPPersonen"))
    Assert.Equal("Ja", Host.Value(result, "000014-001-106-0001-A", "APBelegt"))
    ' Workstation B has no rows, so it is published as free.
    Assert.Equal("Nein", Host.Value(result, "000014-001-106-0001-B", "APBelegt"))
    Assert.Contains(Host.Events, Function(e) e.Receiver = "Beschriften" AndAlso e.Sender = "APMan")
  End Sub

  <Fact>
  Public Sub RoughOccupancy_MarksSeveralDepartmentsAndKeepsALaterRowsDirectorate()
    Dim host As New Host(Floor)
    Dim result = Publish(host)

    ' Three departments in one room give the marker **MB**.
    Assert.Equal("**MB**", Host.Value(result, "000014-001-106-0001", "GBELEGAbt"))
    ' Short names in row order.
    Assert.Equal("IT, HR, FI", Host.Value(result, "000014-001-106-0001", "GBELEGAbtsKurz"))
    ' Dir C is the last row's directorate.
    Assert.Equal("Dir C", Host.Value(result, "000014-001-106-0001", "GBELEGDirektion"))

    Dim denied As New Host(Floor & "INSERT INTO SEC_POLICY VALUES ('Belegungsmanagement_Bestand', NULL, 0, 0, 0);")
    Assert.Null(Host.Value(Publish(denied), "000014-001-106-0001", "GBELEGAbt"))
  End Sub

  <Fact>
  Public Sub DetailOccupancy_LeavesFreeWorkstationsOutAndHoursToLowLevels()
    Dim host As New Host(Floor & "INSERT INTO SEC_POLICY VALUES ('Belegungsmanagement_Bestand', NULL, 1, 1, 101);")
    Dim result = Publish(host)

    ' With 101 the grade and hours are left out.
    Assert.Equal("Muster, Max (Teilzeit)", Host.Value(result, "000014-001-106-0001", "DBPers1"))
    ' The free-workstation row is skipped.
    Assert.Equal("Muster, Max (Teilzeit)" & vbCrLf & "Roth, Ida", Host.Value(result, "000014-001-106-0001", "DBPersonenOhneFreiAP"))
    ' IT and HR remain after the free row is dropped, so the marker is **MB**.
    Assert.Equal("**MB**", Host.Value(result, "000014-001-106-0001", "DBAbteilung"))
    ' The two persons share desk A, and the count is 1.
    Assert.Equal("1", Host.Value(result, "000014-001-106-0001", "AP"))
    Assert.Equal("1", Host.Value(result, "000014-001-106-0001", "DBAPCntCAD"))
    ' Room 0009 is not in the document but gets a count from its T_CAD_AP row.
    Assert.Equal("1", Host.Value(result, "000014-001-106-0009", "DBAPCntCAD"))
  End Sub

  <Fact>
  Public Sub DeleteCalls_SendTheirDatasetToTheDataCollector()
    Dim host As New Host("")
    Dim session = host.Sink.CreateSession()
    Dim provider As New BELDataProvider()

    provider.PublishDetailDelete("R1", session)
    provider.PublishGrobDelete("R2", session)
    provider.PublishAPDelete("R3", session)
    provider.RemoveInfo(session, "R4", BELDataProvider.InfoPublisherEnum.Grobbelegung)
    provider.RemoveInfo(session, "R5", BELDataProvider.InfoPublisherEnum.AP)

    ' Nine events in all; only five carry the key they were called with.
    Assert.Equal({"DBMan R1", "BELEGMan R2", "APMan R3", "BELEGMan R4", "APMan ", "APMan ", "APMan R5", "APMan ", "APMan "},
                 Host.Events.Select(Function(e) e.Sender & " " & e.Key))
    ' The fourth event, for R4, is addressed to the data collector.
    Assert.Equal(BELDataProvider.DataCollectorAdress, Host.Events(3).Receiver)
  End Sub

End Class
