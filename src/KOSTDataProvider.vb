' Publishes cost-center allocations of rooms and parking spaces as element properties into a
' publishing session, and adds a second provider that sends markup coloring notices. For each
' object key in the session, PublishAll looks up the versions and checks read rights, then calls
' PublishAllInternal once per version. PublishAllInternal fills the SQL placeholders with the
' version and the quoted key, runs the query through the session's data source and hands the rows
' to PublishData. PublishData groups the rows per RKV_ID, tops up the rounded percentages to 100
' on the largest share, builds text properties for each group and adds them to the session sink.
' MarkupDataProvider adds an empty property set per RKV_ID and raises only a coloring notice.
Imports TORTERIO.Server.Interface
Imports Secure.Interface

''' <summary>
''' Rows reach this provider through PublishAll, which calls PublishAllInternal for each version, or
''' through PublishData with a row list. QueryData yields Nothing.
''' </summary>
Public Class KOSTDataProvider
    Implements IElementsDataProvider

    ''' <summary>
    ''' KostPrec sets the decimal places for percentages, and also for the rounding of each per-row
    ''' area in PublishData and GetKostRowInfo. AreaPrec sets them for area totals and displayed
    ''' areas.
    ''' </summary>
    Private Const KostPrec As Integer = 2
    Private Const AreaPrec As Integer = 2
    Public Const ProvidedNameConst As String = "Kostenstellen"
    ''' <summary>
    ''' These names are built from ProvidedNameConst. PublishAll passes ProvNameBestand to the
    ''' security provider when it checks read rights for each object key.
    ''' </summary>
    Public Const ProvNameVersVW As String = ProvidedNameConst + "_Versionsverwaltung"
    Public Const ProvNameBestand As String = ProvidedNameConst + "_Bestand"
    Public Const ProvNamePlanung As String = ProvidedNameConst + "_Planung"
    Public Const ProvidedNameManuelle As String = ProvidedNameConst + "_ManuelleEingabe"
    Public Const ProvidedNameEdit As String = ProvidedNameConst + "_Bearbeiten"


    Public ReadOnly Property Name() As String Implements IElementsDataProvider.Name
        Get
            Return "KOSTDataProvider"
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
    ''' Loads and publishes the allocation rows for one version and one object key. Nothing happens
    ''' when GesId is empty or VersionID is below 0. Any exception, including one from the query or
    ''' from PublishData, is logged and swallowed, so PublishAll goes on with the next version.
    ''' </summary>
    Friend Sub PublishAllInternal(VersionID As Integer, ByVal AllowRead As Boolean, ByVal GesId As String, ByVal session As PropertyPublishSession)
        Try

            LogHandler.LogDebug(GetType(KOSTDataProvider), String.Format("PublishAllInternal VersionID: {0}, AllowRead: {1}, GesId: {2}", VersionID, AllowRead, GesId))

            If GesId <> String.Empty AndAlso VersionID > -1 Then
                ' QuoteGesIds always returns at least a pair of quotes, so from here on GesId is
                ' never empty and the inner branch depends on AllowRead alone.
                GesId = QuoteGesIds(GesId)

                If GesId <> String.Empty AndAlso AllowRead = True Then

                    ' Placeholders are replaced as plain text. @gesid goes last, so the quoted ids
                    ' it inserts are not scanned by the earlier replacements.
                    Dim sql As String = GetSqlPublishAllKostNew()
                    sql = sql.Replace("@ogroup", session.SecProv.CurrentUser.Organisation)
                    sql = sql.Replace("@kversid", CStr(VersionID))
                    sql = sql.Replace("@gesid", GesId)
                    Dim tblRoomKOST As DataTable
                    tblRoomKOST = session.DS.RunQuery(sql)
                    ' The table goes through BereicheZusammenfassen before publishing, so
                    ' PublishData sees the rows as that call leaves them.
                    FMKostenLayer.BereicheZusammenfassen(tblRoomKOST)

                    ' Select with no filter returns all rows as a DataRow array, which serves as
                    ' the IList that PublishData takes.
                    PublishData(session, tblRoomKOST.Select)
                Else

                    ' Without read rights no properties are added, but the same coloring, labeling
                    ' and data-changed notices still go out under KOSTMan.
                    session.Sink.PublishInformation("Eigenschaftenfärbung", "KOSTMan", Nothing, Nothing)
                    session.Sink.PublishInformation("Beschriften", "KOSTMan", Nothing, Nothing)
                    session.Sink.CollectedDataChanged("KOSTMan")
                End If
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(KOSTDataProvider), "Fehler beim PublishAllInternal der Daten Belegungsmanagement.", ex)
        End Try
    End Sub
    Private Shared Function QuoteGesIds(ByVal value As String) As String
        If value.StartsWith("'") Then
            Dim items As New List(Of String)
            Dim pos As Integer = 0
            Dim valid As Boolean = True
            ' Each pass reads one quoted item and the comma after it. A missing opening quote, an
            ' unclosed item, or any other character where a comma belongs marks the list invalid.
            Do
                While pos < value.Length AndAlso Char.IsWhiteSpace(value(pos))
                    pos += 1
                End While
                ' After a trailing comma the scan reaches the end here, so 'A', counts as invalid
                ' and takes the fallback.
                If pos >= value.Length OrElse value(pos) <> "'"c Then
                    valid = False
                    Exit Do
                End If
                pos += 1
                Dim item As New System.Text.StringBuilder()
                Dim closed As Boolean = False
                While pos < value.Length
                    Dim c As Char = value(pos)
                    If c = "'"c Then
                        ' Two quotes in a row inside an item stand for one quote character, and a
                        ' single quote ends the item.
                        If pos + 1 < value.Length AndAlso value(pos + 1) = "'"c Then
                            item.Append("'"c)
                            pos += 2
                        Else
                            pos += 1
                            closed = True
                            Exit While
                        End If
                    Else
                        item.Append(c)
                        pos += 1
                    End If
                End While
                If Not closed Then
                    valid = False
                    Exit Do
                End If
                ' The item was unescaped above and is escaped again here, so each literal in the
                ' result has exactly its inner quotes doubled.
                items.Add("'" & item.ToString().Replace("'", "''") & "'")
                While pos < value.Length AndAlso Char.IsWhiteSpace(value(pos))
                    pos += 1
                End While
                If pos >= value.Length Then Exit Do
                If value(pos) <> ","c Then
                    valid = False
                    Exit Do
                End If
                pos += 1
            Loop
            If valid Then
                Return String.Join(",", items)
            End If
        End If
        ' Fallback: the whole input, quotes included, becomes one literal. An unclosed 'A gives
        ' '''A'.
        Return "'" & value.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Walks every object key in the session. For each key, the versions come from
    ''' GetVersionBestandByBerIdAndRKVId using the key's first six characters, the inherited read
    ''' policy comes from the security provider under ProvNameBestand, and each version row triggers
    ''' PublishAllInternal. It returns 0, since no value is assigned.
    ''' </summary>
    Public Function PublishAll(ByVal session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll

        Try
            session.LogPublishAll(Me)
            ' When GesIds is Nothing, ?. yields Nothing, which If treats as False, so a missing
            ' list takes the logging branch just like an empty one.
            If session.GesIds?.Count > 0 Then
                LogHandler.LogDebug(GetType(BELDataProvider), session.GesIds.Count & " Objektschluessel im Dokument gefunden.")

                For Each GesId As String In session.GesIds
                    ' Substring(0, 6) throws for a key shorter than six characters. The catch
                    ' below logs it, and the remaining keys are skipped.
                    Dim RvsID As DataTable = FMVersionLayer.GetVersionBestandByBerIdAndRKVId(session.DS, 4, GesId.Substring(0, 6)) 'Fläche Bestand
                    Dim AllowRead As ISecurityPolicy = session.SecProv.GetInheritedSecPolicyProjectDependend(ProvNameBestand, GesId)
                    LogHandler.LogDebug(GetType(BELDataProvider), String.Format("Eigenschaften werden exportiert von: {0}, SecPolicy - Read: {1}, Write: {2}, Level: {3}", GesId, AllowRead.AllowRead, AllowRead.AllowWrite, AllowRead.GroupLevel))
                    For Each dr As DataRow In RvsID.Rows
                        PublishAllInternal(CType(dr("ID"), Integer), AllowRead.AllowRead, GesId, session)
                    Next
                Next

            Else
                LogHandler.LogDebug(GetType(BELDataProvider), "Keine Objektschluessel im Plan gefunden.")
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(BELDataProvider), "Fehler beim publizieren der Daten KOSTDataProvider.", ex)
        End Try


    End Function

    ''' <summary>
    ''' Returns 0 without touching the session. Rows are published only through the overload that
    ''' takes data.
    ''' </summary>
    Public Function PublishData(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData

    End Function

    ''' <summary>
    ''' Expects DataRow items with RKV_ID, PROZENT, FLAECHE, NAME, KOSTEN_ID, Bereich, Version,
    ''' VERS_Name and Vers_ID, with BESCHREIBUNG optional. Exceptions are not caught here; when
    ''' called from PublishAllInternal they end in its catch. An empty list publishes nothing, not
    ''' even the notices.
    ''' </summary>
    Public Function PublishData(session As PropertyPublishSession, data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData
        Dim state As String = String.Empty


        If data.Count > 0 Then

            ' Groups the rows per RKV_ID together with the sum of their percentages rounded to two
            ' places. Order By needs every group's sum before it yields the first group, so all
            ' sums are fixed before the loop changes any PROZENT.
            Dim kostenGruppen = From row As DataRow In data
                              Group By RKV_ID = row("RKV_ID") Into Group, sumKstRound = Sum(Math.Round(CDbl(row("PROZENT")), KostPrec))
                              Select Group, rkvid = RKV_ID, sumKstRound
                              Order By rkvid, sumKstRound


            For Each kostenGruppe In kostenGruppen
                Dim firstRow As DataRow = kostenGruppe.Group(0)
                ' OrderByDescending is stable, so when shares are tied the earliest row in the
                ' group receives the difference.
                Dim rowWithMaxAnteil As DataRow = kostenGruppe.Group.OrderByDescending(Function(row As DataRow) row("PROZENT")).FirstOrDefault

                ' The rounding difference is written into the DataRow itself, so every later read
                ' of PROZENT (in the text, the area and GetKostRowInfo) sees the adjusted share.
                ' Example: three rows at 33.333 each round to 33.33, the sum is 99.99 and diff is
                ' 0.01, so the first row becomes 33.343, shown as 33.34.
                If kostenGruppe.sumKstRound <> 100.0 Then
                    Dim diff = Math.Round(100 - kostenGruppe.sumKstRound, KostPrec)
                    rowWithMaxAnteil("PROZENT") += diff
                End If
                Dim tempText As String = ""
                Dim tempValue As String = ""
                Dim tempName As String = ""
                Dim tempKostenID As String = ""
                Dim thisKostenValues As New Dictionary(Of String, PropertyValue)


                ' Area per row is the space area times its rounded share, rounded to two
                ' decimals, as GetKostRowInfo shows it. areaDiff then takes the whole area
                ' from the first row only. Example: 10 m² at 33.34/33.33/33.33 gives 3.33
                ' three times, sum 9.99, areaDiff 0.01. Row("FLAECHE") finds the column
                ' aliased flaeche because DataRow column lookup ignores case when the name is
                ' unique. A room without an area counts 0 here and shows no area.
                Dim area As Double = kostenGruppe.Group.Select(Function(row As DataRow) Math.Round(If(IsDBNull(row("FLAECHE")), 0.0, CDbl(row("FLAECHE"))) / 100 * Math.Round(CDbl(row("PROZENT")), KostPrec), KostPrec)).Sum()
                area = Math.Round(area, AreaPrec) 'if number has more than x digits after comma; then the sum is rounded too. this happens espacialy in the gui's, so the sum is incorrect too then

                'Wenn der Raum ungerade aufgeteilt wurde, dann wurde der Diff der Kostenstelle zugeschlagen, die den größten Flächenanteil hat.
                'Die Flächen Rundungsdifferenzen wurden schon im Code berücksichtigt. Also einfach die Prozentdifferenzen berücksichtigen.
                Dim areaDiff As Double = If(IsDBNull(firstRow("FLAECHE")), 0.0, Math.Round(firstRow("FLAECHE") - area, AreaPrec))

                ' Builds four parallel strings with one entry per row, in group order. Each entry
                ' ends with a separator that the trims below remove.
                For cntKost As Integer = 0 To kostenGruppe.Group.Count - 1
                    Dim kostenRow As DataRow = kostenGruppe.Group(cntKost)

                    tempText += kostenRow("NAME").ToString & " (" & FormatNumber(CDbl(kostenRow("PROZENT")), KostPrec) & "), "
                    ' Only the row that received the percentage difference also gets areaDiff, so
                    ' the areas listed in KOSTS2 add up to the room area: 3.34 + 3.33 + 3.33 for
                    ' 10 m².
                    tempValue += vbNewLine & GetKostRowInfo(kostenRow, cntKost, If(kostenRow.Equals(rowWithMaxAnteil), areaDiff, 0.0))
                    tempName += kostenRow("NAME").ToString & " (" & kostenRow("kosten_id") & "), "
                    tempKostenID += kostenRow("kosten_id").ToString & ", "

                Next
                ' TrimEnd takes comma and space as separate characters, not as a string, so it
                ' also strips those characters from the end of the last entry. TrimStart removes
                ' the line break placed before the first KOSTS2 entry.
                tempText = tempText.TrimEnd(", ".ToCharArray)
                tempValue = tempValue.TrimStart(vbNewLine.ToCharArray)
                tempName = tempName.TrimEnd(", ".ToCharArray)
                tempKostenID = tempKostenID.TrimEnd(", ".ToCharArray)

                ' KOST holds the name when there is a single cost center, and the marker **MB**
                ' when the room is split across several.
                Dim pValue As New PropertyValue("KOST", If(kostenGruppe.Group.Count = 1, firstRow("NAME"), "**MB**"), "Kostenstelle", "Kostenstellenmanagement", "", GetType(String).FullName)
                thisKostenValues.Add(pValue.Name, pValue)
                pValue = New PropertyValue("KOSTS", tempText, ProvidedNameConst, "Kostenstellenmanagement", "", GetType(String).FullName)
                thisKostenValues.Add(pValue.Name, pValue)
                pValue = New PropertyValue("KOSTS2", tempValue, "Kostenstellen (%)", "Kostenstellenmanagement", "", GetType(String).FullName)
                thisKostenValues.Add(pValue.Name, pValue)
                pValue = New PropertyValue("KOSTENmitID", tempName, "Kostenstelle (ID)", "Kostenstellenmanagement", "", GetType(String).FullName)
                thisKostenValues.Add(pValue.Name, pValue)

                pValue = New PropertyValue("KOSTENID", tempKostenID, "KostenID", "Kostenstellenmanagement", "", GetType(String).FullName)
                thisKostenValues.Add(pValue.Name, pValue)

                pValue = New PropertyValue("KOSTBereich", firstRow("Bereich").ToString, "Bereich", "Kostenstellenmanagement", "", GetType(String).FullName)
                thisKostenValues.Add(pValue.Name, pValue)

                ' KOSTBeschr is left out when the table has no BESCHREIBUNG column. The other
                ' columns are read unconditionally, and a missing one throws.
                If firstRow.Table.Columns.Contains("BESCHREIBUNG") Then
                    pValue = New PropertyValue("KOSTBeschr", firstRow("BESCHREIBUNG"), "Beschreibung", "Kostenstellenmanagement", "", GetType(String).FullName)
                    thisKostenValues.Add(pValue.Name, pValue)
                End If
                pValue = New PropertyValue("KOSTVersion", firstRow("Version").ToString, "Version", "Kostenstellenmanagement", "", GetType(String).FullName)
                thisKostenValues.Add(pValue.Name, pValue)
                pValue = New PropertyValue("KOSTVersName", firstRow("VERS_Name").ToString, "Versionsname", "Kostenstellenmanagement", "", GetType(String).FullName)
                thisKostenValues.Add(pValue.Name, pValue)
                pValue = New PropertyValue("KOSTVersID", firstRow("Vers_ID").ToString, "Versions-Id", "Kostenstellenmanagement", "", GetType(String).FullName)
                thisKostenValues.Add(pValue.Name, pValue)

                ' Properties are keyed by the group's RKV_ID. The notices after the loop go out
                ' once for all groups.
                session.Sink.AddData(Me, CStr(kostenGruppe.rkvid), thisKostenValues)
            Next

            session.Sink.PublishInformation("Eigenschaftenfärbung", "KOSTMan", Nothing, Nothing)
            session.Sink.PublishInformation("Beschriften", "KOSTMan", Nothing, Nothing)

            session.Sink.CollectedDataChanged("KOSTMan")

        End If
    End Function

    ''' <summary>
    ''' Builds one KOSTS2 line from KSt, the zero-based index, KOSTEN_ID, the share and the area.
    ''' The area uses the same rounding as PublishData, plus diffArea. Example: 10 m² at 33.343%
    ''' gives 10/100*33.34 = 3.334, rounded to 3.33, plus 0.01, shown as KSt0: id 33.34% 3.34m2.
    ''' Without an area the m2 part is dropped; without a share both parts are dropped.
    ''' </summary>
    Private Function GetKostRowInfo(ByVal dr As DataRow, ByVal Cnt As Integer, ByVal diffArea As Double) As String
        If Not IsDBNull(dr("PROZENT")) AndAlso Not IsDBNull(dr("FLAECHE")) Then
            Dim area As Double = Math.Round(CDbl(dr("FLAECHE")) / 100 * Math.Round(CDbl(dr("PROZENT")), KostPrec), KostPrec) + diffArea
            Return "KSt" & Cnt & ": " & dr("KOSTEN_ID") & " " & FormatNumber(CDbl(dr("PROZENT")), KostPrec) & "% " & FormatNumber(area, AreaPrec) & "m2"
        Else
            If Not IsDBNull(dr("PROZENT")) Then
                Return "KSt" & Cnt & ": " & dr("KOSTEN_ID") & " " & FormatNumber(CDbl(dr("PROZENT")), KostPrec) & "%"
            Else
                Return "KSt" & Cnt & ": " & dr("KOSTEN_ID")
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing, matching SupportsQuery being False.
    ''' </summary>
    Public Function QueryData(session As PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData
        Return Nothing
    End Function

    ''' <summary>
    ''' Calls inside this class resolve to this method instead of the Visual Basic runtime's
    ''' FormatNumber. Math.Round applies banker's rounding before the N format, so 0.125 at two
    ''' places shows as 0.12. The N format adds culture-dependent group separators.
    ''' </summary>
    Private Function FormatNumber(ByVal value As Double, ByVal prec As Integer) As String

        Return Format(Math.Round(value, prec), "N" & prec)
    End Function
    ''' <summary>
    ''' Capability flags reported through IElementsDataProvider: document-based publishing and
    ''' PublishAll are declared, data-based publishing and queries are not.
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

    Private Function GetSqlPublishAllKostNew() As String
        Dim sql As String = Nothing
        Try
            sql = ""
            sql = sql & "SELECT " & vbNewLine
            sql = sql & "QRR_RAUM.RKV_ID, T_FM_BELEGKOSTEN.PROZENT, T_FM_BELEGKOSTEN.CHDAT,T_KOSTEN.ID AS KOSTEN_ID," & vbNewLine
            sql = sql & "T_KOSTEN.[NAME],T_KOSTEN.BESCHREIBUNG,T_KOSTEN.OGROUP,QRR_RAUM.FLAECHE as flaeche," & vbNewLine
            ' The last column is R for rooms and P for parking spaces. UNION takes the column
            ' names, Unterscheidung included, from the first SELECT and drops duplicate rows.
            sql = sql & "T_FM_VERSION.ID AS VERS_ID,T_FM_VERSION.VERSION,T_FM_VERSION.NAME AS VERS_NAME,T_KOSTEN.BEREICH,'R' as Unterscheidung" & vbNewLine
            sql = sql & "FROM QRR_RAUM" & vbNewLine
            sql = sql & "LEFT JOIN T_FM_BELEGKOSTEN  ON QRR_RAUM.RKV_ID  = T_FM_BELEGKOSTEN.RKV_ID" & vbNewLine
            sql = sql & "LEFT JOIN T_KOSTEN ON T_KOSTEN.ID = T_FM_BELEGKOSTEN.KOSTEN_ID" & vbNewLine
            sql = sql & "LEFT JOIN T_FM_VERSION ON T_FM_BELEGKOSTEN.VERS_ID = T_FM_VERSION.ID" & vbNewLine
            sql = sql & "WHERE SubString(QRR_RAUM.RKV_ID,1,14) in (@gesid) " & vbNewLine
            sql = sql & "and T_FM_BELEGKOSTEN.VERS_ID in (@kversid)" & vbNewLine
            sql = sql & "union " & vbNewLine
            sql = sql & "SELECT " & vbNewLine
            sql = sql & "QRR_PARKPLATZ.RKV_ID, T_FM_BELEGKOSTEN.PROZENT, T_FM_BELEGKOSTEN.CHDAT,T_KOSTEN.ID AS KOSTEN_ID," & vbNewLine
            sql = sql & "T_KOSTEN.[NAME],T_KOSTEN.BESCHREIBUNG,T_KOSTEN.OGROUP,QRR_PARKPLATZ.FLAECHE as flaeche," & vbNewLine
            sql = sql & "T_FM_VERSION.ID AS VERS_ID,T_FM_VERSION.VERSION,T_FM_VERSION.NAME AS VERS_NAME,T_KOSTEN.BEREICH,'P'" & vbNewLine
            sql = sql & "FROM QRR_PARKPLATZ" & vbNewLine
            sql = sql & "LEFT JOIN T_FM_BELEGKOSTEN  ON QRR_Parkplatz.RKV_ID  = T_FM_BELEGKOSTEN.RKV_ID" & vbNewLine
            sql = sql & "LEFT JOIN T_KOSTEN ON T_KOSTEN.ID = T_FM_BELEGKOSTEN.KOSTEN_ID" & vbNewLine
            sql = sql & "LEFT JOIN T_FM_VERSION ON T_FM_BELEGKOSTEN.VERS_ID = T_FM_VERSION.ID" & vbNewLine
            sql = sql & vbNewLine
            sql = sql & "WHERE SubString(QRR_PARKPLATZ.RKV_ID,1,14) in (@gesid) " & vbNewLine
            sql = sql & "and T_FM_BELEGKOSTEN.VERS_ID in (@kversid)" & vbNewLine
            sql = sql & "order by qrr_raum.rkv_id,bereich" & vbNewLine

        Catch ex As Exception
            LogHandler.ShowError(GetType(KOSTDataProvider), "Fehler beim SQL auslesen " & vbNewLine & ex.Message, ex)
        End Try
        Return sql
    End Function
End Class

''' <summary>
''' A second provider, under the name Markup. Its PublishAllInternal sends only a coloring notice,
''' and its PublishData adds an empty property set per row.
''' </summary>
Public Class MarkupDataProvider
    Implements IElementsDataProvider


    Public Const ProvidedNameConst As String = "Markup"

    Public ReadOnly Property Name() As String Implements IElementsDataProvider.Name
        Get
            Return "MarkupDataProvider"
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
    ''' Raises the coloring notice under Markup. Any error is reported through ShowError.
    ''' </summary>
    Friend Sub PublishAllInternal(ByVal VersionID As Integer, ByVal AllowRead As Boolean, ByVal session As PropertyPublishSession)


        Try


            session.Sink.PublishInformation("Eigenschaftenfärbung", ProvidedNameConst, Nothing, Nothing)


        Catch ex As Exception
            LogHandler.ShowError(GetType(MarkupDataProvider), "MarkupProvider", ex)

        End Try


    End Sub
    Public Function PublishAll(ByVal session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll


    End Function
    Public Function PublishData(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData

    End Function

    ''' <summary>
    ''' Adds an empty property dictionary per row, keyed by its RKV_ID, then raises the coloring
    ''' notice under FLMan. Each item must be a DataRow, or the For Each cast fails. Exceptions here
    ''' are not caught.
    ''' </summary>
    Public Function PublishData(session As PropertyPublishSession, data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData
        Dim RKVid As String

        Dim dr As DataRow
        For Each dr In data
            RKVid = CStr(dr("RKV_ID"))

            Dim values As New Dictionary(Of String, PropertyValue)

            session.Sink.AddData(Me, RKVid, values)
        Next

        session.Sink.PublishInformation("Eigenschaftenfärbung", "FLMan", Nothing, Nothing)

    End Function

    Public Function QueryData(session As PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData
        Return Nothing
    End Function
    ''' <summary>
    ''' Capability flags with the same values as KOSTDataProvider.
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
