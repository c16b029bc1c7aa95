' Publishes real-estate names for plan elements and, for parcel elements, land-register section
' details. PublishAll builds or reuses a cached map from id prefixes to names. It then splits each
' element id at '-' and publishes the names found for its first one, two and three parts under
' that id. Elements with GewerkID 206 are also matched, by their KG and GNR attributes, to one
' parcel row and to all matching section rows; the result is published under the element name.
' After the element loop the sink gets a "LIGManData" notice. Exceptions are logged and end the
' run.
Imports TORTERIO.Interfaces
Imports DOX.Framework.Core


Public Class LIGDataProvider
    Implements IElementsDataProvider

    ''' <summary>
    ''' Filled on the first PublishAll that reads all names and then kept for the life of this
    ''' instance, so later database changes to names only show up in a new instance.
    ''' </summary>
    Private m_NameList As Dictionary(Of String, String)

    ''' <summary>
    ''' ProvidedName returns this value.
    ''' </summary>
    Public Const ProvidedNameConst As String = "Liegenschaftsmanagement"
    Public Const ProvidedNameBezugsgroesse As String = "LiegenschaftsmanagementBezugsgroesse"
    Public Const ProvidedNameBezugsgroesseAdmin As String = "LiegenschaftsmanagementBezugsgroesseAdmin"

    ''' <summary>
    ''' Only logs creation; the name cache stays Nothing until the first PublishAll fills it.
    ''' </summary>
    Public Sub New()
        TORTERIO.LogHandler.LogDebug(GetType(LIGDataProvider), "LIGDataProvider: Initialisiert")
    End Sub

    Public ReadOnly Property Name As String Implements IElementsDataProvider.Name
        Get
            Return "LIGDataProvider"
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
    ''' Returns no value explicitly, so the result is the Integer default 0 whether it succeeds or
    ''' logs an error.
    ''' </summary>
    Public Function PublishAll(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
        Try

            Const delim1 As Char = "-"c

            ' Names are read only while the cache is empty. Three tables feed one dictionary keyed
            ' by three different id columns (liegid, rkv_id, rkv_key), so a key already added from
            ' an earlier table keeps that table's name.
            If m_NameList Is Nothing Then
                Dim liegList As System.Data.DataTable = FMLiegenschaftsLayer.SelectLiegList(session.DS, True, Nothing)
                Dim objList As System.Data.DataTable = FMObjektLayer.SelectObjektList(session.DS, True, True, String.Empty, Nothing)
                Dim gesList As System.Data.DataTable = FMObjektLayer.SelectGeschossNameList(session.DS)

                Dim nameList As New Dictionary(Of String, String)

                ' A DBNull in a key or name column makes CStr throw. That ends the whole run in
                ' the Catch at the end, before any element is published, and the names are read
                ' again on the next run.
                For Each row As System.Data.DataRow In liegList.Rows
                    If nameList.ContainsKey(CStr(row("liegid"))) = False Then nameList.Add(CStr(row("liegid")), CStr(row("name_clean")))
                Next
                For Each row As System.Data.DataRow In objList.Rows
                    Dim key As String = CStr(row("rkv_id"))
                    If nameList.ContainsKey(key) = False Then nameList.Add(key, CStr(row("obj_name_clean")))
                Next
                For Each row As System.Data.DataRow In gesList.Rows
                    If nameList.ContainsKey(CStr(row("rkv_key"))) = False Then nameList.Add(CStr(row("rkv_key")), CStr(row("name")))
                Next
                m_NameList = nameList
            End If

            Dim strFullName As String = GetType(String).FullName
            Dim category As String = "Objekteigenschaften"

            'Holen der Daten für die Neue 
            Dim DicGrst As New Dictionary(Of String, System.Data.DataRow)
            Dim DTAbschn As System.Data.DataTable = Nothing
            ' Both land queries run only when the session holds at least one element with GewerkID
            ' 206; otherwise DicGrst stays empty and DTAbschn stays Nothing.
            If Not session.GetElementsByGewerkID(206).Count <= 0 Then

                Dim StrSQL As String = ""
                ' The left joins keep every parcel assignment even without a matching property or
                ' land-register row, in which case Wirtschaftskoerper or ANMERKUNG come back null.
                StrSQL += "select grst.*,lieg.Wirtschaftskoerper" & vbNewLine 'Für Wirtschaftskörper geholt
                StrSQL += ",stueck.ANMERKUNG" & vbNewLine
                StrSQL += " from T_LIEG_ZUW_GRST grst" & vbNewLine
                StrSQL += "left join T_LIEGENSCHAFT lieg on grst.liegid = lieg.liegid" & vbNewLine
                StrSQL += "left join LDB_TBLGrundstueck stueck on stueck.KGNR = grst.KGNR and stueck.GSTNR = grst.GSTNR" & vbNewLine
                Dim DTGrst As System.Data.DataTable = session.DS.RunQuery(StrSQL)
                For Each dr As System.Data.DataRow In DTGrst.Rows
                    ' The key is KGNR and GstNr joined by a hyphen, the same form built from the
                    ' element attributes further down. When several assignment rows share a key,
                    ' the first row read wins.
                    If DicGrst.ContainsKey(dr("KGNR") & "-" & dr("GstNr")) = False Then
                        DicGrst.Add(dr("KGNR") & "-" & dr("GstNr"), dr)
                    End If
                Next

                'Alles zum Nutzung und Benutzart. 
                Dim StrAbschnSQL As String = ""
                ' Loads every section row once, unfiltered; matching to a parcel happens in memory
                ' for each parcel element.
                StrAbschnSQL += "select ab.ABSCHNNR,ab.eznr,ab.FLAECHE, art.BENUETZARTBEZ,ab.gstnr,ab.kgnr,ab.hauptwidmung,ab.Unterwidmung,Grund.ANMERKUNG,nutz.NUBEZ " & vbNewLine
                StrAbschnSQL += "from LDB_TBLBenuetzAbschn ab" & vbNewLine
                StrAbschnSQL += "left join LDB_TBLBenuetzArt art on art.BENUETZARTNR = ab.BENUETZARTNR" & vbNewLine
                StrAbschnSQL += "left join LDB_TBLNutzung nutz on nutz.NUNR = ab.NUNR" & vbNewLine
                StrAbschnSQL += "left join LDB_TBLGrundstueck grund on grund.KGNR = ab.KGNR and grund.GSTNR = ab.GSTNR" & vbNewLine
                DTAbschn = session.DS.RunQuery(StrAbschnSQL)

            End If

            'Anpassung für die neue Auswertung
            Dim Daten As Dictionary(Of String, PropertyValue)
            Dim DatenGRST As Dictionary(Of String, PropertyValue)

            For Each plObj As PlanObject In session.GetAllElements
                ' Elements without an id skip the name step but can still take the parcel step
                ' below.
                If plObj.RKVID <> String.Empty Then
                    Daten = New Dictionary(Of String, PropertyValue)
                    ' Splitting on '-' gives the prefix levels. For an id "A-B-C-D" the keys tried
                    ' are "A", "A-B" and "A-B-C", for property, object and floor name. Parts after
                    ' the third are ignored, and a prefix with no cached name is simply left out.
                    Dim parts() As String = plObj.RKVID.Split(delim1)

                    Dim pValue As PropertyValue

                    Dim ID As String
                    ' String.Split always returns at least one part, so this branch runs for every
                    ' non-empty id.
                    If parts.Length > 0 Then
                        ID = parts(0)
                        If m_NameList.ContainsKey(ID) = True Then
                            pValue = New PropertyValue("LIG_LiegName", m_NameList(ID), "Liegenschaftsname", category, String.Empty, strFullName)
                            Daten.Add(pValue.Name, pValue)
                        End If
                    End If

                    If parts.Length > 1 Then
                        ID = parts(0) & "-" & parts(1)
                        If m_NameList.ContainsKey(ID) = True Then
                            pValue = New PropertyValue("LIG_ObjName", m_NameList(ID), "Objektname", category, String.Empty, strFullName)
                            Daten.Add(pValue.Name, pValue)
                        End If
                    End If

                    If parts.Length > 2 Then
                        ID = parts(0) & "-" & parts(1) & "-" & parts(2)
                        If m_NameList.ContainsKey(ID) = True Then
                            pValue = New PropertyValue("LIG_GesName", m_NameList(ID), "Geschossname", category, String.Empty, strFullName)
                            Daten.Add(pValue.Name, pValue)
                        End If
                    End If

                    ' The dictionary is sent even when no name matched, so every element with an
                    ' id gets one AddData call here.
                    session.Sink.AddData(Me, plObj.RKVID, Daten)
                End If

                ' A parcel element needs both KG and GNR attributes and a matching DicGrst row;
                ' otherwise nothing further is published for it.
                If plObj.GewerkID = 206 Then
                    'Attribute holen und Grst finden
                    'Der Plan
                    Dim DictAttr = plObj.Attributes
                    If DictAttr IsNot Nothing Then
                        'Prüfen ob die Attribute für die KG und GNR vorhanden sind
                        If DictAttr.ContainsKey("KG") AndAlso DictAttr.ContainsKey("GNR") Then
                            'hole die Grundstücksrows
                            Dim KG As String = DictAttr("KG").Value.ToString
                            Dim GNR As String = DictAttr("GNR").Value.ToString

                            If DicGrst.ContainsKey(KG & "-" & GNR) Then
                                Dim dr = DicGrst(KG & "-" & GNR)
                                DatenGRST = New Dictionary(Of String, PropertyValue)
                                'Property Likgenschaftid und Wirtschaftskörper
                                Dim pvalue As PropertyValue
                                ' LIEGID and Wirtschaftskoerper are passed as raw column values,
                                ' which can be DBNull when the left join found no property row.
                                pvalue = New PropertyValue("LIG_GRST_LIEGID", dr("Liegid"), "LIEGID", "Liegenschaftsinformation", String.Empty, strFullName)
                                DatenGRST.Add(pvalue.Name, pvalue)

                                pvalue = New PropertyValue("LIG_GRST_Wirtschaftskoerper", dr("wirtschaftskoerper"), "Wirtschaftskörper", "Liegenschaftsinformation", String.Empty, strFullName)
                                DatenGRST.Add(pvalue.Name, pvalue)

                                'Abschnittsinformation 
                                Dim AbschnNr As Integer = 1
                                For Each drAbschn As System.Data.DataRow In DTAbschn.Rows
                                    ' Compares the raw column values with the attribute strings
                                    ' through late-bound Object comparison, scanning the whole
                                    ' section table once per parcel element.
                                    If drAbschn("kgnr") = KG AndAlso drAbschn("gstnr") = GNR Then
                                        pvalue = New PropertyValue("LIG_GRST_Abschnitt" & AbschnNr, drAbschn("abschnnr"), "Abschnittnr.", "Abschnitt " & AbschnNr, String.Empty, strFullName)
                                        DatenGRST.Add(pvalue.Name, pvalue)

                                        pvalue = New PropertyValue("LIG_GRST_Flaeche" & AbschnNr, drAbschn("flaeche"), "Fläche", "Abschnitt " & AbschnNr, String.Empty, strFullName)
                                        DatenGRST.Add(pvalue.Name, pvalue)

                                        pvalue = New PropertyValue("LIG_GRST_Vermietet" & AbschnNr, drAbschn("benuetzartbez"), "Art", "Abschnitt " & AbschnNr, String.Empty, strFullName)
                                        DatenGRST.Add(pvalue.Name, pvalue)

                                        pvalue = New PropertyValue("LIG_GRST_Haupt" & AbschnNr, drAbschn("Hauptwidmung"), "Hauptwidmung", "Abschnitt " & AbschnNr, String.Empty, strFullName)
                                        DatenGRST.Add(pvalue.Name, pvalue)

                                        pvalue = New PropertyValue("LIG_GRST_Unter" & AbschnNr, drAbschn("Unterwidmung"), "Unterwidmung", "Abschnitt " & AbschnNr, String.Empty, strFullName)
                                        DatenGRST.Add(pvalue.Name, pvalue)

                                        pvalue = New PropertyValue("LIG_GRST_Anmerkung" & AbschnNr, drAbschn("Anmerkung"), "Anmerkung", "Abschnitt " & AbschnNr, String.Empty, strFullName)
                                        DatenGRST.Add(pvalue.Name, pvalue)

                                        pvalue = New PropertyValue("LIG_GRST_Nutzung" & AbschnNr, drAbschn("Nubez"), "Nutzung", "Abschnitt " & AbschnNr, String.Empty, strFullName)
                                        DatenGRST.Add(pvalue.Name, pvalue)

                                        AbschnNr += 1
                                    End If
                                Next
                                ' Published keyed by plObj.Name rather than RKVID, so it does not
                                ' merge with the name properties sent under the id above.
                                session.Sink.AddData(Me, plObj.Name, DatenGRST)
                            End If
                        End If
                    End If
                End If

            Next
            ' Sent once after all elements, and only if no exception occurred, with
            ' "Eigenschaftenfärbung" and "LIGManData" as its two texts.
            session.Sink.PublishInformation("Eigenschaftenfärbung", "LIGManData", Nothing, Nothing)
        Catch ex As Exception
            ' An error, such as a missing column, ends the run: elements already passed to the
            ' sink remain, and the final notice is not sent.
            TORTERIO.LogHandler.LogError(GetType(LIGDataProvider), "LIGDataProvider", ex)
        End Try

    End Function

    ''' <summary>
    ''' The body is empty, so this returns the Integer default 0 without publishing anything.
    ''' </summary>
    Public Function PublishData(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData
    End Function

    Public Function PublishData(session As PropertyPublishSession, data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData
        Throw New NotImplementedException()
    End Function

    Public Function QueryData(session As PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData
        Throw New NotImplementedException()
    End Function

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
