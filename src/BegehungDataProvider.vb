' Publishes inspection properties for plan elements: open measures per element, plus tour results
' with the latest rating date. PublishAll first seeds its dictionaries from the session's
' elements. Then, for each floor id, it runs two stored procedures and merges their rows into the
' same dictionaries, keyed by element id. Finally it hands the sink one property set per key for
' measures, then one per key for tour data. Only PublishAll does work: the publish and query
' members throw NotImplementedException, and exceptions inside PublishAll are logged rather than
' rethrown.
Imports TORTERIO.Interfaces

Public Class BegehungDataProvider
    Implements IElementsDataProvider


    Private Const Address As String = "Begehung"
    Private Const DataCollectorAddress As String = "TORTERIOPlugIn.DRARALIODataCollector"
    Private Const PropertyColorAddress As String = "Eigenschaftenfärbung"


    Public ReadOnly Property Name As String Implements IElementsDataProvider.Name
        Get
            Return "BegehungDataProvider"
        End Get
    End Property

    Public ReadOnly Property ProvidedName As String Implements IElementsDataProvider.ProvidedName
        Get
            Return String.Empty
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

    ''' <summary>
    ''' Returns no explicit value, so the result is the Integer default 0 both on success and after
    ''' a logged exception. The five dictionaries share element ids as keys. listGesId and
    ''' listBegehungen are always filled together for the measures pass. listBegehungenRundgang,
    ''' listBegehungRundgang and listLastDate are always filled together for the tour pass, so each
    ''' publish loop can index its companion dictionaries without a missing key.
    ''' </summary>
    Public Function PublishAll(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
        Try
            Dim listGesId As New Dictionary(Of String, List(Of String))
            Dim listBegehungRundgang As New Dictionary(Of String, String)
            Dim listBegehungenRundgang As New Dictionary(Of String, List(Of String))
            Dim listLastDate As New Dictionary(Of String, String)
            Dim listBegehungen As New Dictionary(Of String, String)

            Dim listGes As New List(Of String)
            Dim listGesIds As List(Of String) = session.GesIds

            For Each el As PlanObject In session.GetAllElements
                ' Collects the distinct first 14 characters of element ids; ids shorter than 14
                ' are skipped so Substring cannot throw. This list serves as the floor ids only
                ' when the session supplies none.
                If el.RKVID <> String.Empty AndAlso el.RKVID.Length >= 14 AndAlso Not listGes.Contains(el.RKVID.Substring(0, 14)) Then listGes.Add(el.RKVID.Substring(0, 14))
                ' Elements with GewerkID 49 get entries in all five dictionaries up front. They
                ' are therefore published with empty text and "Nein" flags even when neither
                ' procedure returns a row for them. The ContainsKey guards stop a repeated id from
                ' making Add throw.
                If el.RKVID <> String.Empty AndAlso el.GewerkID = 49 Then
                    If Not listGesId.ContainsKey(el.RKVID) Then listGesId.Add(el.RKVID, New List(Of String))
                    If Not listBegehungen.ContainsKey(el.RKVID) Then listBegehungen.Add(el.RKVID, "Nein")
                    If Not listBegehungenRundgang.ContainsKey(el.RKVID) Then
                        listBegehungenRundgang.Add(el.RKVID, New List(Of String))
                    End If
                    If Not listBegehungRundgang.ContainsKey(el.RKVID) Then
                        listBegehungRundgang.Add(el.RKVID, "")
                    End If
                    If Not listLastDate.ContainsKey(el.RKVID) Then
                        listLastDate.Add(el.RKVID, "Nein")
                    End If
                End If
            Next

            ' A Nothing or empty session list falls back to the prefixes gathered above; a
            ' non-empty session list is used as given.
            If listGesIds Is Nothing OrElse listGesIds.Count = 0 Then
                listGesIds = listGes
            End If

            Dim sql As String
            ' Holds the tour type of the last tour row read across all floors, and every published
            ' category is built from this single value. With no tour rows at all, the category is
            ' just "Begehung " with nothing appended.
            Dim BgArt As String = ""

            For Each _gesid As String In listGesIds

                ' The procedure is executed only if it exists on the server, and the floor id is
                ' passed as a parameter rather than spliced into the SQL text.
                sql = "if exists (select * from sys.procedures where name='spGetMassnahmenForRaumID')" & _
                        vbNewLine & "begin" & _
                        vbNewLine & vbTab & "EXEC" & vbTab & "[BGH].[spGetMassnahmenForRaumID]" & _
                        vbNewLine & vbTab & vbTab & vbTab & "@gesid" & _
                        vbNewLine & "end" & vbNewLine

                Dim dt As System.Data.DataTable = session.DS.RunQuery(sql, New System.Data.Common.DbParameter() {session.DS.GetNewParameter("@gesid", _gesid)})

                For Each dr As System.Data.DataRow In dt.Rows
                    Dim elId As String = dr("EL_ID").ToString
                    ' Rows may name elements the session did not list; they get the same pair of
                    ' entries here so the measures publish loop finds both.
                    If Not listGesId.ContainsKey(elId) Then listGesId.Add(elId, New List(Of String))
                    If Not listBegehungen.ContainsKey(elId) Then listBegehungen.Add(elId, "Nein")
                    Dim list As List(Of String) = listGesId(elId)
                    ' A row with a null ID or CRDAT still registers the element but adds no text
                    ' and leaves its flag at "Nein". Each kept row becomes "mn1, CRDAT as
                    ' dd.MM.yyyy, BESCHREIBUNG" and switches the flag to "Ja".
                    If Not IsDBNull(dr("ID")) AndAlso Not IsDBNull(dr("CRDAT")) Then
                        list.Add(dr("mn1").ToString & ", " & CDate(dr("CRDAT")).ToString("dd.MM.yyyy") & ", " & dr("BESCHREIBUNG").ToString)
                        listBegehungen(elId) = "Ja"
                    End If
                Next

                ' Same existence guard for the tour procedure, whose rows are keyed by RKV_ID
                ' instead of EL_ID.
                sql = "if exists (select * from sys.procedures where name='spGetRGForRaumID')" & _
                        vbNewLine & "begin" & _
                        vbNewLine & vbTab & "EXEC" & vbTab & "[BGH].[spGetRGForRaumID]" & _
                        vbNewLine & vbTab & vbTab & vbTab & "@gesid" & _
                        vbNewLine & "end" & vbNewLine

                Dim dtRG As System.Data.DataTable = session.DS.RunQuery(sql, New System.Data.Common.DbParameter() {session.DS.GetNewParameter("@gesid", _gesid)})
                'Rundgang
                For Each dr As System.Data.DataRow In dtRG.Rows
                    BgArt = dr("RGTYPNAME").ToString
                    Dim elId As String = dr("RKV_ID").ToString
                    ' All three tour entries are added together, keeping the tour publish loop's
                    ' lookups valid for ids seen only here.
                    If Not listBegehungenRundgang.ContainsKey(elId) Then
                        listBegehungenRundgang.Add(elId, New List(Of String))
                    End If
                    If Not listBegehungRundgang.ContainsKey(elId) Then
                        listBegehungRundgang.Add(elId, "")
                    End If
                    If Not listLastDate.ContainsKey(elId) Then
                        listLastDate.Add(elId, "Nein")
                    End If
                    Dim list As List(Of String) = listBegehungenRundgang(elId)
                    ' A tour name is listed only for rated rows, where Bewertet is not null and
                    ' the name is not empty.
                    If Not IsDBNull(dr("Bewertet")) AndAlso dr("Rundgang").ToString <> String.Empty Then list.Add(dr("Rundgang").ToString)
                    'Letzter Absschlussdatum
                    If Not IsDBNull(dr("Bewertet")) Then
                        ' Keeps the latest rating date per element as text. In yyyy.MM.dd the
                        ' year, month and day are fixed-width and in that order, so string
                        ' comparison matches date order, and the seeded empty string loses to any
                        ' date. Or does not short-circuit, so CDate runs even for the empty case,
                        ' which is harmless here because Bewertet was checked for null.
                        ' listLastDate turns "Ja" once any rated row is seen.
                        If listBegehungRundgang(elId) = "" Or CDate(dr("Bewertet")).ToString("yyyy.MM.dd") > listBegehungRundgang(elId) Then
                            listBegehungRundgang(elId) = CDate(dr("Bewertet")).ToString("yyyy.MM.dd")
                            listLastDate(elId) = "Ja"
                        End If
                    End If
                Next
            Next

            ' Sorting uses the default string comparer; since every entry starts with mn1,
            ' measures are ordered by that field first.
            For Each key As String In listGesId.Keys
                'Wenn dann mal die Sortierung stattfinden soll
                listGesId(key).Sort()

                Dim propVals As New Dictionary(Of String, PropertyValue)
                ' Entries are joined with line breaks into one string, so an element without
                ' measures publishes an empty string.
                propVals.Add("Massnahmen", New PropertyValue("BegehungMassnahmen", Join(listGesId(key).ToArray, vbNewLine), "Offene Massnahmen", "Begehung " & BgArt, "", GetType(String).FullName))
                ' A converter is attached only when the PropertyValue did not come with one.
                If propVals("Massnahmen").Converter Is Nothing Then propVals("Massnahmen").Converter = New TypeConverters.ExpandableStringToArrayConverter("|| ")
                propVals.Add("HasMassnahmen", New PropertyValue("BegehungHasMassnahmen", listBegehungen(key), "Offene Massnahmen vorhanden", "Begehung " & BgArt, "", GetType(String).FullName))
                session.Sink.AddData(Me, key, propVals)
            Next

            ' A second property set is published under the tour keys; an id present in both passes
            ' receives AddData twice, each time with different property names.
            For Each key As String In listBegehungenRundgang.Keys
                Dim propVals As New Dictionary(Of String, PropertyValue)
                propVals.Add("Rundgang", New PropertyValue("BegehungRundgang", Join(listBegehungenRundgang(key).ToArray, vbNewLine), "Rundgang", "Begehung " & BgArt, "", GetType(String).FullName))
                If propVals("Rundgang").Converter Is Nothing Then propVals("Rundgang").Converter = New TypeConverters.ExpandableStringToArrayConverter("|| ")
                ' LastDate takes the yyyy.MM.dd text (or empty) from listBegehungRundgang, while
                ' Bewertet takes the Ja/Nein flag from listLastDate.
                propVals.Add("LastDate", New PropertyValue("BegehungLastDate", listBegehungRundgang(key), "Letzte Begehung", "Begehung " & BgArt, "", GetType(String).FullName))
                propVals.Add("Bewertet", New PropertyValue("BegehungBewertet", listLastDate(key), "Ist der Raum begangen", "Begehung " & BgArt, "", GetType(String).FullName))
                session.Sink.AddData(Me, key, propVals)
            Next

        Catch ex As Exception
            ' Any failure, such as a missing column in a procedure result, stops the whole run:
            ' keys already passed to the sink stay published and the rest are skipped.
            TORTERIO.LogHandler.LogError(GetType(BegehungDataProvider), "Fehler beim Publizieren der Eigenschaften! (BegehungDataProvider)" & vbNewLine & ex.Message, ex)
        End Try
    End Function

    Public Function PublishData(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData
        Throw New NotImplementedException()
    End Function

    Public Function PublishData(session As PropertyPublishSession, data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData
        Throw New NotImplementedException()
    End Function

    Public Function QueryData(session As PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Both the by-data and by-doc flags return False, matching the two PublishData overloads,
    ''' which throw.
    ''' </summary>
    Public ReadOnly Property SupportsPublishDataByData As Boolean Implements IElementsDataProvider.SupportsPublishDataByData
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsPublishDataByDoc As Boolean Implements IElementsDataProvider.SupportsPublishDataByDoc
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsPulishAll As Boolean Implements IElementsDataProvider.SupportsPulishAll
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsQuery As Boolean Implements IElementsDataProvider.SupportsQuery
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsPulishAllProjectID As Boolean Implements IElementsDataProvider.SupportsPulishAllProjectID
        Get
            Return True
        End Get
    End Property

End Class
