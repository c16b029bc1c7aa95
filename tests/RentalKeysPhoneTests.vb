' Rental areas (MF), keys (SM), phone lines (TEL) and inspections (Begehung), whose SQL Server
' SQL the data source stand-in runs unchanged.
Imports TORTERIO.PlugInLib

Public Class RentalKeysPhoneTests

  Private Const Rooms As String = "
    INSERT INTO QRR_RAUM (RKV_ID, RAUMBUCHNUMMER, TUERSNR, NUTZUNG) VALUES ('000014-001-106-0001', '1.01', 'T1', 'Büro'), ('000014-001-106-0002', '1.02', 'T2', 'Flur'),
      ('000014-001-106-0003', '1.03', 'T3', 'Technik');"

  ''' <summary>
  ''' Areal 13's dates end before areal 12's begin, and both are assigned to room 0002. Areal 11
  ''' reaches room 0001 only through part area TF 1 (OT_RKVI_ASSIGN, 30 in MietProz). Areals 10 and
  ''' 14 have price 1. T_MIET_PREIS_ZUW's third row is keyed 1, 2, 2.
  ''' </summary>
  Private Const Rental As String = "
    INSERT INTO T_MIET_TYP VALUES (1, 'Büro'), (2, 'Lager');
    INSERT INTO T_MIET_AREAL VALUES (10, 'Areal A', 'Beschreibung A', 'Bem A', 1, '20200101000000', '20301231000000'), (11, 'Areal B', 'Beschreibung B', '', 1, '20200101000000', '20301231000000'),
      (12, 'Areal L', 'Lager', '', 2, '20200101000000', '20301231000000'), (13, 'Alt', '', '', 2, '20100101000000', '20151231000000'), (14, 'Areal C', 'Technik C', 'Bem C', 1, '20200101000000', '20301231000000');
    INSERT INTO T_MIET_AREAL_ZUW VALUES (10, 'RKV', NULL, '000014-001-106-0001', 1, 12.345, 50), (12, 'RKV', NULL, '000014-001-106-0002', 1, 8, 100), (13, 'RKV', NULL, '000014-001-106-0002', 1, 8, 100),
      (14, 'RKV', NULL, '000014-001-106-0003', 1, 4, 100);
    INSERT INTO T_MIET_MIETER VALUES (1, 'Firma X'), (2, 'Firma Y');
    INSERT INTO T_MIET_MIETER_ZUW VALUES (10, 1, '20200101000000', '20301231000000'), (11, 2, '20220101000000', '20301231000000'), (14, 1, '20200101000000', '20301231000000');
    INSERT INTO T_MIET_PREISE VALUES (1, 'Standard', 10.5, 12), (2, 'Sonder', 8, 9);
    INSERT INTO T_MIET_PREIS_ZUW VALUES (10, 1, 1), (14, 1, 1), (1, 2, 2);
    INSERT INTO t_gewerk VALUES (1, 'Raum');
    INSERT INTO rkv.QRR_RKVI_ITEMS VALUES ('000014-001-106-0001', 'Büro', 'T1', 'A', 20), ('000014-001-106-0002', 'Flur', 'T2', '', 8), ('000014-001-106-0003', 'Technik', 'T3', '', 5);
    INSERT INTO torterio_dox.pidx (uid, HID, Name, RKV_ID) VALUES ('00000000-0000-0000-0000-000000000000', 'V', 'Version 0', NULL), ('00000000-0000-0000-0000-0000000000f1', 'V/TF1', 'TF 1', '000014-001-106-0001');
    INSERT INTO torterio_dox.QRR_TEILFLAECHEN_ITEMS VALUES ('00000000-0000-0000-0000-0000000000f1', '000014-001-106-0001', '00000000-0000-0000-0000-000000000000', 'Büro', 'T1', '-b', 6.5, 1, 'BU', '1');
    INSERT INTO T_FLNUTZ (FLNUTZ_ID, FLNORM_ID, FLNUTZ_TEXT, FLNUTZ_KAT) VALUES ('bu', 1, 'Büroarbeit', 'NF2');
    INSERT INTO torterio_dox.OT_RKVI_ASSIGN VALUES ('00000000-0000-0000-0000-0000000000a9', 11, '00000000-0000-0000-0000-0000000000f1', '00000000-0000-0000-0000-0000000000e1', '5a6e1c2b-7d4f-4e8a-9b3c-0f1d2e3a4b5c');
    INSERT INTO torterio_dox.OT_RKVI_ASSIGN_VALUES_MietProz VALUES ('00000000-0000-0000-0000-0000000000a9', 30);"

  ''' <summary>
  ''' Z1 sits on door D01 between rooms 0001 and 0002; Z2 sits on a lockable in room 0003. S1 locks
  ''' both cylinders and S2 only Z1.
  ''' </summary>
  Private Const Keys As String = "
    INSERT INTO SM_ANLAGE VALUES (1, 'Hauptanlage', '000014');
    INSERT INTO qrr_tuer VALUES ('000014-001-106-D01', '000014-001-106-0001', '000014-001-106-0002');
    INSERT INTO QRR_LOCKABLE_ITEMS VALUES ('000014-001-106-L01', '000014-001-106-0003');
    INSERT INTO SM_ZYLINDER VALUES ('Z1', 1, 'Bürotür', 'Mechanisch', '000014-001-106-D01'), ('Z2', 1, 'Schrank', 'Mechanisch', '000014-001-106-L01');
    INSERT INTO SM_SCHLUESSEL VALUES ('S1', 1, 'Generalschlüssel', 'Muster, Max'), ('S2', 1, 'Büroschlüssel', 'Roth, Ida');
    INSERT INTO SM_SCHLIESST VALUES ('Z1', 'S1'), ('Z1', 'S2'), ('Z2', 'S1');"

  ''' <summary>
  ''' Distributor room 1.03 sends two cables to 1.01 and one to 1.02.
  ''' </summary>
  Private Const Lines As String = "
    INSERT INTO t_umnt_verteiler VALUES ('000014-001', '1.03', '1.01', 'V1', 'K-11'), ('000014-001', '1.03', '1.01', 'V1', 'K-12'), ('000014-001', '1.03', '1.02', 'V1', 'K-21');"

  ''' <summary>
  ''' Measure 3 has 0 in its last column. The tour in room 0002 has no date.
  ''' </summary>
  Private Const Inspections As String = "
    INSERT INTO BGH.MASSNAHME VALUES (1, '000014-001-106-0001', '2024-02-03', 'M-2', 'Tür klemmt', 1), (2, '000014-001-106-0001', '2024-01-05', 'M-1', 'Licht defekt', 1),
      (3, '000014-001-106-0001', '2023-01-05', 'M-0', 'erledigt', 0);
    INSERT INTO BGH.RUNDGANG VALUES ('000014-001-106-0001', 'Brandschutz', 'RG Frühjahr', '2024-03-01'), ('000014-001-106-0001', 'Brandschutz', 'RG Herbst', '2023-10-01'),
      ('000014-001-106-0002', 'Brandschutz', 'RG offen', NULL);"

  Private Shared Function Options(host As Host) As PropertyPublishSessionOptions
    ' Door D02 has no cylinder, and room 0004 has no QRR_RAUM row.
    Return host.DocumentOptions({"49", "000014-001-106-0001"}, {"49", "000014-001-106-0002"}, {"49", "000014-001-106-0003"}, {"46", "000014-001-106-D01"},
                                {"46", "000014-001-106-D02"}, {"49", "000014-001-106-0004"})
  End Function

  <Fact>
  Public Sub Rental_PublishesAreasTenantsAndPricesPerRoomAndType()
    Dim host As New Host(Rooms & Rental)
    Dim result = host.Publish(Options(host), New MFDataProvider())

    ' The area names of type 1 are joined with #. Areal B reaches the room through its part area,
    ' and the -1 suffix is the rental type id.
    Assert.Equal("Areal B#Areal A", Host.Value(result, "000014-001-106-0001", "MFAreal-1"))
    ' Both tenants appear joined, then one per numbered name.
    Assert.Equal({"Firma Y#Firma X", "Firma Y", "Firma X"}, {"MFMieter-1", "MFMieter1--1", "MFMieter2--1"}.Select(Function(n) Host.Value(result, "000014-001-106-0001", n)))
    ' The name ends with the last-but-one OT_RKVI_ASSIGN id. The value is the pidx name of the
    ' version uid on the part area row.
    Assert.Equal("Version 0", Host.Value(result, "000014-001-106-0001", "MFVersion-1-00000000-0000-0000-0000-0000000000e1"))
    ' Room 0003's area of 4 is formatted with two decimals and m² as 4.00m². Price 1 gives the
    ' name and value Standard and 10.5; MFPMName is Sonder.
    Assert.Equal({"4.00m²", "100", "4", "Standard", "10.5", "Sonder"}, {"MFArealFlaeche-1", "MFProz-1", "MFFlE-1", "MFPAName-1", "MFPAPreis-1", "MFPMName-1"}.Select(Function(n) Host.Value(result, "000014-001-106-0003", n)))
    ' Room 0004 has no rental data and so no key.
    Assert.False(result.ContainsKey("000014-001-106-0004"))
    Assert.Equal("MFMan", Host.Events.Single().Sender)
  End Sub

  <Fact>
  Public Sub Rental_MasksRoomsAssignedMoreThanOnceForAType()
    ' Gives areal 12 two tenants.
    Dim host As New Host(Rooms & Rental & "INSERT INTO T_MIET_MIETER_ZUW VALUES (12, 1, '20200101000000', '20301231000000'), (12, 2, '20200101000000', '20301231000000');")
    Dim result = host.Publish(Options(host), New MFDataProvider())

    Assert.Equal("Areal L", Host.Value(result, "000014-001-106-0002", "MFAreal-2"))
    Assert.Equal({"Firma X", "Firma Y"}, Host.Value(result, "000014-001-106-0002", "MFMieter-2").Split("#"c).OrderBy(Function(m) m))
    Assert.Equal("keine Anzeige - Mehrfachzuweisung", Host.Value(result, "000014-001-106-0002", "MFDESC-2"))
    Assert.Equal("keine Anzeige - Mehrfachzuweisung", Host.Value(result, "000014-001-106-0001", "MFPAPreis-1"))
    ' Room 0003 has one areal of type 1, so its description is shown.
    Assert.Equal("Technik C", Host.Value(result, "000014-001-106-0003", "MFDESC-1"))
  End Sub

  <Fact>
  Public Sub Rental_MarksPlanObjectsWithoutAreaWhenSetTo()
    Dim host As New Host(Rooms & Rental)
    ' PropertyService holds a shared setting; the Finally block resets it so later tests see
    ' False.
    PropertyService.Set("RKVView.Mietflmgmt.ExportEmptyAreal", "True")
    Try
      Dim result = host.Publish(Options(host), New MFDataProvider())
      ' Room 0004, which has no area, is marked, while room 0003, which has one, gets no plain
      ' MFAreal.
      Assert.Equal("(kein Areal)", Host.Value(result, "000014-001-106-0004", "MFAreal"))
      Assert.Null(Host.Value(result, "000014-001-106-0003", "MFAreal"))
    Finally
      PropertyService.Set("RKVView.Mietflmgmt.ExportEmptyAreal", "False")
    End Try
  End Sub

  <Fact>
  Public Sub Keys_PublishCylindersKeysAndPersonsPerDoorAndMarkLockablesWithout()
    Dim host As New Host(Rooms & Keys)
    Dim result = host.Publish(Options(host), New SMDataProvider())

    Const Category As String = "Schlüsselmanagement_Anlagenname_Hauptanlage"
    ' The cylinder name is spelled with ue, the key and person names with ü. RBNR_I is room 0001's
    ' number, 1.01.
    Assert.Equal({"Z1", "S1", "Muster, Max", "S2", "Roth, Ida", "1.01", "Ja"},
                 {"Zylindernr1Schluesselmanagement_Anlagenname_Hauptanlage", "Schlüssel1" & Category, "Person1" & Category, "Schlüssel2" & Category, "Person2" & Category, "RBNR_I", "SMZylZugew"}.
                   Select(Function(n) Host.Value(result, "000014-001-106-D01", n)))
    ' Z2's lockable lies in room 0003, so the room gets the cylinder.
    Assert.Equal("Z2", Host.Value(result, "000014-001-106-0003", "Zylindernr1Schluesselmanagement_Anlagenname_Hauptanlage"))
    ' Door D02 has no cylinder.
    Assert.Equal("Nein", Host.Value(result, "000014-001-106-D02", "SMZylZugew"))
    Assert.Equal(True, SessionService.Values("True"))
  End Sub

  <Fact>
  Public Sub Keys_StopAtTheMaximumCount()
    Dim host As New Host(Rooms & Keys)
    Dim session = host.Sink.CreateSession()
    session.Publish(Options(host))

    ' The second argument is the maximum count, 2, which D01 reaches with its keys.
    Call New SMDataProvider().PublishIntern(1, 2, session)

    Dim result = host.Sink.GetProperties()
    ' The marker names the limit 2, and S2 is still published.
    Assert.Equal("max. Eigenschaftsanzahl (2) überschritten.", Host.Value(result, "000014-001-106-D01", "SMMaxCountExceeded"))
    Assert.Equal("S2", Host.Value(result, "000014-001-106-D01", "Schlüssel2Schlüsselmanagement_Anlagenname_Hauptanlage"))
  End Sub

  <Fact>
  Public Sub Keys_TellCylindersAndKeysApartByTheirWholeNumbers()
    ' AZ1 and AS1 contain Z1 and S1 in their numbers, and AZ1 also sits on D01.
    Dim host As New Host(Rooms & Keys & "INSERT INTO SM_ZYLINDER VALUES ('AZ1', 1, 'Nebentür', 'Mechanisch', '000014-001-106-D01');
      INSERT INTO SM_SCHLUESSEL VALUES ('AS1', 1, 'Ersatz', 'Kurz, Kai'); INSERT INTO SM_SCHLIESST VALUES ('AZ1', 'S1'), ('Z1', 'AS1');")
    Dim result = host.Publish(Options(host), New SMDataProvider())

    Const Category As String = "Schlüsselmanagement_Anlagenname_Hauptanlage"
    ' D01 now has AZ1 and Z1; Z1 is the second cylinder.
    Assert.Equal("Z1", Host.Value(result, "000014-001-106-D01", "Zylindernr2Schluesselmanagement_Anlagenname_Hauptanlage"))
    Assert.Equal({"Z1", "AS1", "S1"}, {"Zylindernr2Schluesselmanagement_Anlagenname_Hauptanlage", "Schlüssel2" & Category, "Schlüssel3" & Category}.
                   Select(Function(n) Host.Value(result, "000014-001-106-0001", n)))
  End Sub

  <Fact>
  Public Sub Keys_WithoutCylindersHandTheFloorsDoorsToTheRoomPass()
    ' Only the door and lockable rows, with no cylinder.
    Dim host As New Host(Rooms & "INSERT INTO SM_ANLAGE VALUES (1, 'Hauptanlage', '000014');
      INSERT INTO qrr_tuer VALUES ('000014-001-106-D01', '000014-001-106-0001', '000014-001-106-0002'); INSERT INTO QRR_LOCKABLE_ITEMS VALUES ('000014-001-106-L01', '000014-001-106-0003');")
    Dim result = host.Publish(Options(host), New SMDataProvider())

    ' Under the empty key, RBNR_I lists the floor's door and lockable ids quoted and
    ' comma-separated.
    Assert.Equal("'000014-001-106-D01','000014-001-106-L01'", Host.Value(result, "", "RBNR_I"))
  End Sub

  <Fact>
  Public Sub PhoneLines_NumberCablesPerRoomAndHandThemOverReversed()
    Dim host As New Host(Rooms & Lines)
    Dim result = host.Publish(Options(host), New TELDataProvider())

    ' Cables come first in reverse order, K-12 as TELVertKabel2 before K-11, then the distributor
    ' fields.
    Assert.Equal({"TELVertKabel2", "TELVertKabel1", "TELVertNr", "TELVertNUTZUNG", "TELVertTSNR", "TELVertRBNR"}, result("000014-001-106-0001").Select(Function(p) p.Name))
    Assert.Equal({"K-12", "K-11"}, {"TELVertKabel2", "TELVertKabel1"}.Select(Function(n) Host.Value(result, "000014-001-106-0001", n)))
    Assert.Equal({"TELVertKabel1"}, result("000014-001-106-0002").Select(Function(p) p.Name).Take(1))
    ' RBNR and NUTZUNG describe distributor room 1.03, Technik, not the served room.
    Assert.Equal({"1.03", "Technik"}, {"TELVertRBNR", "TELVertNUTZUNG"}.Select(Function(n) Host.Value(result, "000014-001-106-0002", n)))
  End Sub

  <Fact>
  Public Sub PhoneLines_ReadTheRoomsOfEveryPermittedFloor()
    ' A room on a second floor, 107, with its own cable.
    Dim host As New Host(Rooms & Lines & "INSERT INTO QRR_RAUM (RKV_ID, RAUMBUCHNUMMER, TUERSNR, NUTZUNG) VALUES ('000014-001-107-0001', '2.01', 'T4', 'Büro');
      INSERT INTO t_umnt_verteiler VALUES ('000014-001', '1.03', '2.01', 'V1', 'K-31');")
    Dim result = host.Publish(host.DocumentOptions({"49", "000014-001-106-0001"}, {"49", "000014-001-107-0001"}), New TELDataProvider())

    Assert.Equal("K-11", Host.Value(result, "000014-001-106-0001", "TELVertKabel1"))
    Assert.Equal("K-31", Host.Value(result, "000014-001-107-0001", "TELVertKabel1"))
  End Sub

  <Fact>
  Public Sub PhoneLines_NothingWhenNoBuildingMayBeRead()
    ' A policy row with zeros for Telefonwartung.
    Dim host As New Host(Rooms & Lines & "INSERT INTO SEC_POLICY VALUES ('Telefonwartung', NULL, 0, 0, 0);")
    Dim result = host.Publish(Options(host), New TELDataProvider())

    Assert.Empty(result)
    ' No properties and no events.
    Assert.Empty(Host.Events)
  End Sub

  <Fact>
  Public Sub Inspections_PublishOpenMeasuresAndRatedToursPerRoom()
    Dim host As New Host(Rooms & Inspections)
    Dim result = host.Publish(Options(host), New BegehungDataProvider())

    ' Only open measures, listed with dd.MM.yyyy dates from oldest to newest; M-0 is left out.
    ' Tours follow with the newest first, and LastDate is the newest date as yyyy.MM.dd.
    Assert.Equal({"M-1, 05.01.2024, Licht defekt" & vbCrLf & "M-2, 03.02.2024, Tür klemmt", "Ja", "RG Frühjahr" & vbCrLf & "RG Herbst", "2024.03.01", "Ja"},
                 {"BegehungMassnahmen", "BegehungHasMassnahmen", "BegehungRundgang", "BegehungLastDate", "BegehungBewertet"}.Select(Function(n) Host.Value(result, "000014-001-106-0001", n)))
    ' Room 0002's only tour has no date, so LastDate is empty and Bewertet Nein.
    Assert.Equal({"Nein", "", "Nein"}, {"BegehungHasMassnahmen", "BegehungLastDate", "BegehungBewertet"}.Select(Function(n) Host.Value(result, "000014-001-106-0002", n)))
    ' Room 0004 has no rows and still gets Nein.
    Assert.Equal("Nein", Host.Value(result, "000014-001-106-0004", "BegehungHasMassnahmen"))
    ' The category is Begehung followed by the tour type.
    Assert.Equal("Begehung Brandschutz", result("000014-001-106-0001").First().Category)
  End Sub

  <Fact>
  Public Sub Inspections_WithoutTheProceduresPublishNoRows()
    ' Removes all rows from sys.procedures before publishing.
    Dim host As New Host(Rooms & Inspections & "DELETE FROM sys.procedures;")
    Dim result = host.Publish(Options(host), New BegehungDataProvider())

    Assert.Equal("Nein", Host.Value(result, "000014-001-106-0001", "BegehungHasMassnahmen"))
    ' Each room still gets the Nein flags.
    Assert.Equal("Nein", Host.Value(result, "000014-001-106-0001", "BegehungBewertet"))
  End Sub

End Class
