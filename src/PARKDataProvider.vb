' Two element data providers turn database rows into named property values and hand them to the
' session sink, keyed by an RKV id. The parking provider collects plan objects for the ids 120 and
' 188 and reduces their RKV ids to distinct 14-character prefixes. For each prefix it looks up
' version rows and reads the inherited security policy, then fetches and publishes the parking
' rows of each version through PublishAllInternal. PublishData merges adjacent rows with the same
' RKV_ID into one property set per parking space. The door-sign provider queries room labels for
' every id in session.GesIds that may be read, and publishes three properties per row. Both then
' ask the sink to start property colouring.
Imports TORTERIO.Interfaces.Interface
Imports TORTERIO.Persistence
Imports TORTERIO.Model.Enumerations
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Collections.Specialized
Imports Secure.Interface

Public Class PARKDataProvider
    Implements IElementsDataProvider

    ''' <summary>
    ''' PNParkMan is the second argument of every PublishInformation call in this class; the address
    ''' constants choose which receiver each call targets.
    ''' </summary>
    Public Const PNParkMan As String = "PARKMan"
    Public Const DataCollectorAdress As String = "TORTERIOPlugIn.DRARALIODataCollector"
    Public Const PropertyColorAdress As String = "Eigenschaftenfärbung"
    Public Const AnnotateAdress As String = "Beschriften"

    Public Const ParkCat As String = "Parkplatzmanagement"

    ''' <summary>
    ''' PK constants are property keys. PKNutzer gets a running counter appended per user, giving
    ''' keys such as "PARKManNutzer1" and "PARKManNutzer2".
    ''' </summary>
    Public Const PKNutzer As String = "PARKManNutzer"
    Public Const PKNutzerMB As String = "PARKManNutzerMB"
    Public Const PKPNum As String = "PARKManPNum"
    Public Const PKAbt As String = "PARKManAbt"
    Public Const PKAbts As String = "PARKManAbts"
    Public Const PKUAbt As String = "PARKManUAbt"

    Public Const PKBemerk As String = "PARKManBemerk"
    Public Const PKBez As String = "PARKManBez"
    Public Const PKTyp As String = "PARKManTyp"
    Public Const PKVersion As String = "PARKManVersion"
    Public Const PKVersionName As String = "PARKManVersName"
    Public Const PKVersId As String = "PARKManVersId"

    ''' <summary>
    ''' PD constants are the display names paired with the PK keys. PDNutzer ends in a space, so
    ''' with the counter it reads "Parkplatznutzer 1". PDVersion is also the column name that
    ''' PublishData reads the version from.
    ''' </summary>
    Public Const PDNutzer As String = "Parkplatznutzer "
    Public Const PDNutzerMB As String = "Parkplatznutzer"
    Public Const PDPNum As String = "Parkplatznummer"
    Public Const PDAbt As String = "Abteilung"
    Public Const PDAbts As String = "Abteilungen"
    Public Const PDUAbt As String = "Unter-Abteilung"

    Public Const PDBemerk As String = "Bemerkung"
    Public Const PDBez As String = "Bezeichnung"
    Public Const PDTyp As String = "Typ"
    Public Const PDVersion As String = "Version"
    Public Const PDVersionName As String = "Versionsname"
    Public Const PDVersId As String = "Versions-Id"

    ''' <summary>
    ''' ProvidedNameConst is what ProvidedName reports. ProvNameBestand is the name PublishAll uses
    ''' to look up the security policy for each id prefix.
    ''' </summary>
    Public Const ProvidedNameConst As String = "Parkplatzmanagement"
    Public Const ProvNameVersVW As String = "Parkplatzmanagement_Versionsverwaltung"
    Public Const ProvNameBestand As String = "Parkplatzmanagement_Bestand"
    Public Const ProvNamePlanung As String = "Parkplatzmanagement_Planung"

    Public ReadOnly Property Name() As String Implements IElementsDataProvider.Name
        Get
            Return "PARKDataProvider"
        End Get
    End Property

    Public ReadOnly Property ProvidedName() As String Implements IElementsDataProvider.ProvidedName
        Get
            Return ProvidedNameConst
        End Get
    End Property

    ''' <summary>
    ''' The provider reports a single provided name; the second and third names are empty.
    ''' </summary>
    Public ReadOnly Property ProvidedName2() As String Implements IElementsDataProvider.ProvidedName2
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property ProvidedName3() As String Implements IElementsDataProvider.ProvidedName3
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Publishes the parking rows of one version for one id prefix. A negative VersionID leaves
    ''' before anything is sent, including the colouring request. An empty GesId or AllowRead False
    ''' skips the query, but colouring is still requested. Errors are logged and not rethrown.
    ''' </summary>
    Friend Sub PublishAllInternal(ByVal VersionID As Integer, ByVal AllowRead As Boolean, ByVal GesId As String, ByVal session As PropertyPublishSession)
        Try
            If Not VersionID > -1 Then Exit Sub
            If Not GesId = String.Empty Then
                'abfragen
                If AllowRead Then

                    ' Wraps the id in single quotes unless it already starts with one, so ABC
                    ' becomes 'ABC'. PublishAll passes unquoted prefixes, so its calls always take
                    ' this branch.
                    If Not GesId.StartsWith("'") Then
                        GesId = "'" & GesId & "'"
                    End If

                    ' Select() with no filter returns every row as a DataRow array, which serves
                    ' as the IList for the two-argument PublishData overload.
                    Dim dt As DataTable = RKVView.FMParkplatzLayer.GetPublishAllInfo(session.DS, GesId, VersionID)

                    'publishen
                    Me.PublishData(session, dt.Select)
                End If
            End If
            ' This colouring request is sent once per call, even when no rows were published.
            ' PublishData sends its own request as well.
            session.Sink.PublishInformation(PropertyColorAdress, PNParkMan, Nothing, Nothing)
        Catch ex As System.Exception
            TORTERIO.LogHandler.LogError(GetType(PARKDataProvider), "Fehler beim publizieren der Daten PARKDataProvider.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The Integer result is never assigned, so callers receive 0. Any exception stops the
    ''' remaining prefixes, is logged, and is not rethrown.
    ''' </summary>
    Public Function PublishAll(ByVal session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
        Try
            ' The dictionary serves as a set of distinct prefixes; key and value are always the
            ' same string.
            Dim ListGKPBerIDsAndRKVIDs As New Dictionary(Of String, String)

            ' Alle Parkplätze ermitteln
            Dim PlanObjects As List(Of PlanObject) = session.GetElementsByGewerkID(New Integer() {120, 188})

            ' alle RKVID`s ermitteln
            For Each plo As PlanObject In PlanObjects
                If Not plo.RKVID = String.Empty Then
                    ' RKV ids shorter than 14 characters are skipped. Two plan objects whose ids
                    ' share the first 14 characters produce a single entry, so each prefix is
                    ' processed once.
                    If plo.RKVID.Length >= 14 Then 'Raumzuordnungen vorhanden
                        Dim GP_RKVID As String = plo.RKVID.Substring(0, 14)
                        If Not ListGKPBerIDsAndRKVIDs.ContainsKey(GP_RKVID) Then
                            ListGKPBerIDsAndRKVIDs.Add(GP_RKVID, GP_RKVID)
                        End If
                    End If
                End If
            Next

            If ListGKPBerIDsAndRKVIDs.Count > 0 Then
                ' Zu berechtigende Parkplatz-Ebenen-Gruppen ermitteln
                Dim tmpRKVIDs(ListGKPBerIDsAndRKVIDs.Keys.Count - 1) As String
                ListGKPBerIDsAndRKVIDs.Keys.CopyTo(tmpRKVIDs, 0)
                If Not tmpRKVIDs Is Nothing Then
                    For Each tmpRKVID As String In tmpRKVIDs
                        ' Version rows are looked up by the first 6 characters of the prefix,
                        ' together with the constant 6.
                        Dim tmpVersDT As DataTable = RKVView.FMVersionLayer.GetVersionBestandByBerIdAndRKVId(session.DS, _
                                                                                                           6, _
                                                                            tmpRKVID.Substring(0, 6))

                        ' Vorgang für Berechtigte GKP's

                        Dim tmpSecPol As Secure.Interface.ISecurityPolicy = session.SecProv.GetInheritedSecPolicyProjectDependend(PARKDataProvider.ProvNameBestand, tmpRKVID)
                        ' Alle Vers.-IDs der akltuellen Tabelle durchlaufen...
                        For Each VerRow As DataRow In tmpVersDT.Rows
                            ' CInt fails on a DBNull ID. The outer Catch then ends the whole run.
                            PublishAllInternal(CInt(VerRow("ID")), tmpSecPol.AllowRead, tmpRKVID, session)
                        Next
                    Next
                End If
            End If

        Catch ex As Exception
            TORTERIO.LogHandler.LogError(GetType(PARKDataProvider), "Fehler beim Publizieren der Eigenschaften! (PARKDataProvider)" & Microsoft.VisualBasic.vbNewLine & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Has an empty body, so it returns 0 and publishes nothing.
    ''' </summary>
    Public Function PublishData(ByVal session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData

    End Function

    ''' <summary>
    ''' Delegates with AbtId -1, so both PublishAllInternal and the interface route end in the
    ''' three-argument overload.
    ''' </summary>
    Public Function PublishData(ByVal session As PropertyPublishSession, ByVal data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData
        Return PublishData(session, data, -1)
    End Function

    ''' <summary>
    ''' Returns Nothing; SupportsQuery reports False.
    ''' </summary>
    Public Function QueryData(ByVal session As PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData

    End Function

    ''' <summary>
    ''' Rows with the same RKV_ID must be adjacent. Each run of equal ids becomes one property set
    ''' passed to AddData. If an id appears in two separate runs, AddData is called twice for that
    ''' id. For rows A, A, B, id A gets Nutzer1 and Nutzer2, and id B gets Nutzer1.
    ''' </summary>
    Public Function PublishData(ByVal session As PropertyPublishSession, ByVal data As System.Collections.IList, ByVal AbtId As Integer) As Integer
        Try

            Dim pp As PropertyValue
            Dim LastRowRKVID As String
            Dim RKVID As String
            Dim dr As DataRow
            Dim props As New Dictionary(Of String, PropertyValue)
            ' Numbers the user properties within the current group and restarts at 1 for each new
            ' group.
            Dim FNutzerCounter As Integer = 1
            ' Holds the distinct NAME_KURZ values of the current group. StringDictionary compares
            ' keys without regard to case, so short names that differ only in case count as one.
            Dim NutzerDict As New StringDictionary
            ' Collects the user names of the group separated by "$$". These become line breaks
            ' when the group is flushed.
            Dim UmNutzer As String = ""
            Dim typStr As String = GetType(String).FullName
            Dim newList As New ArrayList
            ' Einträge entfernen, die keine Parkplätze sind!
            For i As Integer = data.Count - 1 To 0 Step -1
                If data(i)("RKV_ID").ToString <> String.Empty Then
                    newList.Add(data(i))
                End If
            Next
            ' Only the local parameter is reassigned; the caller's list is unchanged.
            data = newList ' neue Liste zuweisen!


            If data.Count > 0 Then
                ' The first row seeds the group state. dr stays on the first row of the current
                ' group and supplies PNUM, type, plates and version fields. Because of the
                ' reversal, this is the last such row in the original order.
                RKVID = data(0)("RKV_ID")
                LastRowRKVID = RKVID
                dr = DirectCast(data(0), DataRow)


                pp = New PropertyValue(PKNutzer & FNutzerCounter, data(0)("IDENT"), PDNutzer & FNutzerCounter, ParkCat, "", typStr)
                props.Add(pp.Name, pp)
                ' No ContainsKey check is needed here because the dictionary is still empty.
                NutzerDict.Add(data(0)("NAME_KURZ"), data(0)("NAME_KURZ"))
                ' A name starting with "***" is published as the free-space marker.
                UmNutzer &= ReplaceDBPersName(data(0)("IDENT")) & "$$"
                For i As Integer = 1 To data.Count - 1
                    Dim row As DataRow = DirectCast(data(i), DataRow)
                    RKVID = row("RKV_ID")

                    ' Same id as the previous row, so another numbered user is added. The counter
                    ' keeps the Nutzer keys unique, so props.Add does not meet a duplicate key.
                    If RKVID = LastRowRKVID Then

                        FNutzerCounter += 1

                        pp = New PropertyValue(PKNutzer & FNutzerCounter, row("IDENT"), PDNutzer & FNutzerCounter, ParkCat, "", typStr)
                        props.Add(pp.Name, pp)
                        If Not NutzerDict.ContainsKey(row("NAME_KURZ").ToString) Then
                            NutzerDict.Add(row("NAME_KURZ").ToString, row("NAME_KURZ").ToString)
                        End If
                        UmNutzer &= ReplaceDBPersName(row.Item("IDENT")) & "$$"

                    Else
                        ' Flushes the finished group. One distinct short name becomes PKAbt.
                        ' Several are joined with ", " under PKAbts in the dictionary's
                        ' enumeration order, and PKAbt is set to "**MB**".
                        If NutzerDict.Count = 1 Then
                            Dim tmpString(NutzerDict.Count - 1) As String
                            NutzerDict.Values.CopyTo(tmpString, 0)
                            pp = New PropertyValue(PKAbt, tmpString(0), PDAbt, ParkCat, "", typStr)
                            props.Add(pp.Name, pp)
                        Else
                            Dim tmpString(NutzerDict.Count - 1) As String
                            NutzerDict.Values.CopyTo(tmpString, 0)
                            pp = New PropertyValue(PKAbts, Join(tmpString, ", "), PDAbts, ParkCat, "", typStr)
                            props.Add(pp.Name, pp)
                            pp = New PropertyValue(PKAbt, "**MB**", PDAbt, ParkCat, "", typStr)
                            props.Add(pp.Name, pp)
                        End If

                        pp = New PropertyValue(PKPNum, dr("PNUM"), PDPNum, ParkCat, "", typStr)
                        props.Add(pp.Name, pp)
                        ' An empty TYPBEZ is shown as "**ND**"; the three Kennz columns below
                        ' follow the same rule.
                        pp = New PropertyValue(PKTyp, IIf(dr("TYPBEZ").ToString = String.Empty, "**ND**", dr("TYPBEZ").ToString), PDTyp, ParkCat, "", typStr)
                        props.Add(pp.Name, pp)
                        pp = New PropertyValue("Kennzeichen_01", IIf(dr("Kennz01").ToString = String.Empty, "**ND**", dr("Kennz01").ToString), "Kennzeichen 01", ParkCat, "", typStr)
                        props.Add(pp.Name, pp)
                        pp = New PropertyValue("Kennzeichen_02", IIf(dr("Kennz02").ToString = String.Empty, "**ND**", dr("Kennz02").ToString), "Kennzeichen 02", ParkCat, "", typStr)
                        props.Add(pp.Name, pp)
                        pp = New PropertyValue("Kennzeichen_03", IIf(dr("Kennz03").ToString = String.Empty, "**ND**", dr("Kennz03").ToString), "Kennzeichen 03", ParkCat, "", typStr)
                        props.Add(pp.Name, pp)
                        ' The version value is read from the column named by PDVersion, which is
                        ' "Version".
                        pp = New PropertyValue(PKVersion, dr.Item(PDVersion).ToString, PDVersion, ParkCat, "", typStr)
                        props.Add(pp.Name, pp)
                        pp = New PropertyValue(PKVersionName, dr("VersName").ToString, PDVersionName, ParkCat, "", typStr)
                        props.Add(pp.Name, pp)
                        pp = New PropertyValue(PKVersId, dr("Version_ID").ToString, PDVersId, ParkCat, "", typStr)
                        props.Add(pp.Name, pp)
                        ' Removes every trailing "$" and turns the separators into line breaks, so
                        ' "A$$B$$" becomes A and B on two lines. A name that itself ends in "$"
                        ' loses that character when it is last.
                        UmNutzer = UmNutzer.TrimEnd("$"c).Replace("$$", vbNewLine)
                        pp = New PropertyValue(PKNutzerMB, UmNutzer, PDNutzerMB, ParkCat, "", typStr)
                        props.Add(pp.Name, pp)
                        ' The set goes out under LastRowRKVID, the id of the group just finished,
                        ' not the id of the current row.
                        session.Sink.AddData(Me, LastRowRKVID, props)

                        ' Starts the new group with the current row as its first user and as the
                        ' source of its per-space fields.
                        LastRowRKVID = RKVID
                        dr = row
                        FNutzerCounter = 1
                        NutzerDict.Clear()
                        UmNutzer = ""
                        ' A fresh dictionary is made, so the one just passed to AddData is not
                        ' changed by later additions.
                        props = New Dictionary(Of String, PropertyValue)

                        pp = New PropertyValue(PKNutzer & FNutzerCounter, row("IDENT"), PDNutzer & FNutzerCounter, ParkCat, "", typStr)
                        props.Add(pp.Name, pp)
                        If Not NutzerDict.ContainsKey(row("NAME_KURZ").ToString) Then
                            NutzerDict.Add(row("NAME_KURZ").ToString, row("NAME_KURZ").ToString)
                        End If
                        UmNutzer &= ReplaceDBPersName(row.Item("IDENT")) & "$$"
                    End If
                Next

                ' The last group is finished here, because the loop only flushes a group when the
                ' next one starts.
                If NutzerDict.Count = 1 Then
                    ' The single entry is read through the enumerator; Current is a
                    ' DictionaryEntry, and its Value is the short name.
                    Dim gp As IEnumerator = NutzerDict.GetEnumerator
                    gp.MoveNext()
                    pp = New PropertyValue(PKAbt, gp.Current.Value, PDAbt, ParkCat, "", typStr)
                    props.Add(pp.Name, pp)
                Else
                    Dim tmpString(NutzerDict.Count - 1) As String
                    NutzerDict.Values.CopyTo(tmpString, 0)
                    pp = New PropertyValue(PKAbts, Join(tmpString, ", "), PDAbts, ParkCat, "", typStr)
                    props.Add(pp.Name, pp)
                    pp = New PropertyValue(PKAbt, "**MB**", PDAbt, ParkCat, "", typStr)
                    props.Add(pp.Name, pp)
                End If
                ' As in the loop, per-space fields come from dr, the first row of the last group.
                pp = New PropertyValue(PKPNum, dr("PNUM"), PDPNum, ParkCat, "", typStr)
                props.Add(pp.Name, pp)
                pp = New PropertyValue(PKTyp, IIf(dr("TYPBEZ").ToString = String.Empty, "**ND**", dr("TYPBEZ").ToString), PDTyp, ParkCat, "", typStr)
                props.Add(pp.Name, pp)
                pp = New PropertyValue("Kennzeichen_01", IIf(dr("Kennz01").ToString = String.Empty, "**ND**", dr("Kennz01").ToString), "Kennzeichen 01", ParkCat, "", typStr)
                props.Add(pp.Name, pp)
                pp = New PropertyValue("Kennzeichen_02", IIf(dr("Kennz02").ToString = String.Empty, "**ND**", dr("Kennz02").ToString), "Kennzeichen 02", ParkCat, "", typStr)
                props.Add(pp.Name, pp)
                pp = New PropertyValue("Kennzeichen_03", IIf(dr("Kennz03").ToString = String.Empty, "**ND**", dr("Kennz03").ToString), "Kennzeichen 03", ParkCat, "", typStr)
                props.Add(pp.Name, pp)
                pp = New PropertyValue(PKVersion, dr.Item(PDVersion).ToString, PDVersion, ParkCat, "", typStr)
                props.Add(pp.Name, pp)
                pp = New PropertyValue(PKVersionName, dr("VersName").ToString, PDVersionName, ParkCat, "", typStr)
                props.Add(pp.Name, pp)
                pp = New PropertyValue(PKVersId, dr("Version_ID").ToString, PDVersId, ParkCat, "", typStr)
                props.Add(pp.Name, pp)
                UmNutzer = UmNutzer.TrimEnd("$"c).Replace("$$", vbNewLine)
                pp = New PropertyValue(PKNutzerMB, UmNutzer, PDNutzerMB, ParkCat, "", typStr)
                props.Add(pp.Name, pp)
                ' After the loop, RKVID holds the id of the last group. For a single-row list it
                ' is still the seed id.
                session.Sink.AddData(Me, RKVID, props)
            End If
            ' Colouring and labelling are requested only after all groups have been added. Any
            ' exception skips both, is logged, and the function returns 0.
            session.Sink.PublishInformation(PropertyColorAdress, PNParkMan, Nothing, Nothing)
            session.Sink.PublishInformation(AnnotateAdress, PNParkMan, Nothing, Nothing)
        Catch ex As Exception
            TORTERIO.LogHandler.LogError(GetType(PARKDataProvider), "Fehler beim Publizieren der Eigenschaften! (PARKDataProvider)", ex)
        End Try
    End Function

    ''' <summary>
    ''' A name whose first three characters are "***" becomes "*** FREIER PP ***". Empty, shorter or
    ''' other names are returned unchanged. A DBNull IDENT already fails the string conversion in
    ''' the caller, where it is caught.
    ''' </summary>
    Private Function ReplaceDBPersName(ByVal Name As String) As String
        Dim NewName As String

        If Name <> String.Empty AndAlso Name.Length >= 3 AndAlso Name.Substring(0, 3) = "***" Then
            NewName = "*** FREIER PP ***"
        Else
            NewName = Name
        End If

        Return NewName
    End Function

    ''' <summary>
    ''' Sends only the RKV id to the data collector address; nothing is removed in this method.
    ''' </summary>
    Public Sub PublishDetailDelete(ByVal RKVID As String, ByVal session As PropertyPublishSession)
        session.Sink.PublishInformation(DataCollectorAdress, PNParkMan, RKVID, Nothing)
    End Sub

    ''' <summary>
    ''' The capability flags say that publishing by document and publishing all are supported, while
    ''' publishing by data and queries are not.
    ''' </summary>
    Public ReadOnly Property SupportsPublishDataByData() As Boolean Implements IElementsDataProvider.SupportsPublishDataByData
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsPublishDataByDoc() As Boolean Implements IElementsDataProvider.SupportsPublishDataByDoc
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsPulishAll() As Boolean Implements IElementsDataProvider.SupportsPulishAll
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsQuery() As Boolean Implements IElementsDataProvider.SupportsQuery
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsPulishAllProjectID() As Boolean Implements IElementsDataProvider.SupportsPulishAllProjectID
        Get
            Return True
        End Get
    End Property

End Class

''' <summary>
''' Klasse, die alle Anzeigeeigenschaften der Tür-Schilder bildet!
''' </summary>
Public Class TuerSchildDataProvider
    Implements IElementsDataProvider

    ''' <summary>
    ''' This name is both the reported provider name and the key for the read-right checks in both
    ''' publish methods.
    ''' </summary>
    Public Const ProvidedNameConst As String = "Tuerschilder"

    Public ReadOnly Property Name() As String Implements IElementsDataProvider.Name
        Get
            Return "TuerSchildDataProvider"
        End Get
    End Property

    Public ReadOnly Property ProvidedName() As String Implements IElementsDataProvider.ProvidedName
        Get
            Return ProvidedNameConst
        End Get
    End Property

    Public ReadOnly Property ProvidedName2() As String Implements IElementsDataProvider.ProvidedName2
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property ProvidedName3() As String Implements IElementsDataProvider.ProvidedName3
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' For each id in session.GesIds that may be read, loads the room-label rows whose RKV_Id
    ''' starts with that id and publishes them. A Nothing or empty GesIds does nothing, and the
    ''' result is always 0.
    ''' </summary>
    Public Function PublishAll(ByVal session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
        Try
            If Not session.GesIds Is Nothing AndAlso session.GesIds.Count > 0 Then
                For Each GesId As String In session.GesIds
                    If session.SecProv.GetInheritedSecPolicyProjectDependend(Me.ProvidedName, GesId).AllowRead Then
                        Dim tmpQuery As String

                        tmpQuery = "SELECT bez.*,lu.NAME as COLOR_NAME FROM T_FM_RAUM_BEZ as bez" & vbNewLine
                        tmpQuery &= "LEFT JOIN T_FM_LOOKUP as lu on bez.COLOR_ID=lu.ID" & vbNewLine
                        ' Doubling single quotes keeps the id inside the SQL literal, so O'X is
                        ' sent as 'O''X'. Left(RKV_Id,14) matches the 14-character prefix.
                        tmpQuery &= "WHERE Left(RKV_Id,14)='" & Replace(GesId, "'", "''") & "'"

                        ' A Nothing or empty result skips publishing for this id only; the loop
                        ' continues with the next id.
                        Dim tmpDT As DataTable = session.DS.RunQuery(tmpQuery)
                        If Not tmpDT Is Nothing AndAlso tmpDT.Rows.Count > 0 Then
                            Me.PublishData(session, tmpDT.Select)
                        End If
                    End If
                Next
            End If
        Catch ex As System.Exception
            TORTERIO.LogHandler.LogError(GetType(TuerSchildDataProvider), "Fehler beim publizieren der Daten TuerSchildDataProvider.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same rights check and query as PublishAll, written as a single string, and
    ''' publishes through the same overload.
    ''' </summary>
    Public Function PublishData(ByVal session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData
        Try
            If Not session.GesIds Is Nothing AndAlso session.GesIds.Count > 0 Then
                For Each GesId As String In session.GesIds
                    If session.SecProv.GetInheritedSecPolicyProjectDependend(Me.ProvidedName, GesId).AllowRead Then
                        ' The lookup join supplies COLOR_NAME, as in PublishAll.
                        Dim TuerSchildTable As DataTable = session.DS.RunQuery("SELECT bez.*,lu.NAME as COLOR_NAME FROM T_FM_RAUM_BEZ as bez LEFT JOIN T_FM_LOOKUP as lu on bez.COLOR_ID=lu.ID WHERE Left(RKV_Id,14)='" & Replace(GesId, "'", "''") & "'")
                        If Not TuerSchildTable Is Nothing AndAlso TuerSchildTable.Rows.Count > 0 Then
                            Me.PublishData(session, TuerSchildTable.Select)
                        End If
                    End If
                Next
            End If
        Catch ex As System.Exception
            TORTERIO.LogHandler.LogError(GetType(TuerSchildDataProvider), "Fehler beim publizieren der Daten TuerSchildDataProvider.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Each row becomes its own property set with no grouping. An empty list sends nothing and does
    ''' not request colouring. There is no Try here, so exceptions reach the caller, which logs them
    ''' in both publish methods above.
    ''' </summary>
    Public Function PublishData(ByVal session As PropertyPublishSession, ByVal data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData
        If data.Count > 0 Then
            Dim RkvId As String = String.Empty
            For Each dr As DataRow In data
                ' Assigning RKV_ID to a String fails for DBNull and stops the remaining rows.
                RkvId = dr("RKV_ID")
                Dim props As New Dictionary(Of String, PropertyValue)
                Dim prop As New PropertyValue("TU_RBEZ", dr("BEZ").ToString, "Raumbezichnung", "Erweiterte Raumbezeichnungen", "", GetType(String).FullName)
                props.Add(prop.Name, prop)
                prop = New PropertyValue("TU_RBEZ2", dr("BEZ2").ToString, "Raumbezichnung 2", "Erweiterte Raumbezeichnungen", "", GetType(String).FullName)
                props.Add(prop.Name, prop)
                ' When the left join finds no lookup row, COLOR_NAME is DBNull, whose ToString
                ' gives an empty string.
                prop = New PropertyValue("TU_RCOLOR", dr("COLOR_NAME").ToString, "Raumfarbe", "Erweiterte Raumbezeichnungen", "", GetType(String).FullName)
                props.Add(prop.Name, prop)
                ' AddData is called once per row, so two rows with the same RKV_ID are both sent
                ' under that id.
                session.Sink.AddData(Me, RkvId, props)
            Next
            'propertyfärbung anstoßen
            session.Sink.PublishInformation("Eigenschaftenfärbung", "KOSTMan", Nothing, Nothing)
        End If

    End Function

    ''' <summary>
    ''' Returns Nothing; SupportsQuery reports False.
    ''' </summary>
    Public Function QueryData(ByVal session As PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData

    End Function

    ''' <summary>
    ''' The flags match the parking provider: by-document and publish-all are supported, by-data and
    ''' queries are not.
    ''' </summary>
    Public ReadOnly Property SupportsPublishDataByData() As Boolean Implements IElementsDataProvider.SupportsPublishDataByData
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsPublishDataByDoc() As Boolean Implements IElementsDataProvider.SupportsPublishDataByDoc
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsPulishAll() As Boolean Implements IElementsDataProvider.SupportsPulishAll
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsQuery() As Boolean Implements IElementsDataProvider.SupportsQuery
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsPulishAllProjectID() As Boolean Implements IElementsDataProvider.SupportsPulishAllProjectID
        Get
            Return True
        End Get
    End Property
End Class
