' Parking places (PARK).
Public Class ParkingTests

  ''' <summary>
  ''' P001's two users have the departments IT and it. P002 has a free row and one user, and an
  ''' empty type.
  ''' </summary>
  Private Const Places As String = "
    INSERT INTO T_FM_VERSION VALUES (9, 6, '000014-001-106', 'P1', 'Parken', 1);
    INSERT INTO QRR_PARKPLATZ VALUES ('000014-001-106-P001', '1', 'Garage', 12.5), ('000014-001-106-P002', '2', '', 12.5);
    INSERT INTO T_FM_PARKBELEG VALUES ('000014-001-106-P001', 9, 'Muster, Max', 'IT', 'M-AB 1', '', ''), ('000014-001-106-P001', 9, 'Roth, Ida', 'it', '', '', ''),
      ('000014-001-106-P002', 9, '*** frei', 'FI', '', '', ''), ('000014-001-106-P002', 9, 'Schmidt, Eva', 'HR', '', '', '');"

  <Fact>
  Public Sub PublishAll_PublishesThePlacesOfTradesAndGroups()
    Dim host As New Host(Places)
    ' The two places use different gewerk values, 120 and 188.
    Dim result = host.Publish(host.DocumentOptions({"120", "000014-001-106-P001"}, {"188", "000014-001-106-P002"}), New PARKDataProvider())

    Assert.Equal("Garage", Host.Value(result, "000014-001-106-P001", "PARKManTyp"))
    ' The empty type is published as **ND**.
    Assert.Equal("**ND**", Host.Value(result, "000014-001-106-P002", "PARKManTyp"))
    Assert.Equal("P1", Host.Value(result, "000014-001-106-P002", "PARKManVersion"))
    Assert.Contains(Host.Events, Function(e) e.Receiver = "Beschriften" AndAlso e.Sender = "PARKMan")
  End Sub

  <Fact>
  Public Sub Grouping_CollectsUsersAndDepartmentsPerPlace()
    Dim host As New Host(Places)
    Dim result = host.Publish(host.DocumentOptions({"120", "000014-001-106-P001"}, {"120", "000014-001-106-P002"}), New PARKDataProvider())

    ' The two users are joined with CrLf, the later row first.
    Assert.Equal("Roth, Ida" & vbCrLf & "Muster, Max", Host.Value(result, "000014-001-106-P001", "PARKManNutzerMB"))
    ' IT and it count as one department, published as it.
    Assert.Equal("it", Host.Value(result, "000014-001-106-P001", "PARKManAbt"))
    ' The free row is shown as *** FREIER PP ***.
    Assert.Equal("Schmidt, Eva" & vbCrLf & "*** FREIER PP ***", Host.Value(result, "000014-001-106-P002", "PARKManNutzerMB"))
    ' The department order is not fixed, so the test sorts it.
    Assert.Equal({"FI", "HR"}, Host.Value(result, "000014-001-106-P002", "PARKManAbts").Split(", ").OrderBy(Function(a) a))
    ' Two distinct departments give **MB**.
    Assert.Equal("**MB**", Host.Value(result, "000014-001-106-P002", "PARKManAbt"))
  End Sub

  <Fact>
  Public Sub DetailDelete_SendsThePlaceToTheDataCollector()
    Dim host As New Host("")
    Call New PARKDataProvider().PublishDetailDelete("000014-001-106-P001", host.Sink.CreateSession())

    ' One event, from PARKMan to the data collector, keyed by the place.
    Assert.Equal({PARKDataProvider.DataCollectorAdress, "PARKMan", "000014-001-106-P001"}, {Host.Events(0).Receiver, Host.Events(0).Sender, Host.Events(0).Key})
  End Sub

End Class
