' Publishes cleaning-management data per room to the property sink of a publish session.
' PublishAll walks the session's building ids, looks up each building's version rows and read
' policy, and calls PublishAllInternal for every version flagged BESTAND. PublishAllInternal loads
' the rows for that building and version and hands them to PublishData. PublishData turns each row
' into a set of named PropertyValue entries keyed by RKV_ID. Afterwards the sink is asked to
' publish follow-up events for property colouring and labelling, and errors are logged and
' swallowed at each entry point.
Imports TORTERIO.BLL.DefaultSecProvider
Imports TORTERIO.BLL.Reinigung
Imports TORTERIO.RVBLL

''' <summary>
''' Datenprovider für Reinigungsmanagement
''' </summary>
Public Class ReinDataProvider
  Implements IElementsDataProvider


#Region "Constants"

  Private Const ReinZuwJa As String = "Ja"
  Private Const ReinZuwNein As String = "Nein"
  ''' <summary>
  ''' Placeholder written into each category-dependent property of a row that has no category name.
  ''' </summary>
  Private Const ReinZuwDateND As String = "**ND**"
  Private Const ReinZuwUserND As String = "**ND**"
  ''' <summary>
  ''' Day, month and four-digit year separated by dots; used for the assignment and first-assignment
  ''' dates.
  ''' </summary>
  Private Const ReinZuwDateFormat As String = "dd.MM.yyyy"

#End Region

  Private Const ReinCategory As String = "Reinigungsmanagement"

  Public Const ProvidedNameConst As String = "Reinigungsmanagement"
  Public Const ProvNameVersVW As String = "Reinigungsmanagement_Versionsverwaltung"
  Public Const ProvNameBestand As String = "Reinigungsmanagement_Bestand"
  Public Const ProvNamePlanung As String = "Reinigungsmanagement_Planung"


