' Turns database rows about rooms, persons and desks into named property sets and hands them, one
' dictionary per element key, to the session's sink through AddData. PublishAll walks the keys in
' session.GesIds, picks for each the first version row flagged BESTAND, and calls the Grob, Detail
' and AP routines. Those routines quote the key, query FMBelegungLayer and pass the resulting
' DataTable to the matching PublishInfo method. The coarse and detail methods rely on row order:
' rows for one key or room must arrive together so each group is flushed once. After publishing,
' and in RemoveInfo, PublishInformation notifies the colouring and annotation addresses.
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports TORTERIO
Imports DOX.Framework.PlugInLib
Imports Secure.Interface

Partial Public Class BELDataProvider
    Implements IElementsDataProvider
    ''' <summary>
    ''' The explicit values 0, 1 and 2 are the Publisher values RemoveInfo switches on. Each one
    ''' selects the publisher name sent to the data collector address along with the key:
    ''' PNDetailBeleg, PNGrobBeleg or PNAP.
    ''' </summary>
    Public Enum InfoPublisherEnum
        Detailbelegung = 0
        Grobbelegung = 1
        AP = 2
    End Enum

#Region "Publish"

    ''' <summary>
    ''' Publishes coarse, detail and AP data for every key in session.GesIds. Detail and AP share
    ''' one version ID, taken from GetVersionBestandByBerIdAndRKVId called with 2 and the key's
    ''' first ten characters. The coarse pass uses a separate table, called with 1 and the first six
    ''' characters, so the two passes can pick different versions. The return value is never
    ''' assigned, so every path returns 0. Any exception, including one raised for a single key,
    ''' ends the whole loop and is only logged.
    ''' </summary>
    Private Function PublishAll(ByVal session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
        Try

            session.LogPublishAll(Me)

            'Projekt ID vorhanden?
            If Not session.GesIds Is Nothing AndAlso session.GesIds.Count > 0 Then
                LogDebug(GetType(BELDataProvider), session.GesIds.Count.ToString & " Objektschluessel im Dokument gefunden.")
                'Schleife über ProjektKeys
                For Each objektPart As String In session.GesIds
                    'Die RKV_ID ist die zehnstellige Projekt-ID
                    'GVersID (bei Grob- und Detailbelegung) ist als 1 in der Where-Klausel konfiguriert
                    'Also weicht der zehnstellige String von der Berechtigung ab.

                    'Entsprechende Berechtigungen für die
                    'Elemente lesen aus den Gewerken
                    Dim dApVersList As DataTable = FMVersionLayer.GetVersionBestandByBerIdAndRKVId(session.DS, 2, objektPart.Substring(0, 10)) 'Gewerk2: AP
                    ' Read access for this key is checked per project: AllowRead.AllowRead gates
                    ' both the detail and the AP pass below, while the global policy fetched next
                    ' contributes only its GroupLevel. A key shorter than ten characters has
                    ' already made the Substring call throw before this point.
                    Dim AllowRead As ISecurityPolicy = _
                        session.SecProv.GetInheritedSecPolicyProjectDependend(Me.ProvidedName, objektPart)
                    ' Only GroupLevel of the global policy is used. It reaches GetNameValue, where
                    ' a level of 100 or less appends the PKRK and computed "h" suffix to each
                    ' person name in the detail properties.
                    Dim DefaultSecPoly As ISecurityPolicy = _
                        session.SecProv.GetInheritedSecPolicy(Me.ProvidedName)

                    LogDebug(GetType(BELDataProvider), "Eigenschaften werden exportiert von: " + objektPart)
                    ' These two debug lines record the read, write and level values of both
                    ' policies, which are the only inputs that decide whether the passes below
                    ' publish anything.
                    LogDebug(GetType(BELDataProvider), "SecPolicy Project - Read: " & AllowRead.AllowRead.ToString & _
                                ", Write: " & AllowRead.AllowWrite.ToString & _
                                ", Level: " & AllowRead.GroupLevel.ToString)

                    LogDebug(GetType(BELDataProvider), "SecPolicy Global  - Read: " & DefaultSecPoly.AllowRead.ToString & _
                                                       ", Write: " & DefaultSecPoly.AllowWrite.ToString & _
                                                       ", Level: " & DefaultSecPoly.GroupLevel.ToString)
                    'Einmalige Eintragung an den Detailbelegungselementen, deswegen nur einmal durchlaufen 
                    '-> nur die aktivierte Version besitzt alle Eigenschaften
                    For Each ApVersRow As DataRow In dApVersList.Rows
                        ' Rows are checked in table order and the first one whose BESTAND is True
                        ' wins; Exit For keeps a second flagged row from publishing the same
                        ' elements again. If no row is flagged, neither detail nor AP data is
                        ' published for this key.
                        If ApVersRow("BESTAND") = True Then
                            ' The version ID goes in as text because the detail and AP routines
                            ' pass it on as their dVersID_SQLIn argument. The raw key is passed
                            ' unquoted and is wrapped in single quotes inside those routines.
                            PublishAllIntDetail(CStr(ApVersRow("ID")), AllowRead.AllowRead, DefaultSecPoly.GroupLevel, objektPart, session)
                            PublishAllIntAP(CStr(ApVersRow("ID")), AllowRead.AllowRead, DefaultSecPoly.GroupLevel, objektPart, session)
                            Exit For
                        End If
                    Next

                    'Einmalige Eintragung an den Grobbelegungselementen, deswegen nur einmal durchlaufen 
                    '-> nur die aktivierte Version besitzt alle Eigenschaften
                    Dim BelegVersList As DataTable = FMVersionLayer.GetVersionBestandByBerIdAndRKVId(session.DS, 1, objektPart.Substring(0, 6)) 'Gewerk6: Grobbelegung
                    ' Me.ProvidedName resolves to ProvNameBestand, so this lookup uses the same
                    ' provider name and key as the first one, and its AllowRead decides the coarse
                    ' pass. BelegVersList was read with the key's first six characters, for
                    ' example 123456 for a key beginning 1234567890.
                    AllowRead = session.SecProv.GetInheritedSecPolicyProjectDependend(ProvNameBestand, objektPart)
                    For Each GrobBelegVersRow As DataRow In BelegVersList.Rows
                        If GrobBelegVersRow("BESTAND") = True Then
                            ' The coarse routine expects the version ID as an Integer, so the ID
                            ' column is converted with CInt here, unlike the text passed to the
                            ' detail and AP routines. A non-numeric ID throws and ends up in the
                            ' outer Catch.
                            PublishAllIntGrob(CInt(GrobBelegVersRow("ID")), AllowRead.AllowRead, objektPart, session)
                            Exit For
                        End If
                    Next
                Next
            Else
                ' Reached when GesIds is Nothing or empty; nothing is published and no sink
                ' notifications are sent.
                LogDebug(GetType(BELDataProvider), "Keine Objektschluessel im Plan gefunden.")
            End If
            Exit Function
        Catch ex As Exception
            ' Every failure ends here and is only logged, so the host receives the same return
            ' value whether publishing succeeded or not.
            LogError(GetType(BELDataProvider), _
                    "Fehler beim publizieren der Daten Belegungsmanagement.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Publishes one element key with explicit versions in the order coarse, detail, AP. Each
    ''' callee has its own Try/Catch, so a failure in one step is logged and the next step still
    ''' runs. The coarse step uses the Integer gVersId, the other two share the text version
    ''' dVers_SQLIn, and only the detail step receives groupLevel.
    ''' </summary>
    Friend Sub PublishAllInt(ByVal dVers_SQLIn As String, ByVal gVersId As Integer, ByVal allowRead As Boolean, ByVal groupLevel As Integer, _
                             ByVal gesId As String, _
                             ByVal session As PropertyPublishSession)
        PublishAllIntGrob(gVersId, allowRead, gesId, session)

        'Detailbeleg-Info
        PublishAllIntDetail(dVers_SQLIn, allowRead, groupLevel, gesId, session)

        ' AP-Info
        PublishAllIntAP(dVers_SQLIn, allowRead, -1, gesId, session)
    End Sub

    ''' <summary>
    ''' Quotes the key unless it already starts with a single quote. It then queries with three
    ''' values: the quoted key, the version ID as text, and characters 1 to 10 of the quoted key,
    ''' which are the first ten characters of the raw key. Example: 1234567890AB becomes
    ''' '1234567890AB', and the third argument is 1234567890. A key shorter than ten characters
    ''' makes Substring throw, and the Catch logs it.
    ''' </summary>
    Friend Sub PublishAllIntGrob(ByVal gVersID As Integer, ByVal allowRead As Boolean, ByVal gesId As String, ByVal session As PropertyPublishSession)
        Try
            LogError(GetType(BELDataProvider), _
                     $"PublishAllIntGrob VersionID: {gVersID}, AllowRead: {allowRead}, GesId: {gesId}")

            ' An empty key or no read right publishes nothing and logs nothing beyond the line
            ' above.
            If gesId <> String.Empty AndAlso allowRead Then
                ' The leading-quote check lets a caller pass a value that is already quoted, such
                ' as a comma-separated list of quoted keys, without it being wrapped twice. In
                ' that case Substring below reads from the first key of the list.
                If gesId.StartsWith("'") = False Then
                    gesId = "'" + gesId + "'"
                End If

                ' PublishInfoGBeleg merges only consecutive rows with the same RKV_KEY, so the
                ' rows returned here must be ordered by that column for each key to be published
                ' once.
                Dim dtGBeleg As DataTable = FMBelegungLayer.GetGBelegInfoPublish(session.DS, gesId, CStr(gVersID), gesId.Substring(1, 10))

                ' Informationen eintragen
                PublishInfoGBeleg(dtGBeleg, session)
            End If
        Catch ex As Exception
            LogError(GetType(BELDataProvider), _
                     "Fehler bei PublishAllIntGrob.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Publishes detail data only when the key and version are both non-empty and reading is
    ''' allowed; if any check fails, the method returns silently after the debug line. Two queries
    ''' run with the same quoted key: one for the detail rows of the given version, one for the
    ''' per-room CAD counts. PublishInfoDetailBeleg needs both tables together.
    ''' </summary>
    Friend Sub PublishAllIntDetail(ByVal dVersID_SQLIn As String, ByVal allowRead As Boolean, ByVal groupLevel As Integer,
                                  ByVal gesId As String, _
                                  ByVal session As PropertyPublishSession)
        Try
            LogDebug(GetType(BELDataProvider), _
                     $"PublishAllIntDetail VersionID: {dVersID_SQLIn}, AllowRead: {allowRead}, GesId: {gesId}")

            If gesId <> String.Empty Then
                If dVersID_SQLIn <> String.Empty Then
                    If allowRead Then
                        ' Same quoting rule as the coarse routine: an already quoted key or key
                        ' list passes through unchanged.
                        If gesId.StartsWith("'") = False Then
                            gesId = "'" + gesId + "'"
                        End If
                        Dim dtDBeleg As DataTable = FMBelegungLayer.GetDetailBelegInfoPublish(session.DS, gesId, dVersID_SQLIn)
                        ' The CAD count query takes only the element key, not the version. Rooms
                        ' that have a count but no detail rows for this version therefore still
                        ' receive a DBAPCntCAD entry later.
                        Dim dtCadAPCount As DataTable = FMBelegungLayer.SelectCadAPCount(session.DS, gesId)
                        'Informationen eintragen
                        PublishInfoDetailBeleg(dtDBeleg, dtCadAPCount, groupLevel, session)
                    End If
                End If
            End If
        Catch ex As Exception
            LogError(GetType(BELDataProvider), "Fehler bei PublishAllIntDetail.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds two key forms for the query: the full quoted key list, and the same keys cut to ten
    ''' characters. Example: '1234567890AB','2222222222CD' becomes '1234567890','2222222222'. An
    ''' entry shorter than ten characters makes Substring throw; the Catch logs it and nothing is
    ''' published for the whole list.
    ''' </summary>
    Friend Sub PublishAllIntAP(ByVal DVersID_SQLIn As String, ByVal AllowRead As Boolean, ByVal AbtId As Integer, ByVal GesId As String, ByVal session As PropertyPublishSession)
        Try
            LogDebug(GetType(BELDataProvider), $"PublishAllIntAP VersionID: {DVersID_SQLIn}, AllowRead: {AllowRead}, GesId: {GesId}")
            '_=================================================================
            '_ wird nur aufgerufen, wenn der Benutzer Lese- und Schreibrechte
            '_ bzw. Sonderrecht hat
            '_=================================================================
            If GesId <> String.Empty Then
                If DVersID_SQLIn <> String.Empty Then
                    If AllowRead Then
                        If GesId.StartsWith("'") = False Then
                            GesId = "'" + GesId + "'"
                        End If
                        ' Every quote is removed before the split, so quoted and unquoted entries
                        ' both end up bare. An entry with a space after its comma keeps that
                        ' space, which shifts its ten-character cut by one.
                        Dim GesIdArray As String() = GesId.Replace("'", "").Split(","c)
                        For i As Integer = 0 To GesIdArray.Length - 1
                            GesIdArray(i) = "'" & GesIdArray(i).Substring(0, 10) & "'"
                        Next
                        Dim dtAPInfo As DataTable
                        ' GetAPPublish receives both the truncated list and the full quoted key
                        ' list. PublishInfoAP groups the returned rows itself, so their order does
                        ' not matter.
                        dtAPInfo = FMBelegungLayer.GetAPPublish(session.DS, Join(GesIdArray, ","), GesId, DVersID_SQLIn)
                        PublishInfoAP(dtAPInfo, session)
                    End If
                End If
            End If
        Catch ex As Exception
            LogError(GetType(BELDataProvider), "Fehler bei PublishAllIntAP.", ex)
        End Try
    End Sub

#End Region

#Region "Information Publish"

    ''' <summary>
    '''   Liefert die Abteilungen zu einer Projekt-ID und diese Direktionen
    '''   15.05.2007
    ''' </summary>
    Public Sub PublishInfoGBeleg(ByVal dt As DataTable, ByVal session As PropertyPublishSession)

        'Speicherung der jeweiligen Infodaten für den ausgesuchten Plan
        Dim Daten As New Dictionary(Of String, PropertyValue)
        'Wichtig ist die Angabe eindeutiger propety-Namen 
        'In dem Feld Kategorie wird der Provider und das Gewerk abgelegt
        'Der KategorieID gibt die Zuordnung zum Gewerk an
        'Der Kategorieame ist der Unterbereich im Plangewerk in veränderter Property-Sicht
        Dim Info As PropertyValue
        ' After the loop, RKV_Key holds the last row's key, which is the key of the dictionary
        ' still waiting to be published. The final AddData is skipped only when that key is an
        ' empty string.
        Dim RKV_Key As String = String.Empty

        Try
            LogDebug(GetType(BELDataProvider), "PublishInfoGBeleg Anzahl der Elemente:" + dt.Rows.Count.ToString)
            ' An empty table publishes nothing and also skips the colouring and annotation
            ' notifications. Example with rows K1/A, K1/B, K2/C in that order: K1 is published
            ' when K2 arrives, with GBELEGAbt **MB** and GBELEGAbts A, B; K2 is published after
            ' the loop with GBELEGAbt C and GBELEGAbts C. Rows with the same key that are not
            ' adjacent are published as separate groups under that key.
            If dt.Rows.Count > 0 Then
                'Logik:
                '   - Die Ergebnisse des Selects sind nach der Objekt-ID sortiert 
                '   - Für jede Objekt-ID wird jeweils ein Datensatz geliefert
                '   - Es kann bis zu zwei Datensätze pro ObjektID geben, da eine Angabe
                '     zu einer Abteilung und zu einer Direktion vorliegen kann
                '   - Daher muss nach Datensätzen mit den gleichen Objekt-ID gesucht werden
                'Daher werden alle Werte für den Export gesammelt
                'Dann der Export vorgenommen.
                Dim RKVKeyLast As String = CStr(dt.Rows(0)("RKV_KEY"))
                ' NamesKurz and Names collect the NAME_KURZ and NAME values of the current key,
                ' joined by a comma and space. Both are reset when a new key starts.
                Dim NamesKurz As String = ""
                Dim Names As String = ""
                ' firstRun handles the first row separately because RKVKeyLast already holds its
                ' key. Without it, the same-key branch would treat the first row as a duplicate,
                ' write **MB** and start the lists with a leading comma.
                Dim firstRun As Boolean = True
                For Each dr As DataRow In dt.Rows
                    RKV_Key = CStr(dr("RKV_KEY"))
                    If firstRun Then
                        NamesKurz = dr("NAME_KURZ").ToString
                        Names = dr("NAME").ToString

                        ' For a key with one row, the single value goes into both the singular and
                        ' the plural properties, so GBELEGAbtKurz and GBELEGAbtsKurz both hold
                        ' NAME_KURZ.
                        Info = New PropertyValue( _
                            "GBELEGAbtKurz", _
                            dr("NAME_KURZ"), _
                            "Abteilung (kurz)", _
                            "Grobbelegungsmanagement", _
                            "", _
                            GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        Info = New PropertyValue( _
                            "GBELEGAbt", _
                            dr("NAME"), _
                            "Abteilung", _
                            "Grobbelegungsmanagement", _
                            "", _
                            GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        Info = New PropertyValue( _
                            "GBELEGAbtsKurz", _
                            NamesKurz, _
                            "Abteilungen (kurz)", _
                            "Grobbelegungsmanagement", _
                            "", _
                            GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        Info = New PropertyValue( _
                            "GBELEGAbts", _
                            Names, _
                            "Abteilungen", _
                            "Grobbelegungsmanagement", _
                            "", _
                            GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        ' GBELEGDirektion is added only when the column is non-empty. DBNull also
                        ' gives an empty string through ToString, so a null Direktion leaves the
                        ' property out.
                        If dr("Direktion").ToString <> String.Empty Then
                            Info = New PropertyValue( _
                                "GBELEGDirektion", _
                                dr("Direktion").ToString, _
                                "Direktion", _
                                "Grobbelegungsmanagement", _
                                "", _
                                GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                        End If
                        '27012011
                        Info = New PropertyValue( _
                            "GBELEGVersion", _
                            dr("VERSION"), _
                            "Version", _
                            "Grobbelegungsmanagement", _
                            "", _
                            GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        Info = New PropertyValue( _
                               "GBELEGVersName", _
                               dr("GVersName"), _
                               "Versionsname", _
                               "Grobbelegungsmanagement", _
                               "", _
                               GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        Info = New PropertyValue( _
                                "GBELEGVersId", _
                                dr("GVersID"), _
                                "Versions-Id", _
                                "Grobbelegungsmanagement", _
                                "", _
                                GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)

                        firstRun = False
                    Else
                        ' Same key as the previous row: the names are appended and the whole
                        ' dictionary is rebuilt rather than patched, because Dictionary.Add would
                        ' throw on names already present.
                        If RKV_Key = RKVKeyLast Then
                            'Projekt-ID ist identisch
                            'Vorhandene Daten wieder um Abteilungen und Direktionen ergänzen
                            NamesKurz = NamesKurz + ", " + dr("NAME_KURZ").ToString
                            Names = Names + ", " + dr("NAME").ToString
                            ' Clearing drops every value taken from earlier rows of this key, so
                            ' GBELEGDirektion, GBELEGVersion, GBELEGVersName and GBELEGVersId now
                            ' come from the current row. An earlier row's Direktion survives only
                            ' if this row has one too.
                            Daten.Clear()

                            ' Once a key has two or more rows, **MB** replaces the singular
                            ' department fields, while the plural fields carry the full joined
                            ' list. A third row for the same key appends again and keeps **MB**.
                            Info = New PropertyValue( _
                                "GBELEGAbtKurz", _
                                "**MB**", _
                                "Abteilung (kurz)", _
                                "Grobbelegungsmanagement", _
                                "", _
                                GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue( _
                                "GBELEGAbt", _
                                "**MB**", _
                                "Abteilung", _
                                "Grobbelegungsmanagement", _
                                "", _
                                GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue( _
                                "GBELEGAbtsKurz", _
                                NamesKurz, _
                                "Abteilungen (kurz)", _
                                "Grobbelegungsmanagement", _
                                "", _
                                GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue( _
                                "GBELEGAbts", _
                                Names, _
                                "Abteilungen", _
                                "Grobbelegungsmanagement", _
                                "", _
                                GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            If dr("Direktion").ToString <> String.Empty Then
                                Info = New PropertyValue( _
                                    "GBELEGDirektion", _
                                    dr("Direktion").ToString, _
                                    "Direktion", _
                                    "Grobbelegungsmanagement", _
                                    "", _
                                    GetType(System.String).FullName)
                                Daten.Add(Info.Name, Info)
                            End If
                            '27012011                           
                            Info = New PropertyValue( _
                                "GBELEGVersion", _
                                dr("VERSION"), _
                                "Version", _
                                "Grobbelegungsmanagement", _
                                "", _
                                GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue( _
                                "GBELEGVersName", _
                                dr("GVersName"), _
                                "Versionsname", _
                                "Grobbelegungsmanagement", _
                                "", _
                                GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue( _
                                    "GBELEGVersId", _
                                    dr("GVersID"), _
                                    "Versions-Id", _
                                    "Grobbelegungsmanagement", _
                                    "", _
                                    GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                        Else
                            'Projekt ID  verschieden
                            'Vorhandene Daten publizieren, ersetzen und neu füllen
                            'ACHTUNG !!! Publish ohne Angabe des Grundes für die Owerwritebehandlung !!!!
                            session.Sink.AddData(Me, RKVKeyLast, Daten)
                            ' A fresh instance is created instead of calling Clear, so later rows
                            ' never change the dictionary already passed to the sink.
                            Daten = New Dictionary(Of String, PropertyValue)

                            ' From here, the branch repeats the first-row filling for the new key
                            ' and restarts both name lists from this row alone.
                            RKVKeyLast = RKV_Key
                            'Neue Daten zur Projekt-ID ablegen
                            NamesKurz = dr("NAME_KURZ").ToString
                            Names = dr("NAME").ToString
                            Info = New PropertyValue( _
                                "GBELEGAbtKurz", _
                                dr("NAME_KURZ"), _
                                "Abteilung (kurz)", _
                                "Grobbelegungsmanagement", _
                                "", _
                                GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue( _
                                "GBELEGAbt", _
                                dr("NAME"), _
                                "Abteilung", _
                                "Grobbelegungsmanagement", _
                                "", _
                                GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue( _
                                "GBELEGAbtsKurz", _
                                NamesKurz, _
                                "Abteilungen (kurz)", _
                                "Grobbelegungsmanagement", _
                                "", _
                                GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue( _
                                "GBELEGAbts", _
                                Names, _
                                "Abteilungen", _
                                "Grobbelegungsmanagement", _
                                "", _
                                GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            If dr("Direktion").ToString <> String.Empty Then
                                Info = New PropertyValue( _
                                    "GBELEGDirektion", _
                                    dr("Direktion").ToString, _
                                    "Direktion", _
                                    "Grobbelegungsmanagement", _
                                    "", _
                                    GetType(System.String).FullName)
                                Daten.Add(Info.Name, Info)
                            End If
                            '27012011
                            Info = New PropertyValue( _
                                "GBELEGVersion", _
                                dr("VERSION"), _
                                "Version", _
                                "Grobbelegungsmanagement", _
                                "", _
                                GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue( _
                                "GBELEGVersName", _
                                dr("GVersName"), _
                                "Versionsname", _
                                "Grobbelegungsmanagement", _
                                "", _
                                GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue( _
                                    "GBELEGVersId", _
                                    dr("GVersID"), _
                                    "Versions-Id", _
                                    "Grobbelegungsmanagement", _
                                    "", _
                                    GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                        End If
                    End If
                Next

                'Letztes Objekt übergeben
                If RKV_Key <> String.Empty Then
                    'ACHTUNG !!! Publish ohne Angabe des Grundes für die Owerwritebehandlung !!!!
                    session.Sink.AddData(Me, RKV_Key, Daten)
                End If

                'Anmerkungen zu den Properties (Grösse, Farbe, ) an den Provider später weitergeben
                'Nac dem Abschluss der Properties
                session.Sink.PublishInformation(PropertyColorAdress, PNAP, Nothing, Nothing)
                ' Both notifications carry PNAP and no key or data. They are sent once per call,
                ' after every AddData, rather than once per key.
                session.Sink.PublishInformation(AnnotateAdress, PNAP, Nothing, Nothing)
            End If
        Catch ex As Exception
            ' Errors here go to ShowError with the message appended. Properties already added for
            ' earlier keys stay with the sink.
            ShowError(GetType(BELDataProvider), "Fehler beim Publizieren der Eigenschaften! (Grobbelegung)" + vbNewLine + ex.Message, ex)
        End Try
    End Sub

    '29.04.2008, Hinzugefügt, um Abteilungsnamen als Publish-Info zur Verfügung stellen zu können. 
    '                Wird im AbtaeilungsKonform-Reiter benötigt.
    ''' <summary>
    '''   Liefert zu den MZ-Objekt ID's die Belegung (Detailbelegung)
    '''   04.04.2007
    ''' </summary>
    Public Sub PublishInfoDetailBeleg(ByVal dt As DataTable, ByVal dtApCount As DataTable, ByVal GroupLevel As Integer, ByVal session As PropertyPublishSession)
        'Ergebnisse im Sink eintragen
        'Speicherung der jeweiligen Infodaten für den ausgesuchten Plan-Dokument
        Dim Daten As New Dictionary(Of String, PropertyValue)
        'Wichtig ist die Angabe eindeutiger propety-Namen 
        'In dem Feld Kategorie wird der Provider und das Gewerk abgelegt
        'Der KategorieID gibt die zuordnung zum Gewerk an
        'Der Kategorieame ist der Unterbereich im Plangewerk in veränderter Property-Sicht
        Dim Info As PropertyValue

        ' RowCount numbers the persons within one room, producing DBPers1, DBPers2 and so on. It
        ' restarts at 1 for every room, which keeps these names unique within each dictionary.
        Dim RowCount As Integer = 1
        Dim RAUM_ID As String
        Dim RAUM_ID_Last As String

        ' StringDictionary keys are case-insensitive, so department names that differ only in case
        ' count as one, and the stored value keeps the spelling of the row that added it first.
        ' Values enumerate in hash order, not row order, and that decides the order of the joined
        ' department lists.
        Dim AbteilungenHash As New System.Collections.Specialized.StringDictionary
        Dim AbteilungenLangHash As New System.Collections.Specialized.StringDictionary
        Dim UAbteilungenHash As New System.Collections.Specialized.StringDictionary
        ' The three person lists use $$ as a separator while they are being collected. At flush
        ' time, trailing $ characters are trimmed and $$ becomes CRLF, so X$$Y$$ ends up as X and
        ' Y on two lines.
        Dim Personen As String = ""
        Dim PersonenOhneFreiAP As String = ""
        Dim PersonenK As String = "" 'Kurzform
        ' APFrei and ANZAHLAP are read only from the first row of each room, so differing values
        ' on later rows of the same room are ignored. BelegteAP is their difference; for example,
        ' AnzahlAP 6 and freieAP 2 give 4.
        Dim APFrei As Integer = 0
        Dim ANZAHLAP As Integer = 0
        ' The free-desk test looks for this text anywhere in the raw NAME, while ReplaceDBPersName
        ' rewrites any name that starts with ***. A name such as ***X is therefore shown as ***
        ' FREIER AP *** but still kept in PersonenOhneFreiAP.
        Dim PlatzhalterFreierAP As String = "*** FREIER AP"

        Try
            LogDebug(GetType(BELDataProvider), "PublishInfoDetailBeleg" & " Anzahl der Elemente:" & dt.Rows.Count.ToString)
            '21.01.08 -- AP_CNT auslesen und als dictionary speichern
            Dim dictCadAPCount As New Dictionary(Of String, Integer)
            ' Only the first AP_CNT per ZU_RAUM_ID is kept, and both values are converted to
            ' String and Integer on Add. Entries are removed as their rooms are published, so what
            ' remains at the end are rooms without detail rows.
            For Each apRow As DataRow In dtApCount.Rows
                Dim tempKey = apRow.Item("ZU_RAUM_ID")
                Dim tempVal = apRow.Item("AP_CNT")
                If Not dictCadAPCount.ContainsKey(tempKey) Then
                    dictCadAPCount.Add(tempKey, tempVal)
                End If
            Next
            'Ervaltung der Daten aufgrund der MZ Objekt Id/Raum-ID
            'Daten werden partiell ausgewertet
            'Die OE oder TORTERIO-Abteilung werden in einem Datensatz ausgewertet
            'Pro Objektscluessel wird eine Zeile mit dem Personenreferenzwert erzeugt
            'Da die Ausgabe bestimmten Kriterien unterliegt, muss die Aufbereitung
            'der Daten extern erfolgen
            'Wählt man z.B. den Projektbezug an, so wird solange publiziert (sammeln), bis 
            'ein neuer Projektbezug feststeht

            'Personen ohne Freie AP 
            If dt.Rows.Count > 0 Then
                'Eine neue Zeile schreiben
                'Startdatum auf das Startdatum des Datensatzes
                'Für die Abteilung (kurz und lang) die Abteilung des Triegers benutzen
                'OE-Zuordnung überschreiben durch diese Abteilung
                'Für den Personenschlüssel den des Datensatzes als 1.Person nehmen
                'Ganz am Ende die gesammelten Personen eintragen
                RAUM_ID = CStr(dt.Rows(0)("RAUM_ID"))
                ' The first row opens the first room group, RAUM_ID_Last and drLast are set from
                ' it, and the loop below starts at index 1. Rows must be sorted by RAUM_ID: each
                ' change of room flushes the group, so a room that reappears later is published
                ' again as a separate dictionary.
                APFrei = CInt(dt.Rows(0)("freieAP"))
                ANZAHLAP = CInt(dt.Rows(0)("AnzahlAP"))

                RAUM_ID_Last = RAUM_ID
                ' drLast stays on the first row of the current room and moves only when a new room
                ' begins. DBRaumNr, DBRaumTyp, DBDirektion, the version fields and IPA_DSTNRK
                ' therefore all come from a room's first row.
                Dim drLast As DataRow = dt.Rows(0)
                ' A non-empty beschaeftigungsart is appended in brackets to the display name, for
                ' example X (T) for display name X and beschaeftigungsart T.
                If Not IsDBNull(dt.Rows(0)("beschaeftigungsart")) AndAlso dt.Rows(0)("beschaeftigungsart").ToString <> String.Empty Then
                    Info = New PropertyValue("DBPers" + RowCount.ToString, _
                       GetNameValue(dt.Rows(0), GroupLevel) + " (" + dt.Rows(0)("beschaeftigungsart").ToString + ")", _
                        "Person " + RowCount.ToString, "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                Else
                    Info = New PropertyValue("DBPers" + RowCount.ToString, _
                        GetNameValue(dt.Rows(0), GroupLevel), _
                        "Person " + RowCount.ToString, "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                End If
                Daten.Add(Info.Name, Info)

                ' The first row uses plain Add because the sets are still empty. Later rows check
                ' ContainsKey first, since Add throws on a key that is already present.
                AbteilungenHash.Add(dt.Rows(0)("Abteilung").ToString, dt.Rows(0)("Abteilung").ToString)
                AbteilungenLangHash.Add(dt.Rows(0)("Abteilung_Lang").ToString, dt.Rows(0)("Abteilung_lang").ToString)
                UAbteilungenHash.Add(dt.Rows(0)("UAbteilung").ToString, dt.Rows(0)("UAbteilung").ToString)

                If Not IsDBNull(dt.Rows(0)("beschaeftigungsart")) AndAlso dt.Rows(0)("beschaeftigungsart").ToString <> String.Empty Then
                    Personen = Personen & ReplaceDBPersName(CStr(dt.Rows(0)("NAME"))) & " (" & dt.Rows(0)("beschaeftigungsart") & ")" & "$$"
                    '15.05.08 -- Belegte AP werden als "*** FREIER AP (Status)" eingetragen, deswegen
                    '                     überprüfen, ob String "*** FREIER AP" in der Zeile enthalten ist
                    If Not (dt.Rows(0)("name").ToString.Contains(PlatzhalterFreierAP)) Then
                        PersonenOhneFreiAP = PersonenOhneFreiAP & ReplaceDBPersName(CStr(dt.Rows(0)("NAME"))) & " (" & dt.Rows(0)("beschaeftigungsart") & ")" & "$$"
                    End If
                Else
                    Personen = Personen & ReplaceDBPersName(CStr(dt.Rows(0)("NAME"))) & "$$"
                    If Not (dt.Rows(0)("name").ToString.Contains(PlatzhalterFreierAP)) Then
                        PersonenOhneFreiAP = PersonenOhneFreiAP & ReplaceDBPersName(CStr(dt.Rows(0)("NAME"))) & "$$"
                    End If
                End If
                ' 999 is above the GroupLevel limit of 100 in GetNameValue, so the short entry is
                ' FNAM VNAM without the PKRK suffix. Placeholder names still become *** FREIER AP
                ' ***.
                PersonenK = PersonenK & GetNameValue(dt.Rows(0), 999, True) & "$$" ' 999 = nicht berücksichtigen, Kurzform

                ' Each row after the first either extends the current room or, on a new RAUM_ID,
                ' flushes that room and starts the next one. The last room is flushed after the
                ' loop.
                For i As Integer = 1 To dt.Rows.Count - 1
                    Dim dr As DataRow = dt.Rows(i)
                    RAUM_ID = CStr(dr("RAUM_ID"))
                    ' Same room: the person becomes the next numbered DBPers entry, and the
                    ' department sets and person lists grow.
                    If RAUM_ID = RAUM_ID_Last Then
                        'Raum-ID ist identisch, also Datensätze miteinander verrechnen
                        RowCount += 1
                        If Not IsDBNull(dr("beschaeftigungsart")) AndAlso dr("beschaeftigungsart").ToString <> String.Empty Then
                            Info = New PropertyValue("DBPers" + RowCount.ToString, _
                                         GetNameValue(dr, GroupLevel) + " (" + dr("beschaeftigungsart").ToString + ")", _
                                         "Person " + RowCount.ToString, "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        Else
                            Info = New PropertyValue("DBPers" + RowCount.ToString, _
                             GetNameValue(dr, GroupLevel), _
                             "Person " + RowCount.ToString, "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        End If

                        Daten.Add(Info.Name, Info)

                        ' Empty department values are kept under an empty-string key. A room with
                        ' one empty and one named department therefore counts two departments and
                        ' gets **MB**.
                        If Not AbteilungenHash.ContainsKey(dr("Abteilung").ToString) Then
                            AbteilungenHash.Add(dr("Abteilung").ToString, dr("Abteilung").ToString)
                        End If
                        If Not AbteilungenLangHash.ContainsKey(dr("Abteilung_Lang").ToString) Then
                            AbteilungenLangHash.Add(dr("Abteilung_Lang").ToString, dr("Abteilung_Lang").ToString)
                        End If
                        If Not UAbteilungenHash.ContainsKey(dr("UAbteilung").ToString) Then
                            UAbteilungenHash.Add(dr("UAbteilung").ToString, dr("UAbteilung").ToString)
                        End If
                        If Not IsDBNull(dr("beschaeftigungsart")) AndAlso dr("beschaeftigungsart").ToString <> String.Empty Then
                            Personen = Personen & ReplaceDBPersName(CStr(dr("NAME"))) & " (" & dr("beschaeftigungsart") & ")" & "$$"
                            '15.05.08 -- Belegte AP werden als "*** FREIER AP (Status)" eingetragen, deswegen
                            '                     überprüfen, ob String "*** FREIER AP" in der Zeile enthalten ist
                            If Not (dr("name").ToString.Contains(PlatzhalterFreierAP)) Then
                                PersonenOhneFreiAP = PersonenOhneFreiAP & ReplaceDBPersName(CStr(dr("NAME"))) & " (" & dr("beschaeftigungsart") & ")" & "$$"
                            End If
                        Else
                            Personen = Personen & ReplaceDBPersName(CStr(dr("NAME"))) & "$$"
                            If Not (dr("name").ToString.Contains(PlatzhalterFreierAP)) Then
                                PersonenOhneFreiAP = PersonenOhneFreiAP & ReplaceDBPersName(CStr(dr("NAME"))) & "$$"
                            End If
                        End If

                        PersonenK = PersonenK & GetNameValue(dr, 999, True) & "$$" ' 999 = nicht berücksichtigen, Kurzform
                    Else
                        ' Kenstellung Abteilungen
                        If AbteilungenHash.Count = 1 Then 'Eine Abteilung
                            ' With exactly one department, its value goes into both the plural and
                            ' the singular fields. With more, the plural fields get the values
                            ' joined by comma and space, and the singular fields get **MB**. The
                            ' long-name set is only read alongside the short-name count and is not
                            ' checked against it.
                            Dim tempInhalt(AbteilungenHash.Count - 1) As String
                            Dim tempInhaltLang(AbteilungenLangHash.Count - 1) As String
                            AbteilungenHash.Values.CopyTo(tempInhalt, 0)
                            AbteilungenLangHash.Values.CopyTo(tempInhaltLang, 0)
                            Info = New PropertyValue("DBAbteilungen", tempInhalt(0), "Abteilungen", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue("DBAbteilung", tempInhalt(0), "Abteilung", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue("DBAbteilungenLang", tempInhaltLang(0), "Abteilungen Lang", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue("DBAbteilungLang", tempInhaltLang(0), "Abteilung Lang", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                        ElseIf AbteilungenHash.Count > 0 Then
                            Dim tempInhalt(AbteilungenHash.Count - 1) As String
                            Dim tempInhaltLang(AbteilungenLangHash.Count - 1) As String
                            AbteilungenHash.Values.CopyTo(tempInhalt, 0)
                            AbteilungenLangHash.Values.CopyTo(tempInhaltLang, 0)
                            Info = New PropertyValue("DBAbteilungen", Join(tempInhalt, ", "), "Abteilungen", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue("DBAbteilung", "**MB**", "Abteilung", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue("DBAbteilungenLang", Join(tempInhaltLang, ", "), "Abteilungen Lang", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            Info = New PropertyValue("DBAbteilungLang", "**MB**", "Abteilung Lang", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                        End If
                        'TORTERIOAbs
                        Dim tempInhalt1(UAbteilungenHash.Count - 1) As String
                        ' Sub-departments are always joined, whatever their count: a single value
                        ' appears alone, and no **MB** marker is used.
                        UAbteilungenHash.Values.CopyTo(tempInhalt1, 0)
                        Info = New PropertyValue("DBUAbteilungen", Join(tempInhalt1, ", "), "Unterabteilungen", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        Info = New PropertyValue("DBRaumNr", drLast("RAUMNR"), "Raumnummer ", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        Info = New PropertyValue("DBRaumTyp", drLast("RNAME").ToString, "Raumtyp ", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        '22.01.08 -- AP Anz aus CAD auf Raumebene
                        If dictCadAPCount.ContainsKey(RAUM_ID_Last) Then
                            ' The CAD count is attached to the room being flushed and then removed
                            ' from the dictionary, so the closing loop does not publish it again
                            ' as a count-only entry.
                            Info = New PropertyValue("DBAPCntCAD", dictCadAPCount(RAUM_ID_Last), "AP anz. aus CAD ", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                            dictCadAPCount.Remove(RAUM_ID_Last)
                        End If

                        'ACHTUNG!!!!! Direktion wird nur von der letzten Zeile der MZ_ID dargestellt
                        If drLast("Direktion").ToString <> String.Empty Then
                            ' drLast is the room's first row, so DBDirektion reflects that row
                            ' alone and is left out when that row has no Direktion.
                            Info = New PropertyValue("DBDirektion", drLast("Direktion").ToString, "Direktion ", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                            Daten.Add(Info.Name, Info)
                        End If
                        Info = New PropertyValue("DBVersion", drLast("Version").ToString, "Version ", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        Info = New PropertyValue("DBVersName", drLast("DVersName").ToString, "Versionsname ", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        Info = New PropertyValue("DBVersID", drLast("DVersID").ToString, "Versions-Id ", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        ' The lists are finalised only now, just before publishing, because the $$
                        ' separator has to stay in place while rows are being appended.
                        Personen = Personen.TrimEnd("$"c).Replace("$$", vbCrLf)
                        PersonenK = PersonenK.TrimEnd("$"c).Replace("$$", vbCrLf)
                        PersonenOhneFreiAP = PersonenOhneFreiAP.TrimEnd("$"c).Replace("$$", vbCrLf)
                        'Liste der Personen
                        Info = New PropertyValue("DBPersonen", Personen, "Personen", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        Info = New PropertyValue("DBPersonenK", PersonenK, "Personen kurz", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        'Liste der Personen, aber ohne freie AP
                        Info = New PropertyValue("DBPersonenOhneFreiAP", PersonenOhneFreiAP, "Personen ohne Freie AP", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        Info = New PropertyValue("DBAnzahlAP", ANZAHLAP, "Anzahl AP", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        '03.04.08 oemEigabe DB
                        Info = New PropertyValue("AP", APFrei, "freie AP", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        '06.05.08
                        Info = New PropertyValue("BelegteAP", ANZAHLAP - APFrei, "Belegte AP", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)
                        ' Property zur Freigabe-Info für Tietoversand
                        Info = New PropertyValue("IPA_DSTNRK", drLast.Item("dstnrk").ToString, "IPA DSTNRK", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)

                        ' The finished room is handed over before any state is reset. The key is
                        ' RAUM_ID_Last because RAUM_ID already holds the new room.
                        session.Sink.AddData(Me, RAUM_ID_Last, Daten)

                        ' From here the new room starts: drLast moves to the current row, and the
                        ' counters, sets and lists are reset. A new dictionary is created so the
                        ' one just passed to the sink is not altered.
                        RAUM_ID_Last = RAUM_ID
                        drLast = dr
                        'Daten neu aufbauen
                        RowCount = 1
                        AbteilungenHash.Clear()
                        AbteilungenLangHash.Clear()
                        UAbteilungenHash.Clear()
                        Personen = ""
                        PersonenK = ""
                        PersonenOhneFreiAP = ""
                        Daten = New Dictionary(Of String, PropertyValue)

                        ' This single-line form skips the IsDBNull test used elsewhere.
                        ' DBNull.ToString returns an empty string, so the result matches the
                        ' two-branch form used for earlier rows.
                        Info = New PropertyValue("DBPers" + RowCount.ToString, GetNameValue(dr, GroupLevel) & If(dr("beschaeftigungsart").ToString <> String.Empty, " (" & dr("beschaeftigungsart").ToString & ")", ""), "Person " + RowCount.ToString, "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                        Daten.Add(Info.Name, Info)

                        Dim abt As String = dr("Abteilung").ToString
                        Dim abtLang As String = dr("Abteilung_Lang").ToString
                        Dim Uabt As String = dr("UAbteilung").ToString
                        ' The sets were cleared just before, so each of these checks passes and
                        ' the row's departments become the first entries of the new room.
                        If Not AbteilungenHash.ContainsKey(abt) Then
                            AbteilungenHash.Add(abt, abt)
                        End If
                        If Not AbteilungenLangHash.ContainsKey(abtLang) Then
                            AbteilungenLangHash.Add(abtLang, abtLang)
                        End If
                        If Not UAbteilungenHash.ContainsKey(Uabt) Then
                            UAbteilungenHash.Add(Uabt, Uabt)
                        End If
                        If Not IsDBNull(dr("beschaeftigungsart")) AndAlso dr("beschaeftigungsart").ToString <> String.Empty Then
                            Personen = Personen & ReplaceDBPersName(CStr(dr("NAME"))) & " (" & dr("beschaeftigungsart") & ")" & "$$"
                            '15.05.08 -- Belegte AP werden als "*** FREIER AP (Status)" eingetragen, deswegen
                            '                     überprüfen, ob String "*** FREIER AP" in der Zeile enthalten ist
                            If Not (dr("name").ToString.Contains(PlatzhalterFreierAP)) Then
                                PersonenOhneFreiAP = PersonenOhneFreiAP & ReplaceDBPersName(CStr(dr("NAME"))) & " (" & dr("beschaeftigungsart") & ")" & "$$"
                            End If
                        Else
                            Personen = Personen & ReplaceDBPersName(CStr(dr("NAME"))) & "$$"
                            If Not (dr("name").ToString.Contains(PlatzhalterFreierAP)) Then
                                PersonenOhneFreiAP = PersonenOhneFreiAP & ReplaceDBPersName(CStr(dr("NAME"))) & "$$"
                            End If
                        End If
                        PersonenK = PersonenK & GetNameValue(dr, 999, True) & "$$" ' 999 = nicht berücksichtigen, Kurzform
                        ' AP values for the new room come from its first row here, and later rows
                        ' of the same room never update them.
                        APFrei = CInt(dr("freieAP"))
                        ANZAHLAP = CInt(dr("AnzahlAP"))
                    End If
                Next
                'Eigenschf. nach den AP-Werten und der Liste der zur Raum ID aufgelisteten Abteilungen (politischen OE)
                'Bericht neu aufbauen, negieren der Methode

                'Letzte Daten übergeben
                ' Kenstellung Abteilungen
                If AbteilungenHash.Count = 1 Then 'Eine Abteilung
                    ' For a final room with one department, the value is read through the
                    ' enumerator instead of CopyTo. Current is a DictionaryEntry reached through
                    ' late binding and yields the same value as the array path used for earlier
                    ' rooms.
                    Dim tempInhaltEnum As IEnumerator = AbteilungenHash.GetEnumerator
                    tempInhaltEnum.MoveNext()
                    Info = New PropertyValue("DBAbteilungen", tempInhaltEnum.Current.Value, "Abteilungen", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                    Daten.Add(Info.Name, Info)
                    Info = New PropertyValue("DBAbteilung", tempInhaltEnum.Current.Value, "Abteilung", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                    Daten.Add(Info.Name, Info)
                    Dim tempInhaltLangEnum As IEnumerator = AbteilungenLangHash.GetEnumerator
                    tempInhaltLangEnum.MoveNext()
                    Info = New PropertyValue("DBAbteilungenLang", tempInhaltLangEnum.Current.Value, "Abteilungen Lang", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                    Daten.Add(Info.Name, Info)
                    Info = New PropertyValue("DBAbteilungLang", tempInhaltLangEnum.Current.Value, "Abteilung Lang", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                    Daten.Add(Info.Name, Info)
                ElseIf AbteilungenHash.Count > 0 Then
                    Dim tempInhalt(AbteilungenHash.Count - 1) As String
                    AbteilungenHash.Values.CopyTo(tempInhalt, 0)
                    Info = New PropertyValue("DBAbteilungen", Join(tempInhalt, ", "), "Abteilungen", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                    Daten.Add(Info.Name, Info)
                    Info = New PropertyValue("DBAbteilung", "**MB**", "Abteilung", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                    Daten.Add(Info.Name, Info)
                    Dim tempInhaltLang(AbteilungenLangHash.Count - 1) As String
                    AbteilungenLangHash.Values.CopyTo(tempInhaltLang, 0)
                    Info = New PropertyValue("DBAbteilungenLang", Join(tempInhaltLang, ", "), "Abteilungen Lang", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                    Daten.Add(Info.Name, Info)
                    Info = New PropertyValue("DBAbteilungLang", "**MB**", "Abteilung Lang", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                    Daten.Add(Info.Name, Info)
                End If

                'TORTERIOAbs
                Dim tempInhaltUAbt(UAbteilungenHash.Count - 1) As String
                ' The final room repeats the loop's flush steps, so its dictionary is complete
                ' before the single AddData that follows.
                UAbteilungenHash.Values.CopyTo(tempInhaltUAbt, 0)
                Info = New PropertyValue("DBUAbteilungen", Join(tempInhaltUAbt, ", "), "Unterabteilungen", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                Daten.Add(Info.Name, Info)
                Info = New PropertyValue("DBRaumNr", drLast("RAUMNR"), "Raumnummer ", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                Daten.Add(Info.Name, Info)
                Info = New PropertyValue("DBRaumTyp", drLast("RNAME"), "Raumtyp ", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                Daten.Add(Info.Name, Info)
                'ACHTUNG!!!!! Direktion wird nur von der letzten Zeile der MZ_ID dargestellt
                If drLast("Direktion").ToString <> String.Empty Then
                    Info = New PropertyValue("DBDirektion", drLast("Direktion").ToString, "Direktion ", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                    Daten.Add(Info.Name, Info)
                End If
                Info = New PropertyValue("DBVersion", drLast("Version").ToString, "Version ", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                Daten.Add(Info.Name, Info)
                Info = New PropertyValue("DBVersName", drLast("DVersName").ToString, "Versionsname ", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                Daten.Add(Info.Name, Info)
                Info = New PropertyValue("DBVersID", drLast("DVersID").ToString, "Versions-Id ", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                Daten.Add(Info.Name, Info)
                Personen = Personen.TrimEnd("$"c).Replace("$$", vbCrLf)
                Info = New PropertyValue("DBPersonen", Personen, "Personen", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                Daten.Add(Info.Name, Info)
                PersonenK = PersonenK.TrimEnd("$"c).Replace("$$", vbCrLf)
                Info = New PropertyValue("DBPersonenK", PersonenK, "Personen kurz", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                Daten.Add(Info.Name, Info)
                PersonenOhneFreiAP = PersonenOhneFreiAP.TrimEnd("$"c).Replace("$$", vbCrLf)
                'Liste der Personen, aber ohne freie AP
                Info = New PropertyValue("DBPersonenOhneFreiAP", PersonenOhneFreiAP, "Personen ohne Freie AP", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                Daten.Add(Info.Name, Info)
                Info = New PropertyValue("DBAnzahlAP", ANZAHLAP, "Anzahl AP", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                Daten.Add(Info.Name, Info)
                '03.04.08 Grobbelegung Eingabe Rückwärts.
                Info = New PropertyValue("AP", APFrei, "AP Frei", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                Daten.Add(Info.Name, Info)
                '06.05.08
                Info = New PropertyValue("BelegteAP", ANZAHLAP - APFrei, "Belegte AP", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                Daten.Add(Info.Name, Info)
                ' Property zur Freigabe-Info für Tietoversand
                Info = New PropertyValue("IPA_DSTNRK", drLast.Item("dstnrk").ToString, "IPA DSTNRK", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                Daten.Add(Info.Name, Info)
                '22.01.08 -- AP Anz aus CAD auf Raumebene
                If dictCadAPCount.ContainsKey(RAUM_ID) Then
                    ' RAUM_ID equals RAUM_ID_Last at this point, because both the same-room path
                    ' and the new-room path leave them equal, so either one names the final room.
                    Info = New PropertyValue("DBAPCntCAD", dictCadAPCount(RAUM_ID), "AP anz. aus CAD ", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                    Daten.Add(Info.Name, Info)
                    dictCadAPCount.Remove(RAUM_ID)
                End If
                ' The final room is published only when the table had rows; with an empty table,
                ' the method goes straight to the count-only loop.
                session.Sink.AddData(Me, RAUM_ID, Daten)
            End If
            'restliche AP_Anz aus CAD. Jeder AP soll in der Liste mindestens 1 Mal vorkommen 
            'auch wenn in der detailbelegung keine Personen zugeordnet sind
            For Each ky As String In dictCadAPCount.Keys
                ' Every room left in dictCadAPCount has a CAD count but no detail row, and gets a
                ' dictionary holding only DBAPCntCAD under its room ID. With an empty detail
                ' table, this covers every room in the count table.
                Daten = New Dictionary(Of String, PropertyValue)
                Info = New PropertyValue("DBAPCntCAD", dictCadAPCount(ky), "AP anz. aus CAD ", "Detailbelegungsmanagement", "", GetType(System.String).FullName)
                Daten.Add(Info.Name, Info)
                session.Sink.AddData(Me, ky, Daten)
            Next
            '20.05.09
            'Anmerkungen zu den Properties (Grösse, Farbe, ) an den Provider später weitergeben
            'Nac dem Abschluss der Properties
            session.Sink.PublishInformation(PropertyColorAdress, PNAP, Nothing, Nothing)
            ' These notifications follow all AddData calls, including the count-only ones. An
            ' exception skips them, because both calls lie inside the Try.
            session.Sink.PublishInformation(AnnotateAdress, PNAP, Nothing, Nothing)
        Catch ex As Exception
            ' Rooms already added stay with the sink; the room being built and all count-only
            ' entries are lost when an exception reaches this point.
            ShowError(GetType(BELDataProvider), "Fehler beim Publizieren der Eigenschaften! (Detailbelegung)" + vbNewLine + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Publishes one dictionary per desk. Rows are grouped by RAUMNR and DESK joined with a hyphen,
    ''' so 101 and 3 give 101-3. Unlike the other methods, this grouping does not need sorted input,
    ''' because a Dictionary of row lists collects the rows. RAUMNR, DESK, TUERSNR, the version
    ''' fields and ap_rkv_id are read from each group's first row.
    ''' </summary>
    Public Sub PublishInfoAP(ByVal dt As DataTable, ByVal session As PropertyPublishSession)
        Try
            LogDebug(GetType(BELDataProvider), "PublishInfoAP" & " Anzahl der Elemente:" & dt.Rows.Count.ToString)

            'Ervaltung der Daten aufgrund der MZ Objekt Id/Raum-ID
            'Daten werden partiell ausgewertet
            'Die OE oder TORTERIO-Abteilung werden in einem Datensatz ausgewertet
            'Pro Objektscluessel wird eine Zeile mit dem Personenreferenzwert erzeugt
            'Da die Ausgabe bestimmten Kriterien unterliegt, muss die Aufbereitung
            'der Daten extern erfolgen
            'Wählt man z.B. den Projektbezug an, so wird solange publiziert (sammeln), bis 
            'ein neuer Projektbezug feststeht

            Dim dtM As New Dictionary(Of String, List(Of DataRow))

            For Each dr As DataRow In dt.Rows
                Dim key As String = dr("RAUMNR").ToString & "-" & dr("DESK").ToString
                If Not dtM.ContainsKey(key) Then
                    dtM.Add(key, New List(Of DataRow))
                End If
                dtM(key).Add(dr)
            Next

            Dim ProcessedOL As New List(Of String)

            ' "*** FREI ()", "AP_Belegt", "Nein"

            Dim apPOs As List(Of PlanObject) = session.GetElementsByGewerkID(196)
            ' Every plan object returned for Gewerk ID 196 first gets APBelegt Nein under its
            ' RKVID. A Nothing or empty result skips these defaults, but the desks with rows are
            ' still published.
            If Not apPOs Is Nothing AndAlso apPOs.Count > 0 Then
                For Each PO As PlanObject In apPOs
                    Dim PD As New Dictionary(Of String, PropertyValue)
                    Dim PV As New PropertyValue("APBelegt", "Nein", "AP Belegt", "Arbeitsplatz", "", GetType(System.String).FullName)
                    PD.Add(PV.Name, PV)
                    session.Sink.AddData(Me, PO.RKVID, PD)
                Next
            End If

            ' Each group builds its own dictionary. i numbers the persons at the desk, so
            ' per-person names such as DBAPPers1 and DBAFNam1 stay unique within that dictionary.
            For Each key As String In dtM.Keys
                Dim PD As New Dictionary(Of String, PropertyValue)
                Dim Info As PropertyValue
                Dim i As Integer = 1
                Dim Personen As String = ""
                Dim PersonenFN As String = ""
                Dim Klappen As String = ""


                ' Desk-level values come from dtM(key)(0). A group always has at least one row,
                ' because a list is created only when a row is added to it.
                Info = New PropertyValue("DBAPRaumNr", dtM(key)(0)("RAUMNR").ToString, "Raum Nr.", "Arbeitsplatz", "", GetType(System.String).FullName)
                PD.Add(Info.Name, Info)
                Info = New PropertyValue("DBAPDesk", dtM(key)(0)("DESK").ToString, "Desk", "Arbeitsplatz", "", GetType(System.String).FullName)
                PD.Add(Info.Name, Info)
                Info = New PropertyValue("DBAPTSNR", dtM(key)(0)("TUERSNR").ToString, "Türschildnummer", "Arbeitsplatz", "", GetType(System.String).FullName)
                PD.Add(Info.Name, Info)


                For Each drow As DataRow In dtM(key)
                    Info = New PropertyValue("DBAPPers" & i, drow("NAME").ToString, "Person ", "Arbeitsplatz", "", GetType(System.String).FullName)
                    PD.Add(Info.Name, Info)
                    Info = New PropertyValue("DBAFNam" & i, drow("FNAM").ToString, "Familienname ", "Arbeitsplatz", "", GetType(System.String).FullName)
                    PD.Add(Info.Name, Info)
                    Info = New PropertyValue("DBAPVNam" & i, drow("VNAM").ToString, "Vorname ", "Arbeitsplatz", "", GetType(System.String).FullName)
                    PD.Add(Info.Name, Info)
                    Info = New PropertyValue("DBAPFunktion" & i, drow("FUNKTION").ToString, "Funktion ", "Arbeitsplatz", "", GetType(System.String).FullName)
                    PD.Add(Info.Name, Info)
                    Info = New PropertyValue("DBAPAbt" & i, drow("ABTEILUNG").ToString, "Abteilung ", "Arbeitsplatz", "", GetType(System.String).FullName)
                    PD.Add(Info.Name, Info)
                    Info = New PropertyValue("DBAPUAbt" & i, drow("UABTEILUNG").ToString, "Unter-Abteilung ", "Arbeitsplatz", "", GetType(System.String).FullName)
                    PD.Add(Info.Name, Info)
                    Info = New PropertyValue("DBAPUTelNr" & i, drow("hauptnrbez").ToString, "Haupt. Nr. ", "Arbeitsplatz", "", GetType(System.String).FullName)
                    PD.Add(Info.Name, Info)
                    Info = New PropertyValue("DBAPUKlappe" & i, drow("klappe").ToString, "Klappe ", "Arbeitsplatz", "", GetType(System.String).FullName)
                    PD.Add(Info.Name, Info)
                    Info = New PropertyValue("DBAPUHandyNr" & i, drow("handy").ToString, "Handy Nr. ", "Arbeitsplatz", "", GetType(System.String).FullName)
                    PD.Add(Info.Name, Info)
                    Info = New PropertyValue("DBAPUEMail" & i, drow("email").ToString, "E-Mail ", "Arbeitsplatz", "", GetType(System.String).FullName)
                    PD.Add(Info.Name, Info)

                    Dim WStLabel As String = ""
                    ' The label appears only for a numeric BEXAUSM above zero. It is 40 times the
                    ' value divided by 100, formatted with #, so 50 gives 20 WSt. and 75 gives 30
                    ' WSt.; otherwise it stays empty.
                    If IsNumeric(drow("BEXAUSM")) Then
                        If drow("BEXAUSM") > 0 Then
                            WStLabel = Format((40 * drow("BEXAUSM")) / 100, "#") & " WSt."
                        End If
                    End If
                    ' Each name is followed by a line break, and the last one is cut off after the
                    ' loop. Each PersonenFN entry spans FNAM, VNAM and a line holding the label
                    ' and PKRK, so empty parts leave blank lines to be collapsed later.
                    Personen = Personen & drow("NAME").ToString & vbNewLine
                    '16.02.15 Verkürzung des Vor- und Nachnamens. 
                    '09.05.08 -- Berechnung Wochenstunden
                    PersonenFN = PersonenFN & drow("FNAM").ToString.Trim & vbNewLine &
                        drow("VNAM").ToString.Trim & vbNewLine & WStLabel & " " &
                        drow("PKRK").ToString.Trim & vbNewLine

                    ' Each extension is listed once; an empty one is not listed.
                    If Not Klappen.Split(vbNewLine).Contains(drow("klappe").ToString) Then
                        Klappen = Klappen & drow("klappe").ToString & vbNewLine
                    End If

                    i = i + 1
                Next
                ' Removing two characters drops the final CRLF. The Length check keeps an empty
                ' list from throwing, although every group adds at least one entry.
                If Personen.Length > 0 Then
                    Personen = Personen.Substring(0, Personen.Length - 2)
                End If


                If Klappen.Length > 0 Then
                    Klappen = Klappen.Substring(0, Klappen.Length - 2)
                End If
                ' Each double line break becomes one, so "A", an empty VNAM line and "B" end up
                ' as "A" and "B" on two lines. Trim also drops leading and trailing line breaks.
                While InStr(PersonenFN, vbNewLine & vbNewLine) > 0
                    'Alle Leerzeilen eliminieren
                    PersonenFN = PersonenFN.Replace(vbNewLine & vbNewLine, vbNewLine).Trim
                End While
                If PersonenFN.EndsWith(vbNewLine) Then
                    PersonenFN = PersonenFN.Substring(0, PersonenFN.Length - 2)
                End If

                Info = New PropertyValue("DBAPVersion", dtM(key)(0)("Version").ToString, "Version", "Arbeitsplatz", "", GetType(System.String).FullName)
                PD.Add(Info.Name, Info)
                Info = New PropertyValue("DBAPVersName", dtM(key)(0)("DVersName").ToString, "Versionsname", "Arbeitsplatz", "", GetType(System.String).FullName)
                PD.Add(Info.Name, Info)
                Info = New PropertyValue("DBAPVersID", dtM(key)(0)("DVersID").ToString, "Versions-Id", "Arbeitsplatz", "", GetType(System.String).FullName)
                PD.Add(Info.Name, Info)
                Info = New PropertyValue("DBAPPersonen", Personen, "Personen", "Arbeitsplatz", "", GetType(System.String).FullName)
                PD.Add(Info.Name, Info)
                Info = New PropertyValue("DBAPPersonenFN", PersonenFN, "Personen Vor-Nachname", "Arbeitsplatz", "", GetType(System.String).FullName)
                PD.Add(Info.Name, Info)
                Info = New PropertyValue("DBAPUKlappen", Klappen, "Klappen", "Arbeitsplatz", "", GetType(System.String).FullName)
                PD.Add(Info.Name, Info)
                ' Desks with rows get APBelegt Ja, added after the Nein defaults sent for the plan
                ' objects. Where a desk's target key equals a plan object's RKVID, the sink
                ' receives Nein first and then Ja for that key.
                Info = New PropertyValue("APBelegt", "Ja", "AP Belegt", "Arbeitsplatz", "", GetType(System.String).FullName)
                PD.Add(Info.Name, Info)
                '05.06.13
                If Not IsDBNull(dtM(key)(0)("ap_rkv_id")) AndAlso
                dtM(key)(0)("ap_rkv_id").ToString <> String.Empty Then
                    ' A non-empty ap_rkv_id from the group's first row is the target key;
                    ' otherwise the composite RAUMNR-DESK key is used, such as 101-3.
                    session.Sink.AddData(Me, CType(dtM(key)(0)("ap_rkv_id"), String), PD)
                Else
                    session.Sink.AddData(Me, key, PD)
                End If

            Next
        Catch ex As Exception
            ' Errors here are logged rather than shown. Desks already added stay with the sink,
            ' and the remaining groups are skipped.
            LogError(GetType(BELDataProvider), "Fehler beim Publizieren der Eigenschaften! (Arbeitsplätze)" + vbNewLine + ex.Message, ex)
        End Try
        'Anmerkungen zu den Properties (Grösse, Farbe, ) an den Provider später weitergeben
        'Nac dem Abschluss der Properties
        session.Sink.PublishInformation(PropertyColorAdress, PNAP, Nothing, Nothing)
        ' The notifications sit after the Try block, so they are sent even when publishing failed
        ' and even for an empty table, unlike in the coarse and detail methods.
        session.Sink.PublishInformation(AnnotateAdress, PNAP, Nothing, Nothing)
    End Sub

#End Region

#Region "Update"
    'Die Prozedur sendet eine Id zum Löschen an den Daten-Collector Ein Pano
    'Aktuelle Daten werden vorher einmal gelöscht um dann
    'keine Daten in der DB zu hinterlassen

    '16.05.07
    Public Sub PublishDetailDelete(ByVal RKVID As String, ByVal session As PropertyPublishSession)
        'RKVID As Semikolon seperation
        session.Sink.PublishInformation(DataCollectorAdress, PNDetailBeleg, RKVID, Nothing)
    End Sub

    ''' <summary>
    ''' Like the detail and AP delete methods, this only passes the key string and a publisher name
    ''' to the data collector address, with no data. Unlike RemoveInfo, it sends no colouring or
    ''' annotation notification.
    ''' </summary>
    Public Sub PublishGrobDelete(ByVal RKVID As String, ByVal session As PropertyPublishSession)
        'RKVID As Semikolon seperation
        session.Sink.PublishInformation(DataCollectorAdress, PNGrobBeleg, RKVID, Nothing)
    End Sub

    '17.03.08
    Public Sub PublishAPDelete(ByVal RKVID As String, ByVal session As PropertyPublishSession)
        'RKVID As Semikolon seperation
        session.Sink.PublishInformation(DataCollectorAdress, PNAP, RKVID, Nothing)
    End Sub

    ''' <summary>
    ''' Any name of at least three characters that starts with *** is replaced by the fixed text ***
    ''' FREIER AP ***, so ***X and *** FREIER AP (T) display the same. All other names, including
    ''' empty ones, are returned unchanged.
    ''' </summary>
    Private Function ReplaceDBPersName(ByVal Name As String) As String
        'Severall-Elemente besitzen anstelle der Personenangaben einen Text, der belegbare 
        'Arbeitsplätze anzeigt. 
        'Tritt dieser Fall ein, so muss dieser Name in Nicht belegt  geändert werden
        If Name <> String.Empty AndAlso Name.Length >= 3 AndAlso Name.Substring(0, 3) = "***" Then
            Return "*** FREIER AP ***"
        Else
            Return Name
        End If
    End Function

    ''' <summary>
    ''' Builds a person's display text. Names starting with *** go through ReplaceDBPersName.
    ''' Otherwise the text is NAME, or in short style FNAM and VNAM trimmed and joined by a space.
    ''' When GroupLevel is 100 or less and both PKRK and BEXAUSM are non-empty, a bracketed suffix
    ''' with PKRK and a computed value ending in h is appended.
    ''' </summary>
    Private Function GetNameValue(ByVal dr As DataRow, ByVal GroupLevel As Integer, Optional ShortStyle As Boolean = False) As String
        Dim Name As String = dr("NAME").ToString
        If Not Name.StartsWith("***") Then
            ' IIf evaluates both arguments, so the FNAM, VNAM and NAME columns must exist even
            ' though only one result is used.
            Name = IIf(ShortStyle, dr("FNAM").ToString.Trim & " " & dr("VNAM").ToString.Trim, dr("NAME").ToString)
            If GroupLevel <= 100 AndAlso
                    dr("PKRK").ToString.Trim <> String.Empty AndAlso
                    dr("BEXAUSM").ToString.Trim <> String.Empty Then

                ' Val reads the leading number of BEXAUSM and returns 0 when there is none, so
                ' IsNumeric is true for every input and a text value yields 0h. Example: BEXAUSM
                ' 75 and PKRK P1 give X (P1,30h) for NAME X, and 33 gives 13.2, which the 0 format
                ' turns into 13h.
                Dim WStString As Object = Val(dr("BEXAUSM").ToString.Trim)
                If IsNumeric(WStString) Then
                    WStString = Format((WStString / 100) * 40, "0") & "h"
                Else
                    WStString = ""
                End If

                Name = Name &
                    " (" & dr("PKRK").ToString.Trim & "," & WStString & ")"
            End If

            Return Name
        Else
            Return ReplaceDBPersName(Name)
        End If
    End Function

    'Daten für einen RKV_Key löschen (ohne Daten später wieder einzutragen)
    ''' <summary>
    '''   Entfernt alle Eintragungen zum Objektschlüssel
    '''   03.04.2007
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <param name="Publisher">0=Detailbelegung, 1=Grobbelegung, 2=Anwendung</param>
    Public Sub RemoveInfo(ByVal session As PropertyPublishSession, ByVal Key As String, ByVal Publisher As InfoPublisherEnum)
        'Info aus dem Sink nehmen.
        'Detailbelegungsinfo löschen
        Select Case Publisher
            ' Each publisher sends only its own name, together with the key, to the data
            ' collector. A Publisher value outside the three cases removes nothing, but the
            ' colouring and annotation notifications below are still sent.
            Case InfoPublisherEnum.AP
                session.Sink.PublishInformation(DataCollectorAdress, PNAP, Key, Nothing)
            Case InfoPublisherEnum.Detailbelegung
                session.Sink.PublishInformation(DataCollectorAdress, PNDetailBeleg, Key, Nothing)
            Case InfoPublisherEnum.Grobbelegung
                session.Sink.PublishInformation(DataCollectorAdress, PNGrobBeleg, Key, Nothing)
        End Select

        'Anmerkungen zu den Properties (Grösse, Farbe, ) an den Provider später weitergeben
        'Nac dem Abschluss der Properties
        session.Sink.PublishInformation(PropertyColorAdress, PNAP, Nothing, Nothing)
        session.Sink.PublishInformation(AnnotateAdress, PNAP, Nothing, Nothing)
    End Sub

#End Region

#Region "IElementsDataProvider Support"
    ''' <summary>
    ''' These flags tell the host which IElementsDataProvider entry points to use. Publishing by
    ''' document and PublishAll, including PublishAll per project ID, are supported; data-based
    ''' publishing and queries are not.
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

    Public ReadOnly Property SupportsPulishAllProjectID As Boolean Implements IElementsDataProvider.SupportsPulishAllProjectID
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsQuery As Boolean Implements IElementsDataProvider.SupportsQuery
        Get
            Return False
        End Get
    End Property

    Public Function QueryData(ByVal session As PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData

    End Function

    Public Function PublishData(ByVal session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData

    End Function

    Public Function PublishData(ByVal session As PropertyPublishSession, ByVal data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData

    End Function

#End Region
End Class
