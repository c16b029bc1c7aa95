' Loads heated- and cooled-area records and energy-area records from the database for a set of ids
' and hands them to a publish session as named property values. PublishData is the main path: it
' queries, groups rows per RKV_Id, builds Prozent, Temperatur, Anmerkung and Zustand values per
' Bereich, and pushes each group to session.Sink before sending one coloring notice. PublishAll
' simply forwards to PublishData. PublishAllInternal builds its own union query from a
' caller-supplied id string, after ToSqlInList has rewritten that string into a quoted SQL list.
Imports System.Data
Imports System.Data.OleDb
Imports TORTERIO.PlugInLib

Public Class BHFDataProvider
    Implements IElementsDataProvider


    Public Const ProvidedNameConst As String = "EnergieBeheizteFlaeche"

#Region "IElementsDataProvider"
    Public ReadOnly Property Name As String Implements IElementsDataProvider.Name
        Get
            Return "BHFDataProvider"
        End Get
    End Property

    Public ReadOnly Property ProvidedName As String Implements IElementsDataProvider.ProvidedName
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

    ''' <summary>
    ''' Does nothing unless gesId is non-empty and allowRead is set; any failure, including an
    ''' invalid id list from ToSqlInList, is logged rather than thrown.
    ''' </summary>
    Friend Sub PublishAllInternal(allowRead As Boolean, gesId As String, ByVal session As PropertyPublishSession)
        Try
            If (gesId <> String.Empty) Then
                If allowRead Then
                    gesId = ToSqlInList(gesId)
                    ''Wichtig die temperatur ist für beide tabellen vorhanden

                    Dim sql As String = "select *,1 as mode from T_EM_BeheizteFlaeche where left(rkv_id,14) in (" + gesId + ") "
                    sql &= "union select *,2 as mode from T_EM_gekuehlteFlaeche where left(rkv_id,14) in (" + gesId + ") "

                    Dim dt As DataTable = session.DS.RunQuery(sql)
                    PublishData(session, dt.Select())
                    session.Sink.PublishInformation("Eigenschaftenfärbung", "BHFMain", Nothing, Nothing)
                End If
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(BHFDataProvider), "Fehler beim publizieren der Daten BHFDataProvider.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Input that does not start with a quote is treated as one id: quotes inside it are doubled
    ''' and it is wrapped, so ab'c becomes 'ab''c'. Otherwise it is parsed as a comma-separated list
    ''' of quoted values, and each value is re-escaped. For example, 'A' , 'B''C' becomes
    ''' 'A','B''C'.
    ''' </summary>
    Private Shared Function ToSqlInList(ids As String) As String
        If Not ids.StartsWith("'") Then
            Return "'" & ids.Replace("'", "''") & "'"
        End If
        Dim values As New List(Of String)
        Dim pos As Integer = 0
        ' Each pass of this loop must start exactly on an opening quote. Leading spaces or a bare
        ' word therefore raise ArgumentException.
        While pos < ids.Length
            If ids(pos) <> "'"c Then
                Throw New ArgumentException("Ungültige Liste von IDs.", NameOf(ids))
            End If
            pos += 1
            Dim value As New System.Text.StringBuilder()
            Dim closed As Boolean = False
            While pos < ids.Length
                If ids(pos) = "'"c Then
                    ' A doubled quote inside a value stands for one literal quote. A single quote
                    ' closes the value.
                    If pos + 1 < ids.Length AndAlso ids(pos + 1) = "'"c Then
                        value.Append("'"c)
                        pos += 2
                    Else
                        pos += 1
                        closed = True
                        Exit While
                    End If
                Else
                    value.Append(ids(pos))
                    pos += 1
                End If
            End While
            If Not closed Then
                Throw New ArgumentException("Ungültige Liste von IDs.", NameOf(ids))
            End If
            ' The unescaped value is escaped again here, so the output always uses doubled quotes
            ' no matter how the input wrote them.
            values.Add("'" & value.ToString().Replace("'", "''") & "'")
            While pos < ids.Length AndAlso Char.IsWhiteSpace(ids(pos))
                pos += 1
            End While
            ' After a value, only whitespace and then either the end or a comma may follow. A
            ' comma with nothing after it, as in 'A', raises ArgumentException.
            If pos < ids.Length Then
                If ids(pos) <> ","c Then
                    Throw New ArgumentException("Ungültige Liste von IDs.", NameOf(ids))
                End If
                pos += 1
                While pos < ids.Length AndAlso Char.IsWhiteSpace(ids(pos))
                    pos += 1
                End While
                If pos >= ids.Length Then
                    Throw New ArgumentException("Ungültige Liste von IDs.", NameOf(ids))
                End If
            End If
        End While
        Return String.Join(",", values)
    End Function

    ''' <summary>
    ''' No Return is written, so the function yields Integer's default, 0.
    ''' </summary>
    Public Function PublishAll(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
        Try

            PublishData(session)

        Catch ex As Exception
            LogHandler.LogError(GetType(BHFDataProvider), "Fehler beim publizieren der Daten BHFDataProvider.", ex)
        End Try
    End Function

    Public Function PublishData(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData
        Try
            ' If GesIds is Nothing, the null-conditional makes the comparison Nothing, which If
            ' treats as False, so nothing is queried.
            If session.GesIds?.Count > 0 Then

                Dim sql As String = "select * from t_em_energieflaechen a left join t_em_energieflaechen_bereiche b on a.bereichsid = b.autoid where left(rkv_id,14) in (" & session.GesIDsStr(True) & ") "
                ' Grouping by RKV_Id gives one property set per element. Each row in a group is
                ' one Bereich joined from the areas table.
                Dim q = From row As DataRow In session.DS.RunQuery(sql).Rows
                        Group By rkvid = row("RKV_Id") Into Group

                Dim data As New Dictionary(Of String, String)

                For Each row In q
                    Dim Properties = New Dictionary(Of String, PropertyValue)

                    If Not data.ContainsKey(row.rkvid) Then
                        data.Add(row.rkvid, Nothing)
                    End If

                    For Each itm In row.Group

                        ' A NULL percent becomes "0", so such an area counts as not present below.
                        ' IIf evaluates both branches, but ToString on DBNull does not throw.
                        Dim pc As String = IIf(IsDBNull(itm("percent")), "0", itm("percent").ToString)
                        Dim pv As New PropertyValue("Prozent" & itm("Bereich").ToString, pc, "Prozent", itm("Bereich").ToString, "Prozent", GetType(String).FullName)
                        ' The keys are the prefix plus the Bereich. If two rows in one group share
                        ' a Bereich, Dictionary.Add throws, and the outer Catch then ends the
                        ' whole publish.
                        Properties.Add(pv.Name, pv)

                        pv = New PropertyValue("Temperatur" & itm("Bereich").ToString, itm("Temperatur").ToString, "Temperatur", itm("Bereich").ToString, "Temperatur", GetType(String).FullName)
                        Properties.Add(pv.Name, pv)

                        pv = New PropertyValue("Anmerkung" & itm("Bereich").ToString, itm("anmerkung").ToString, "Anmerkung", itm("Bereich").ToString, "Anmerkung", GetType(String).FullName)
                        Properties.Add(pv.Name, pv)

                        ' CDbl parses with the current culture. For example, percent 25 gives
                        ' "Ja", while 0 or NULL gives "Nein".
                        If CDbl(pc) = 0 Then
                            pv = New PropertyValue("Zustand" & itm("Bereich").ToString, "Nein", itm("Bereich").ToString, itm("Bereich").ToString, itm("Bereich").ToString, GetType(String).FullName)
                            Properties.Add(pv.Name, pv)
                        Else
                            pv = New PropertyValue("Zustand" & itm("Bereich").ToString, "Ja", itm("Bereich").ToString, itm("Bereich").ToString, itm("Bereich").ToString, GetType(String).FullName)
                            Properties.Add(pv.Name, pv)
                        End If

                    Next

                    ' Each element's set is published once, after all of its area rows have been
                    ' collected.
                    session.Sink.AddData(Me, row.rkvid, Properties)
                Next
                ' This is sent once after all elements, and only when there was at least one id.
                session.Sink.PublishInformation("Eigenschaftenfärbung", "EMBFMain ", Nothing, Nothing)
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(BHFDataProvider), "Fehler beim publizieren der Daten BHFDataProvider.", ex)
        End Try
    End Function

    Public Function PublishData(session As PropertyPublishSession, data As IList) As Integer Implements IElementsDataProvider.PublishData
    End Function

    Public Function QueryData(session As PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData
    End Function

    Public ReadOnly Property SupportsPublishDataByData As Boolean Implements IElementsDataProvider.SupportsPublishDataByData
        Get
            Return False
        End Get
    End Property 'Publication by document ist enough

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
