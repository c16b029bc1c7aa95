' Turns grave and tree elements from the session into grouped properties on the session sink.
' PublishAll or PublishTrees collect elements by GewerkID and keep one element per RKVID.
' PublishAllInternal then has GraveRows build one DataTable row per RKVID and attaches each
' element to its row. GraveRows combines the grave-to-person links with the person table into
' per-role name lists and a remaining term, and adds quality and species for tree IDs. PublishData
' reads each row and the RKV_ID segments to write one property dictionary per object ID.
Imports TORTERIO.BLL
Imports TORTERIO.TORTERIO2DEngine
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports DOX.Framework.Core
Imports DOX.Framework.Core.ModuleLayers.Best

Public Class BestDataProvider
    Implements IElementsDataProvider

    Private Const Prefix As String = "BEST_"

    ''' <summary>
    ''' Every PropertyValue built here carries this value through ProvidedName;
    ''' BestFuhrparkDataProvider declares an equal constant.
    ''' </summary>
    Public Const ProvidedNameConst As String = "Bestattung"

    Public ReadOnly Property Name As String Implements IElementsDataProvider.Name
        Get
            Return "BestDataProvider"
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

#Region "Publish Data"

    ''' <summary>
    ''' Takes only GewerkID 500 elements whose RKVID begins with one of the given 18-character IDs.
    ''' The HashSet keeps the first element seen per RKVID, so each ID yields exactly one row.
    ''' </summary>
    Friend Sub PublishTrees(session As PropertyPublishSession, TreeIds As List(Of String))
        Try
            Dim TreeIdsAdded = New HashSet(Of String)
            Dim Graves = New List(Of PlanObject)

            For Each Grave In session.GetElementsByGewerkID(500)
                If TreeIds.Contains(Left(Grave.RKVID, 18)) AndAlso Not TreeIdsAdded.Contains(Grave.RKVID) Then
                    TreeIdsAdded.Add(Grave.RKVID)
                    Graves.Add(Grave)
                End If
            Next

            PublishAllInternal(session, Graves)
        Catch ex As Exception
            LogHandler.LogError(GetType(BestDataProvider), ex.ToString(), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is published for an empty list, and errors from GraveRows or PublishData are logged
    ''' here rather than rethrown.
    ''' </summary>
    Friend Sub PublishAllInternal(session As PropertyPublishSession, Graves As List(Of PlanObject))
        Try
            If Graves.Count > 0 Then
                Dim DataTable = GraveRows(session, Graves.Select(Function(Grave) Grave.RKVID).ToList())
                ' One row per grave, in the order of Graves.
                For i As Integer = 0 To Graves.Count - 1
                    ' Pairing by index works because GraveRows adds exactly one row per input ID,
                    ' in input order; filtering or reordering there would attach elements to the
                    ' wrong rows.
                    DataTable.Rows(i)("PlanObject") = Graves(i)
                Next

                PublishData(session, DataTable.Select())
            End If

        Catch ex As Exception
            LogHandler.LogError(GetType(BestDataProvider), ex.ToString(), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one row per grave RKVID with its person lists, remaining term and, for trees,
    ''' quality and species. The PlanObject column is left for the caller to fill.
    ''' </summary>
    Friend Shared Function GraveRows(session As PropertyPublishSession, GraveIds As List(Of String)) As DataTable
        Dim DataTable = New DataTable
        DataTable.Columns.Add("RKV_ID")
        DataTable.Columns.Add("Kunde")
        DataTable.Columns.Add("Interessent")
        DataTable.Columns.Add("Bestatteter")
        DataTable.Columns.Add("Qualitaet")
        DataTable.Columns.Add("Baumart")
        DataTable.Columns.Add("PlanObject", GetType(PlanObject))
        DataTable.Columns.Add("Restlaufzeit", GetType(TimeSpan))
        ' TimeSpan.MaxValue stays for a grave with no link that has both dates; the empty-string
        ' defaults below let the role columns be appended to with &.
        DataTable.Columns.Item("Restlaufzeit").DefaultValue = TimeSpan.MaxValue

        DataTable.Columns.Item("Kunde").DefaultValue = ""
        DataTable.Columns.Item("Interessent").DefaultValue = ""
        DataTable.Columns.Item("Bestatteter").DefaultValue = ""
        DataTable.Columns.Item("Qualitaet").DefaultValue = ""
        DataTable.Columns.Item("Baumart").DefaultValue = ""

        ' With no IDs the empty table is returned and no database call is made.
        If GraveIds.Count > 0 Then
            ' All IDs go into one quoted, comma-separated list, so A and B become 'A','B' and all
            ' links come back from a single call.
            Dim AllPersonsOnGraves = DBlayerBest.SelectPersonForGrab(session.DS, "'" & Join(GraveIds.ToArray(), "','") & "'")

            ' Groups link rows by ID2 so each grave's people are found by key; rows with an empty
            ' ID2 are dropped.
            Dim GraveIDs_AllPersonsRowsDic = New Dictionary(Of String, List(Of DataRow))

            For Each row As DataRow In AllPersonsOnGraves.Rows
                Dim ID2 = row("ID2").ToString

                If ID2 = String.Empty Then Continue For

                If Not GraveIDs_AllPersonsRowsDic.ContainsKey(ID2) Then GraveIDs_AllPersonsRowsDic.Add(ID2, New List(Of DataRow))
                GraveIDs_AllPersonsRowsDic(ID2).Add(row)
            Next

            ' Persons are loaded once and keyed by PNR; ToDictionary throws on a duplicate PNR,
            ' which aborts the whole build.
            Dim AllPersonsDic As Dictionary(Of String, DataRow) = DBlayerBest.SelectAllPersonsForPropertyPublish(session.DS) _
            .Rows.Cast(Of DataRow)() _
            .ToDictionary(Function(row As DataRow) CStr(row("PNR")), Function(row As DataRow) row)

            For Each GraveRKVID In GraveIds
                ' Single quotes are trimmed only for the stored RKV_ID, while the group lookup
                ' uses the ID as passed in.
                Dim GraveID = GraveRKVID.Trim("'")
                Dim GraveRow = DataTable.NewRow
                GraveRow("RKV_ID") = GraveID
                If GraveIDs_AllPersonsRowsDic.ContainsKey(GraveRKVID) Then
                    For Each PersonOnGraveRow In GraveIDs_AllPersonsRowsDic(GraveRKVID)
                        Dim DateText As String = ""
                        ' Date text is added only when both dates exist. Restlaufzeit is DATE_TO
                        ' minus the current time, so it turns negative once DATE_TO has passed,
                        ' and the last dated link in row order wins.
                        If Not IsDBNull(PersonOnGraveRow("DATE_FROM")) AndAlso Not IsDBNull(PersonOnGraveRow("DATE_TO")) Then
                            DateText = ", " & FMCommon.FromX14Date(PersonOnGraveRow("DATE_FROM").ToString).ToString("yyyy.MM.dd") & " - " & FMCommon.FromX14Date(PersonOnGraveRow("DATE_TO").ToString).ToString("yyyy.MM.dd")
                            GraveRow("Restlaufzeit") = FMCommon.FromX14Date(CStr(PersonOnGraveRow("DATE_TO"))) - Now()
                        End If

                        ' Only the last seven characters of ID1 are matched against PNR keys; a
                        ' link whose person is not found adds nothing.
                        Dim PersonID = Right(CStr(PersonOnGraveRow("ID1")), 7)
                        If AllPersonsDic.ContainsKey(PersonID) Then
                            Dim Person = AllPersonsDic(PersonID)
                            ' VB converts the last two XID characters to a number for the
                            ' comparison, so "40" appends to Kunde, "50" to Interessent and "60"
                            ' to Bestatteter, and other codes are ignored. Each entry is FNAM, a
                            ' space, VNAM, the date text and "; ".
                            Select Case Right(PersonOnGraveRow("XID").ToString, 2)
                                Case 40
                                    GraveRow("Kunde") = GraveRow("Kunde") & Person("FNAM") & " " & Person("VNAM") & DateText + "; "
                                Case 50
                                    GraveRow("Interessent") = GraveRow("Interessent") & Person("FNAM") & " " & Person("VNAM") & DateText + "; "
                                Case 60
                                    GraveRow("Bestatteter") = GraveRow("Bestatteter") & Person("FNAM") & " " & Person("VNAM") & DateText + "; "
                            End Select
                        End If
                    Next
                End If
                ' TrimEnd removes only CR and LF characters, so the trailing "; " after the last
                ' entry stays in the text.
                GraveRow("Kunde") = GraveRow("Kunde").ToString.TrimEnd(vbCrLf.ToCharArray)
                GraveRow("Interessent") = GraveRow("Interessent").ToString.TrimEnd(vbCrLf.ToCharArray)
                GraveRow("Bestatteter") = GraveRow("Bestatteter").ToString.TrimEnd(vbCrLf.ToCharArray)

                Dim KATEG As Integer = 0
                ' A third dash segment that parses to 2 (for example "002") triggers the two tree
                ' lookups, which are keyed by the first 18 characters and so need an ID at least
                ' that long. Other IDs keep the empty defaults.
                Dim IdParts = GraveID.Split("-")
                If IdParts.Length > 2 Then
                    If Integer.TryParse(IdParts(2), KATEG) Then
                        If KATEG = 2 Then
                            GraveRow("Qualitaet") = DBlayerBest.SelectBaumQualitaet(session.DS, GraveID.Substring(0, 18))
                            GraveRow("Baumart") = DBlayerBest.SelectBaumart(session.DS, GraveID.Substring(0, 18))
                        End If
                    End If
                End If

                DataTable.Rows.Add(GraveRow)
            Next
        End If
        Return DataTable
    End Function

    ''' <summary>
    ''' Takes GewerkID 500 and 502 elements, keeping the first element per RKVID. Returns 0 even
    ''' when an error was logged.
    ''' </summary>
    Public Function PublishAll(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
        Try
            Dim GraveIdsAdded = New HashSet(Of String)
            Dim Graves = New List(Of PlanObject)

            For Each Grave In session.GetElementsByGewerkID({500, 502})
                If Not GraveIdsAdded.Contains(Grave.RKVID) Then
                    GraveIdsAdded.Add(Grave.RKVID)
                    Graves.Add(Grave)
                End If
            Next

            PublishAllInternal(session, Graves)
        Catch ex As Exception
            LogHandler.LogError(GetType(BestDataProvider), ex.ToString(), ex)
        End Try

        Return 0
    End Function

    Public Function PublishData(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData
        Return 0
    End Function

    ''' <summary>
    ''' Each item must be a DataRow from GraveRows with PlanObject set, or the cast fails.
    ''' Exceptions propagate to the caller, and every caller in this class catches and logs them.
    ''' </summary>
    Public Function PublishData(session As PropertyPublishSession, data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData
        For Each row As DataRow In data
            Dim Grave = CType(row("PlanObject"), PlanObject)
            Dim ObjectID = CStr(row("RKV_ID"))
            ' The third segment selects the layout, and later segments are read by position; CInt
            ' throws if a needed segment is missing or not numeric.
            Dim OIDs = row("RKV_ID").ToString.Split("-")

            Dim ValueDic = New Dictionary(Of String, PropertyValue)
            Dim PropVal As PropertyValue

            PropVal = New PropertyValue("BEST_Kunden", row("Kunde"), "Kunden", ProvidedName, "zugewiesene Kunden", GetType(String).FullName)
            ' The "; " converter matches the separator GraveRows places after each name entry; a
            ' converter that PropertyValue already set is kept.
            If PropVal.Converter Is Nothing Then PropVal.Converter = New TypeConverters.ExpandableStringToArrayConverter("; ")
            ValueDic.Add(PropVal.Name, PropVal)

            PropVal = New PropertyValue("BEST_Interessenten", row("Interessent"), "Interessenten", ProvidedName, "zugewiesene Interessenten", GetType(String).FullName)
            If PropVal.Converter Is Nothing Then PropVal.Converter = New TypeConverters.ExpandableStringToArrayConverter("; ")
            ValueDic.Add(PropVal.Name, PropVal)

            PropVal = New PropertyValue("BEST_Bestatteter", row("Bestatteter"), "Bestatteter", ProvidedName, "zugewiesener Bestatteter", GetType(String).FullName)
            If PropVal.Converter Is Nothing Then PropVal.Converter = New TypeConverters.ExpandableStringToArrayConverter("; ")
            ValueDic.Add(PropVal.Name, PropVal)

            If OIDs.Length > 2 Then
                ' Layout 001 takes Bereich from the second segment, Spalte from the fourth and
                ' Reihe from the fifth.
                If OIDs(2) = "001" Then
                    PropVal = New PropertyValue("BEST_Bereich", CInt(OIDs(1)), "Bereich", ProvidedName, "Bereich", GetType(Integer).FullName)
                    ValueDic.Add(PropVal.Name, PropVal)

                    PropVal = New PropertyValue("BEST_Spalte", CInt(OIDs(3)), "Spalte", ProvidedName, "Spalte", GetType(Integer).FullName)
                    ValueDic.Add(PropVal.Name, PropVal)
                    ' For GewerkID 502, Reihe uses only the first three characters of the fifth
                    ' segment. When that segment is not numeric, its last two characters go to
                    ' GetPlatzText, so "012AB" gives Reihe 12. A numeric segment gives an empty
                    ' Platz.
                    If Grave.GewerkID = 500 Then
                        PropVal = New PropertyValue("BEST_Reihe", CInt(OIDs(4)), "Reihe", ProvidedName, "Reihe", GetType(Integer).FullName)
                        ValueDic.Add(PropVal.Name, PropVal)
                    ElseIf Grave.GewerkID = 502 Then
                        PropVal = New PropertyValue("BEST_Reihe", CInt(Left(OIDs(4), 3)), "Reihe", ProvidedName, "Reihe", GetType(Integer).FullName)
                        ValueDic.Add(PropVal.Name, PropVal)

                        Dim PlatzText As String = ""
                        If Not IsNumeric(OIDs(4)) Then
                            PlatzText = DBlayerBest.GetPlatzText(Right(OIDs(4), 2))
                        End If
                        PropVal = New PropertyValue("BEST_Platz", PlatzText, "Platz", ProvidedName, "Platz", GetType(String).FullName)
                        ValueDic.Add(PropVal.Name, PropVal)
                    End If
                ElseIf OIDs(2) = "002" Then
                    ' Tree layout: Baum and Platz come from the fourth and fifth segments, and
                    ' Qualität and Baumart come from the values GraveRows filled for category 2.
                    PropVal = New PropertyValue("BEST_Baum", CInt(OIDs(3)), "Baum", ProvidedName, "Baum", GetType(Integer).FullName)
                    ValueDic.Add(PropVal.Name, PropVal)

                    PropVal = New PropertyValue("BEST_Platz", CInt(OIDs(4)), "Platz", ProvidedName, "Platz", GetType(Integer).FullName)
                    ValueDic.Add(PropVal.Name, PropVal)

                    PropVal = New PropertyValue("BEST_Qualität", row("Qualitaet"), "Qualität", ProvidedName, "Qualität", GetType(String).FullName)
                    ValueDic.Add(PropVal.Name, PropVal)

                    PropVal = New PropertyValue("BEST_Baumart", row("Baumart"), "Baumart", ProvidedName, "Baumart", GetType(String).FullName)
                    ValueDic.Add(PropVal.Name, PropVal)
                ElseIf OIDs(2) = "003" Then
                    ' Layout 003 adds only Bereich and Grab. Any other third segment, or fewer
                    ' than three segments, publishes just the person lists.
                    PropVal = New PropertyValue("BEST_Bereich", CInt(OIDs(1)), "Bereich", ProvidedName, "Bereich", GetType(Integer).FullName)
                    ValueDic.Add(PropVal.Name, PropVal)

                    PropVal = New PropertyValue("BEST_Grab", CInt(OIDs(3)), "Grab", ProvidedName, "Grab", GetType(Integer).FullName)
                    ValueDic.Add(PropVal.Name, PropVal)
                End If
            End If

            ' Makes one AddData call per row, keyed by the full RKV_ID.
            session.Sink.AddData(Me, ObjectID, ValueDic)
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Returns the Integer 0 boxed as Object without running a query.
    ''' </summary>
    Public Function QueryData(session As PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData
        Return 0
    End Function
#End Region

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

End Class