#Region "IElementsDataProvider Members"

  Public ReadOnly Property Name() As String Implements IElementsDataProvider.Name
    Get
      ' The sink uses this as the provider key: AddProvider registers under it, AddData stamps it
      ' on every value, and ClearData removes values by it, ignoring case.
      Return "ReinDataProvider"
    End Get
  End Property

  ''' <summary>
  ''' Passed to the security provider in PublishAll to fetch each building's policy.
  ''' </summary>
  Public ReadOnly Property ProvidedName() As String Implements IElementsDataProvider.ProvidedName
    Get
      Return ProvidedNameConst
    End Get
  End Property

  Public ReadOnly Property ProvidedName2 As String Implements IElementsDataProvider.ProvidedName2
    Get
      Return String.Empty
    End Get
  End Property

  Public ReadOnly Property ProvidedName3 As String Implements IElementsDataProvider.ProvidedName3
    Get
      Return String.Empty
    End Get
  End Property

  Friend Sub PublishAllInternal(ByVal VersionID As Integer, ByVal AllowRead As Boolean, ByVal GesId As String, session As TORTERIO.BLL.DataProvider.PropertyPublishSession)
    Try
      LogHandler.LogDebug(GetType(ReinDataProvider), String.Format("ReinDataProvider - VersionID: {0}, AllowRead: {1}, GesId: {2}", VersionID, AllowRead, GesId))

      ' A negative version id skips everything, including the notifications below.
      If VersionID > -1 Then
        ' Wraps the id in single quotes unless it already starts with one, so ABC becomes 'ABC'
        ' while 'ABC' stays as it is.
        If Not GesId.StartsWith("'") Then
          GesId = "'" & GesId & "'"
        End If

        If GesId <> String.Empty Then
          'Nur freigegebene Gebäude

          If AllowRead = True Then
            Dim data As DataTable

            data = FMReinigungLayer.GetPublishAllInfo(session.DS, GesId, CStr(VersionID))
            ' Select with no filter returns all rows as a DataRow array, which PublishData
            ' iterates as an IList.
            Me.PublishData(session, data.Select)
          End If
        End If

        ' Sent for every valid version id, even when reading is denied and nothing was added.
        session.Sink.PublishInformation("Eigenschaftenfärbung", "REINMan", Nothing, Nothing)
        session.Sink.PublishInformation("Beschriften", "REINMan", Nothing, Nothing)
      End If

    Catch ex As Exception
      LogHandler.LogError(GetType(ReinDataProvider), "Fehler beim publizieren der Daten Reinigungsmanagement.", ex)
    End Try
  End Sub

  Public Function PublishAll(session As TORTERIO.BLL.DataProvider.PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
    Try
      session.LogPublishAll(Me)
      ' A missing or empty id list publishes nothing; for Nothing the null-conditional Count makes
      ' the condition not true.
      If session.GesIds?.Count > 0 Then
        For Each GesId In session.GesIds

          ' Versions are fetched by the first six characters of the building id. An id shorter
          ' than six characters throws, and through the catch below this stops all remaining
          ' buildings.
          Dim tblReinVers As DataTable = FMVersionLayer.GetVersionBestandByBerIdAndRKVId(session.DS, 5, GesId.Substring(0, 6))

          ' The policy is fetched once per building and its AllowRead is passed down to every
          ' published version of that building.
          Dim secDoc As Secure.Interface.ISecurityPolicy = session.SecProv.GetInheritedSecPolicyProjectDependend(ProvidedName, GesId)
          LogHandler.LogDebug(GetType(ReinDataProvider), String.Format("ReinDataProvider - Doc Policy: {0}", secDoc.ToString))

          'aktuellen Bestand veröffentlichen
          For Each RVersion As DataRow In tblReinVers.Rows
            ' Only versions whose BESTAND cell is non-null and true are published; AndAlso skips
            ' the comparison when the cell is DBNull.
            If Not IsDBNull(RVersion.Item("BESTAND")) AndAlso
              RVersion.Item("BESTAND") = True Then
              Me.PublishAllInternal(CInt(RVersion.Item("ID")), secDoc.AllowRead, GesId, session)
            End If
          Next

        Next

      End If

    Catch ex As Exception
      ' Nothing is rethrown and no value is assigned, so the function returns 0 on success and
      ' failure alike.
      LogHandler.LogError(GetType(ReinDataProvider), "Fehler beim publizieren der Daten Reinigungsmanagement.", ex)
    End Try

  End Function

  ''' <summary>
  ''' Returns 0 without publishing anything.
  ''' </summary>
  Public Function PublishData(session As TORTERIO.BLL.DataProvider.PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData
    ' nicht relevant
  End Function

  Public Function PublishData(session As TORTERIO.BLL.DataProvider.PropertyPublishSession, data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData
    Try

      Dim RKV_ID As String
      Dim vals As Dictionary(Of String, PropertyValue)
      Dim val As PropertyValue

      Dim sNotDetermined As String = ReinZuwDateND

      ' Each row is one room. A failing row jumps to the catch, which leaves the rooms already
      ' added in the sink and skips the final notification.
      For Each row As DataRow In data
        RKV_ID = CStr(row.Item("RKV_ID"))
        vals = New Dictionary(Of String, PropertyValue)

        val = New PropertyValue("REINChangedt", Format(row.Item("CHDAT"), ReinZuwDateFormat), "Zuweisung am", "Reinigungsmanagement", "", GetType(String).FullName)
        vals.Add(val.Name, val)
        ' User values combine name and id, so name N and id 7 give "N (7)".
        val = New PropertyValue("REINChangeUser", row.Item("CHNAME") & " (" & row.Item("CHUID") & ")", "Zuweisung von", "Reinigungsmanagement", "", GetType(String).FullName)
        vals.Add(val.Name, val)

        val = New PropertyValue("REINCreatedt", Format(row.Item("CRDAT"), ReinZuwDateFormat), "Erstzuweisung am", "Reinigungsmanagement", "", GetType(String).FullName)
        vals.Add(val.Name, val)
        val = New PropertyValue("REINCreateUser", row.Item("CRNAME") & " (" & row.Item("CRUID") & ")", "Erstzuweisung von", "Reinigungsmanagement", "", GetType(String).FullName)
        vals.Add(val.Name, val)

        ' Zuweisung
        val = New PropertyValue("REINZuweisung", IIf(row.Item("REINKAT_ID") > -1, ReinZuwJa, ReinZuwNein), "Zugewiesen", "Reinigungsmanagement", "", GetType(String).FullName)
        ' The Zugewiesen value added here is Ja when REINKAT_ID is above -1, so 0 gives Ja and -1
        ' gives Nein.
        vals.Add(val.Name, val)

        ' The choice rests on REINKAT_BEZ alone. Without a category name, all nine
        ' category-dependent entries get the placeholder; otherwise they are built from the room's
        ' cleaning columns.
        If IsDBNull(row.Item("REINKAT_BEZ")) Then
          val = New PropertyValue("REINBer", sNotDetermined, "Bereich", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)
          val = New PropertyValue("REINKat", sNotDetermined, "Kategorie", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)

          val = New PropertyValue("REINInt", sNotDetermined, "Intervall", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)
          val = New PropertyValue("REINIntEinheit", sNotDetermined, "Einheit", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)

          val = New PropertyValue("REINNebenIntervall", sNotDetermined & "", "Nebenreinigungintervall", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)

          val = New PropertyValue("REINNebenDauer", sNotDetermined & "", "Nebenreinigungsdauer", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)

          val = New PropertyValue("REINNebenreinigung", sNotDetermined & "", "Nebenreinigung", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)

          val = New PropertyValue("REINNebenZuschlag", sNotDetermined & "", "Zuschlag", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)

          val = New PropertyValue("REINNebenVerstellungsgrad", sNotDetermined & "", "Verstellungsgrad", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)

        Else
          val = New PropertyValue("REINBer", row.Item("REINBER_BEZ").ToString & "", "Bereich", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)
          val = New PropertyValue("REINKat", row.Item("REINKAT_BEZ").ToString & "", "Kategorie", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)

          ' The interval joins count and unit with x, so 2 and W give "2xW"; the unit also gets
          ' its own entry below.
          val = New PropertyValue("REINInt", row.Item("RAUM_REIN_INT").ToString & "x" & row.Item("RAUM_REIN_INT_EINHEIT").ToString, "Intervall", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)

          val = New PropertyValue("REINIntEinheit", row.Item("RAUM_REIN_INT_EINHEIT").ToString & "", "Einheit", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)

          val = New PropertyValue("REINNebenIntervall", row.Item("RAUM_REIN_INTN").ToString & "x" & row.Item("RAUM_REIN_INTN_EINHEIT").ToString, "Nebenreinigungintervall", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)

          ' The duration joins value and unit with a space, so 15 and min give "15 min".
          val = New PropertyValue("REINNebenDauer", row.Item("RAUM_REIN_INTN_DAUER").ToString & " " & row.Item("RAUM_REIN_INTN_DAUEREINHEIT").ToString, "Nebenreinigungsdauer", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)

          val = New PropertyValue("REINNebenreinigung", row.Item("RAUM_REIN_INTN_BESCHREIBUNG").ToString & "", "Nebenreinigung", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)

          ' Surcharge and obstruction degree get a percent sign, so 10 becomes "10%"; an empty
          ' cell still gives "%".
          val = New PropertyValue("REINNebenZuschlag", row.Item("RAUM_REIN_AUFSCHLAG").ToString & "%", "Zuschlag", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)

          val = New PropertyValue("REINNebenVerstellungsgrad", row.Item("RAUM_REIN_Verstellungsgrad").ToString & "%", "Verstellungsgrad", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)
        End If

        ' Version und Bestand
        If Not IsDBNull(row.Item("VersionId")) Then
          ' Version entries are added only when the row has a version. DataRow lookup by name
          ' ignores case when there is no exact match, so VersionId and VersionID reach the same
          ' column.
          val = New PropertyValue("REINVersion", row.Item("Version").ToString, "Version", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)
          val = New PropertyValue("REINVersName", row.Item("Name").ToString, "Versionsname", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)
          val = New PropertyValue("REINVersID", row.Item("VersionID").ToString, "Versions-Id", "Reinigungsmanagement", "", GetType(String).FullName)
          vals.Add(val.Name, val)
        End If

        ' Hands the room's entries to the sink keyed by RKV_ID; the sink stamps this provider's
        ' name and the key on each value and appends it.
        session.Sink.AddData(Me, RKV_ID, vals)
      Next

      ' Sent once after all rows, and only when no row failed.
      session.Sink.PublishInformation("Eigenschaftenfärbung", "ReinMan", Nothing, Nothing)
    Catch ex As Exception
      LogHandler.LogError(GetType(ReinDataProvider), "Fehler beim publizieren der Daten Reinigungsmanagement.", ex)
    End Try
  End Function

  Public Function QueryData(session As TORTERIO.BLL.DataProvider.PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData
    ' nicht relevant
  End Function

  ''' <summary>
  ''' Together these flags declare support for PublishAll and document-based publishing, but not for
  ''' data-based publishing or queries.
  ''' </summary>
  Public ReadOnly Property SupportsPublishDataByData As Boolean Implements IElementsDataProvider.SupportsPublishDataByData
    Get
      Return False
    End Get
  End Property

  Public ReadOnly Property SupportsPublishDataByDoc As Boolean Implements IElementsDataProvider.SupportsPublishDataByDoc
    Get
      Return True
    End Get
  End Property

  Public ReadOnly Property SupportsPulishAll As Boolean Implements IElementsDataProvider.SupportsPulishAll
    Get
      Return True
    End Get
  End Property

  Public ReadOnly Property SupportsQuery As Boolean Implements IElementsDataProvider.SupportsQuery
    Get
      Return False
    End Get
  End Property

  Public ReadOnly Property SupportsPulishAllProjectID As Boolean Implements IElementsDataProvider.SupportsPulishAllProjectID
    Get
      Return True
    End Get
  End Property
#End Region

End Class
