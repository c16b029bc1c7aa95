''' <summary>
''' Publishes area-management properties for building elements into a publish session, one property
''' dictionary per element. PublishAll goes through the session's GesIds, looks up the version rows
''' for each one and reads a security policy once per GesId. It then calls PublishAllInternal for
''' every version. PublishAllInternal fills placeholders in a shared SQL template with the GesId
''' filter, the version and the Norm field, runs the query on the session's data source and hands
''' the rows to PublishData. PublishData turns each row into PropertyValues keyed by RKV_ID and adds
''' them to the session sink. Exceptions are logged, not rethrown, so one failing GesId ends the
''' whole run quietly.
''' </summary>
Public Class FLDataProvider
    Implements IElementsDataProvider

    ''' <summary>
    ''' This value is returned as ProvidedName and is also the key for the security-policy lookup in
    ''' PublishAll, so changing it changes which policy applies.
    ''' </summary>
    Public Const ProvidedNameConst As String = "Flaechenmanagement"
    Public Const ProvNameVersVW As String = "Flaechenmanagement_Versionsverwaltung"
    Public Const ProvNameBestand As String = "Flaechenmanagement_Bestand"
    Public Const ProvNamePlanung As String = "Flaechenmanagement_Planung"

    Private m_Norm As Integer = 1
    Property Norm() As Integer
        Get
            Return m_Norm
        End Get
        Set(ByVal Value As Integer)
            m_Norm = Value
        End Set
    End Property

    ReadOnly Property Name() As String Implements IElementsDataProvider.Name
        Get
            Name = "FLDataProvider"
        End Get
    End Property

    ReadOnly Property ProvidedName() As String Implements IElementsDataProvider.ProvidedName
        Get
            ProvidedName = ProvidedNameConst
        End Get
    End Property

    ReadOnly Property ProvidedName2() As String Implements IElementsDataProvider.ProvidedName2
        Get
            ProvidedName2 = String.Empty
        End Get
    End Property

    ReadOnly Property ProvidedName3() As String Implements IElementsDataProvider.ProvidedName3
        Get
            ProvidedName3 = String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Shown as the FLDate value when a row's CHDAT is null.
    ''' </summary>
    Friend Const NOFLDate As String = "Keine Zuweisungsdatum!"

#Region "Bibliothekseigenschaften"
    Public Const strPubBTDesc As String = "Bauteilidentifikation."
    Public Const strPubBTDisplayName As String = "Bauteilidentifikation"
    Public Const strPubCategory As String = "Flächenmanagement"
    Public Const strPubFLDateDesc As String = "Datum der Zuweisung."
    Public Const strPubFLDateDisplayName As String = "Zuweisungsdatum"
    Public Const strPubFLNutzDesc As String = "Flächenutzung des gewählten Raumes."
    Public Const strPubFLNutzDisplayName As String = "Flächenutzung"
    Public Const strPubFLNutzKatDesc As String = "Flächenkategorie nach Norm."
    Public Const strPubFLNutzKatDisplayName As String = "Flächenkategorie"
    Public Const strPubMietflaecheDesc As String = "Raum ist gemietet."
    Public Const strPubMietflaecheDisplayName As String = "Mietfläche"
    Public Const strPubVersIdDisplayName As String = "Versions-Id"
    Public Const strPubVersionDisplayName As String = "Version"
    Public Const strPubVersNameDisplayName As String = "Versionsname"

#End Region

    ''' <summary>
    ''' Runs once per version. The query and data step happen only when AllowRead is true, but the
    ''' two notices at the end go out for every VersionID above -1.
    ''' </summary>
    Friend Sub PublishAllInternal(ByVal VersionID As Integer, ByVal AllowRead As Boolean, ByVal GesId As String, ByVal session As PropertyPublishSession)
        Try
            LogHandler.LogDebug(GetType(BELDataProvider), String.Format("FLDataProvider: VersionID: {0}, AllowRead: {1}", VersionID, AllowRead))
            ' A VersionID of -1 or lower skips everything, including the notices.
            If VersionID > -1 Then

                ' Any GesId that is not already a list of quoted literals is quoted as one
                ' literal, with inner quotes doubled. For example, abc becomes 'abc' and O'Neil
                ' becomes 'O''Neil'. An input that is already quoted, such as 'a','b', is passed
                ' through unchanged.
                If Not IsQuotedLiteralList(GesId) Then GesId = ("'" + GesId.Replace("'", "''") + "'")

                If GesId <> String.Empty Then ' Immer alle Daten publizieren

                    If AllowRead Then
                        Dim sSql As String = FMFlaechenLayer.GetSQLPublishAllInfo()

                        ' The filter compares the first 14 characters of each RKV_ID with the
                        ' quoted list, so the SQL IN clause needs the list form checked above.
                        sSql = sSql.Replace("@filter", " Substring(T_FM_BELEGFLAECHE.RKV_ID,1,14) in (" & GesId & ")")
                        sSql = sSql.Replace("@versid", VersionID)
                        sSql = sSql.Replace("@flnorm", Me.m_Norm)

                        ' Select() with no filter returns every row as a DataRow array, which
                        ' PublishData accepts as an IList.
                        Dim tbl As DataTable = session.DS.RunQuery(sSql)
                        PublishData(session, tbl.Select())
                    End If
                End If
                ' Sent even when AllowRead is false, so the receiver gets these notices although
                ' no data was added.
                session.Sink.PublishInformation("Eigenschaftenfärbung", "FLMan", Nothing, Nothing)
                session.Sink.PublishInformation("Beschriften", "FLMan", Nothing, Nothing)
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(BELDataProvider), "Fehler beim publizieren der Daten FLDataProvider.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks for a comma-separated list of single-quoted literals, where a doubled quote is an
    ''' escaped quote and whitespace may appear around items. For example, 'a', 'b' gives True,
    ''' while 'a' 'b' gives False because no comma follows the first item.
    ''' </summary>
    Private Shared Function IsQuotedLiteralList(ByVal value As String) As Boolean
        Dim i As Integer = 0
        ' Throws on a Nothing value; in PublishAllInternal that exception is caught and logged.
        Dim n As Integer = value.Length
        Do
            While i < n AndAlso Char.IsWhiteSpace(value(i))
                i += 1
            End While
            ' An empty or all-whitespace string returns False here, so PublishAllInternal quotes
            ' it as ''.
            If i >= n OrElse value(i) <> "'"c Then Return False
            i += 1
            Dim closed As Boolean = False
            While i < n
                If value(i) = "'"c Then
                    ' A doubled quote inside a literal is skipped as a pair and does not close the
                    ' literal. For 'O''Neil' the scan steps over the two quotes after O and closes
                    ' at the last quote.
                    If i + 1 < n AndAlso value(i + 1) = "'"c Then
                        i += 2
                    Else
                        i += 1
                        closed = True
                        Exit While
                    End If
                Else
                    i += 1
                End If
            End While
            ' An unterminated literal such as 'abc returns False.
            If Not closed Then Return False
            While i < n AndAlso Char.IsWhiteSpace(value(i))
                i += 1
            End While
            If i >= n Then Return True
            If value(i) <> ","c Then Return False
            ' After a comma the loop requires another quoted item, so a trailing comma, as in 'a',
            ' returns False.
            i += 1
        Loop
    End Function

    Public Function PublishAll(ByVal session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
        Try
            session.LogPublishAll(Me)
            ' Get All Data From All Buildings of curr Project
            'Anders als beim RM und der RModAnsicht werden neben der aktiven Version auch noch alle weiteren Versionen mitgegeben
            'Durch die Position der Bedingung im Code kann geprüft werden ob diese versorgt werden dürfen.
            If session.GesIds?.Count > 0 Then
                ' Each GesId is used both as the filter value and, through its first six
                ' characters, to find versions.
                For Each GesId As String In session.GesIds

                    ' A GesId shorter than six characters makes Substring throw; the catch below
                    ' logs it and ends the loop, so any remaining GesIds are skipped.
                    Dim tbl As DataTable = FMVersionLayer.GetVersionBestandByBerIdAndRKVId(session.DS, 3, GesId.Substring(0, 6))
                    ' The policy is read once per GesId, and its AllowRead applies to every
                    ' version of that GesId.
                    Dim oIsp As Secure.Interface.ISecurityPolicy = session.SecProv.GetInheritedSecPolicyProjectDependend(Me.ProvidedName, GesId)
                    LogHandler.LogDebug(GetType(BELDataProvider), "FLDataProvider: " + oIsp.ToString)
                    For Each row As DataRow In tbl.Rows 'alle Versionen durchlaufen
                        ' Each row's ID column is taken as the version ID, so one query and one
                        ' publish run per version.
                        PublishAllInternal(CInt(row("ID")), oIsp.AllowRead, GesId, session)
                    Next
                Next
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(BELDataProvider), "Fehler beim publizieren der Daten FLDataProvider.", ex)
        End Try
    End Function

    Function PublishData(ByVal session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData
    End Function

    ''' <summary>
    ''' Every row must contain all the columns read below except flnorm_og and flnorm_ug. A missing
    ''' column throws, and this method does not catch it. A new dictionary is built for each row,
    ''' and the property names are distinct, so Add does not hit a duplicate key within a row.
    ''' </summary>
    Public Function PublishData(ByVal session As PropertyPublishSession, ByVal data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData
        Dim s As String
        Dim d As Dictionary(Of String, PropertyValue)

        Dim pv As PropertyValue
        For Each dr As DataRow In data
            ' The element key in the sink is the full RKV_ID, not the 14-character prefix used in
            ' the query filter.
            s = CStr(dr("RKV_ID"))
            d = New Dictionary(Of String, PropertyValue)

            ' neue eigenschaft name, value, printname, kategorie, description, datentyp
            pv = New PropertyValue("FLNutzKat", dr("FLNUTZ_KAT_Kombi").ToString(), strPubFLNutzKatDisplayName, strPubCategory, strPubFLNutzKatDesc, GetType(String).FullName)
            d.Add(pv.Name, pv)

            ' FlächenNutzung: Ausgabe mit Kombi_Standard - Kombi_Individuell s. FMDB.GetSQLFlaechennutzung

            pv = New PropertyValue("FLNutz", dr("FLNUTZ_TEXT_Kombi").ToString(), strPubFLNutzDisplayName, strPubCategory, strPubFLNutzDesc, GetType(String).FullName)
            d.Add(pv.Name, pv)

            ' Only flnorm_og is checked, but flnorm_ug is read too, so both columns must come
            ' together. With category X, og 2 and ug 3, this gives X2.3, and with usage text Y it
            ' gives Y (2.3).
            If dr.Table.Columns.Contains("flnorm_og") Then
                pv = New PropertyValue("FLNutzKatMitCode", dr("FLNUTZ_KAT_Kombi").ToString() & dr("flnorm_og").ToString() & "." & dr("flnorm_ug").ToString(), "Flächenkategorie mit Code", strPubCategory, strPubFLNutzDesc, GetType(String).FullName)
                d.Add(pv.Name, pv)
                pv = New PropertyValue("FLNutzMitCode", dr("FLNUTZ_TEXT").ToString() & " (" & dr("flnorm_og").ToString() & "." & dr("flnorm_ug").ToString() & ")", "Flächenutzung mit Code", strPubCategory, strPubFLNutzDesc, GetType(String).FullName)
                d.Add(pv.Name, pv)
            End If

            pv = New PropertyValue("FLMietflaeche", dr("mietflaeche").ToString(), strPubMietflaecheDisplayName, strPubCategory, strPubMietflaecheDesc, GetType(String).FullName)
            d.Add(pv.Name, pv)

            ' zuweisungsdatum mit dem wert, der durch die abfrage gegeben wird (keine zuweisung oder tatsächliches datum)
            pv = New PropertyValue("FLDate", IIf(IsDBNull(dr("CHDAT")), NOFLDate, dr("CHDAT")), strPubFLDateDisplayName, strPubCategory, strPubFLDateDesc, GetType(String).FullName)
            d.Add(pv.Name, pv)

            ' objekt ist immer ausgefüllt
            pv = New PropertyValue("FLBTTEXT", dr("Bauteil").ToString(), strPubBTDisplayName, strPubCategory, strPubBTDesc, GetType(String).FullName)
            d.Add(pv.Name, pv)

            ' objekt ist immer ausgefüllt
            pv = New PropertyValue("FLKommentar", dr("vermietet_kommentar").ToString(), "Kommentar", strPubCategory, strPubBTDesc, GetType(String).FullName)
            d.Add(pv.Name, pv)

            ' The column name here is the display-name constant, so editing
            ' strPubVersionDisplayName also changes which column is read.
            pv = New PropertyValue("FLVersion", dr(strPubVersionDisplayName).ToString, strPubVersionDisplayName, strPubCategory, "", GetType(String).FullName)
            d.Add(pv.Name, pv)
            pv = New PropertyValue("FLVersName", dr("Name").ToString, strPubVersNameDisplayName, strPubCategory, "", GetType(String).FullName)
            d.Add(pv.Name, pv)
            pv = New PropertyValue("FLVersID", dr("VersionID").ToString, strPubVersIdDisplayName, strPubCategory, "", GetType(String).FullName)
            d.Add(pv.Name, pv)
            ' A null cell turns into an empty string through ToString, so null and empty levels
            ' are both left out of the dictionary.
            If dr("FLNUTZKAT_TEXT1").ToString <> "" Then
                pv = New PropertyValue("FLNUTZKAT_TEXT1", dr("FLNUTZKAT_TEXT1").ToString, "Ebene 1", strPubCategory, strPubBTDesc, GetType(String).FullName)
                d.Add(pv.Name, pv)
            End If
            If dr("FLNUTZKAT_TEXT2").ToString <> "" Then
                pv = New PropertyValue("FLNUTZKAT_TEXT2", dr("FLNUTZKAT_TEXT2").ToString, "Ebene 2", strPubCategory, strPubBTDesc, GetType(String).FullName)
                d.Add(pv.Name, pv)
            End If
            If dr("FLNUTZKAT_TEXT3").ToString <> "" Then
                pv = New PropertyValue("FLNUTZKAT_TEXT3", dr("FLNUTZKAT_TEXT3").ToString, "Ebene 3", strPubCategory, strPubBTDesc, GetType(String).FullName)
                d.Add(pv.Name, pv)
            End If
            If dr("FLNUTZKAT_TEXT4").ToString <> "" Then
                pv = New PropertyValue("FLNUTZKAT_TEXT4", dr("FLNUTZKAT_TEXT4").ToString, "Ebene 4", strPubCategory, strPubBTDesc, GetType(String).FullName)
                d.Add(pv.Name, pv)
            End If

            ' The short level codes follow the same rule: a property is added only when the value
            ' is non-empty.
            If dr("flnutz_kat_eb1").ToString <> "" Then
                pv = New PropertyValue("flnutz_kat_eb1", dr("flnutz_kat_eb1").ToString, "Ebene 1 Kurz", strPubCategory, strPubBTDesc, GetType(String).FullName)
                d.Add(pv.Name, pv)
            End If
            If dr("flnutz_kat_eb2").ToString <> "" Then
                pv = New PropertyValue("flnutz_kat_eb2", dr("flnutz_kat_eb2").ToString, "Ebene 2 Kurz", strPubCategory, strPubBTDesc, GetType(String).FullName)
                d.Add(pv.Name, pv)
            End If
            If dr("flnutz_kat_eb3").ToString <> "" Then
                pv = New PropertyValue("flnutz_kat_eb3", dr("flnutz_kat_eb3").ToString, "Ebene 3 Kurz", strPubCategory, strPubBTDesc, GetType(String).FullName)
                d.Add(pv.Name, pv)
            End If
            If dr("flnutz_kat_eb4").ToString <> "" Then
                pv = New PropertyValue("flnutz_kat_eb4", dr("flnutz_kat_eb4").ToString, "Ebene 4 Kurz", strPubCategory, strPubBTDesc, GetType(String).FullName)
                d.Add(pv.Name, pv)
            End If


            session.Sink.AddData(Me, s, d)
        Next

        ' Sent once after all rows. PublishAllInternal sends the same notice again after this
        ' returns.
        session.Sink.PublishInformation("Eigenschaftenfärbung", "FLMan", Nothing, Nothing)
    End Function

    Function QueryData(ByVal session As PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData
    End Function

    ReadOnly Property SupportsPublishDataByData() As Boolean Implements IElementsDataProvider.SupportsPublishDataByData
        Get
            SupportsPublishDataByData = False
        End Get
    End Property

    ''' <summary>
    ''' Tells callers of the interface that document-based publishing is supported, while publishing
    ''' by data and querying are not.
    ''' </summary>
    ReadOnly Property SupportsPublishDataByDoc() As Boolean Implements IElementsDataProvider.SupportsPublishDataByDoc
        Get
            SupportsPublishDataByDoc = True
        End Get
    End Property

    ReadOnly Property SupportsPulishAll() As Boolean Implements IElementsDataProvider.SupportsPulishAll
        Get
            SupportsPulishAll = True
        End Get
    End Property

    ReadOnly Property SupportsQuery() As Boolean Implements IElementsDataProvider.SupportsQuery
        Get
            SupportsQuery = False
        End Get
    End Property

    ''' <summary>
    ''' Together with SupportsPulishAll, this declares that PublishAll can run per project, which
    ''' matches the GesId loop in PublishAll.
    ''' </summary>
    ReadOnly Property SupportsPulishAllProjectID() As Boolean Implements IElementsDataProvider.SupportsPulishAllProjectID
        Get
            SupportsPulishAllProjectID = True
        End Get
    End Property
End Class
