' Publishes rental-area data as properties of rooms identified by RKV ids. PublishAll queries, for
' the session's room ids and system time, the current areal assignments joined with tenant and
' price data, then passes the rows to PublishData. These assignments come directly from
' T_MIET_AREAL_ZUW and from part-area assignments. PublishData first counts assignments per room
' and areal type through GetMultiAssignes and gathers areal and tenant names per room and type. It
' then builds one property dictionary per room and sends it to session.Sink. If an option is set,
' rooms on the current graph document that have no data get a placeholder areal.
Imports TORTERIO.XMLStructure
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports System.ComponentModel
Imports TORTERIO.Mods.RkvInterfaces
Imports TORTERIO.BLL
Imports TORTERIO.DAL
Imports TORTERIO.XMLStructure.Interfaces
Imports System.Drawing.Drawing2D
Imports RKVView.BLL
Imports TORTERIO.BLL.OptionServices
Imports Newtonsoft.Json
Imports TORTERIO.Mods.Themen
Imports TORTERIO.BLL.SymbolMapping
Imports Secure.Interface
Imports DOX.Framework.Core

Public Class MFDataProvider
    Implements IElementsDataProvider


    ''' <summary>
    ''' Category prefix for every property; PublishData appends the areal type name and, for
    ''' part-area rows, the version name.
    ''' </summary>
    Private Const MietflaechenmanagementCategorie As String = "Mietflächenmanagement"

    ''' <summary>
    ''' Returned by ProvidedName as the name this provider publishes under.
    ''' </summary>
    Public Const ProvidedNameConst As String = "Mietflmgmt"

    Public Const PropDisplayNameArealName As String = "Areal"

    ''' <summary>
    ''' Also used as a column name: PublishData reads row("Mieter"), the tenant alias in the
    ''' PublishAll query, so changing this value breaks that lookup.
    ''' </summary>
    Public Const PropDisplayNameMieterName As String = "Mieter"

    Public Sub New()


    End Sub

    Public ReadOnly Property Name As String Implements IElementsDataProvider.Name
        Get
            Return "MFDataProvider"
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

    Friend Sub OnSysDateChanged(ByVal sender As Object, ByVal e As EventArgs)


    End Sub

    ''' <summary>
    ''' Forwards to PublishAll and discards its count.
    ''' </summary>
    Friend Sub PublishAllInternal(ByVal session As PropertyPublishSession)


        PublishAll(session)
    End Sub

    ''' <summary>
    ''' Returns 0 without querying when the session has no room ids, because a Nothing or zero count
    ''' makes the condition false. On an exception it logs and returns 0; otherwise it returns what
    ''' PublishData returns.
    ''' </summary>
    Public Function PublishAll(ByVal session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
        Try
            If session.GesIds?.Count > 0 Then
                ' Areal and tenant assignments are kept only when their DATE_FROM..DATE_TO range
                ' contains this cut time, which is compared as @cutime in the query.
                Dim cutTime As String = FMCommon.ToX14DateNulled(session.Options.SysTime)
                ' Bound to @vuid, which filters the part-area branch of the union and supplies its
                ' version name.
                Dim vuid As Guid = Guid.Empty

                ' Outer select over the union ASG, one row per room, areal and matching tenant or
                ' price combination. A missing tenant shows as "(kein Mieter)" with a null
                ' mieter_id.
                Dim sql As String = "select  distinct ASG.[KEY] AS RKV_ID,Areal.NAME as ArealName, IsNull(Mieter.Name,'(kein Mieter)') As Mieter, mieter.mieter_id, " & vbCrLf
                sql = sql & "PA.Name as PAName, PA.Preis as PAPreis, PA.Preis_Moeglich AS PAPreisMoglich," & vbCrLf
                sql = sql & "PM.Name as PMName, PM.Preis as PMPreis, PM.Preis_Moeglich AS PMPreisMoglich" & vbCrLf
                sql = sql & ",areal.[desc],areal.Bemerkung" & vbCrLf
                ' Summed over every assignment row of the areal, not only the selected rooms, and
                ' 0 when the areal has none.
                sql = sql & ",isnull((select sum(flaechezuweisung) as flsum from T_MIET_AREAL_ZUW azuw where azuw.AREAL_ID = areal.areal_id  group by AREAL_ID ),0) as ArealFlaeche, Areal.MIET_TYP " & vbCrLf
                sql = sql & ",ASG.IsTF, ASG.VersionName, FLDisplayText,FLText,FLKat" & vbCrLf
                sql = sql & ",NUTZUNG,NUMMER,FLAECHE,GEWERK,FLAECHENEINGABE,PROZENTZUW,VERSIONUID" & vbCrLf
                sql = sql & "from (" & vbCrLf
                ' First union branch: direct areal assignments, marked IsTF = 0, with empty
                ' version and part-area text columns. Both branches must keep the same 18 columns
                ' in the same order, because UNION ALL matches them by position.
                sql = sql & "select AREAL_ID,[KEY_NAME],[Status],[KEY], convert(bit,0) IsTF,'' VersionName, ''FLDisplayText, ''FLText, ''FLKat " & vbCrLf
                sql = sql & ", IsNull(QRR.BESTAND_NUTZUNG,'') AS NUTZUNG, IsNull(QRR.BESTAND_TUERSNR,'') + IsNull(qrr.BESTAND_BESCHRIFTUNG,'') AS NUMMER , isnull(QRR.BESTAND_FLAECHE,0) AS FLAECHE" & vbCrLf
                sql = sql & ",t_gewerk.gewerk_untergruppe as GEWERK,round(ASG.flaecheZuweisung,2) as FLAECHENEINGABE,ASG.PROZENT as PROZENTZUW,  null VERSIONUID, null TFUID, null TFAssignUID" & vbCrLf
                sql = sql & "from T_MIET_AREAL_ZUW ASG" & vbCrLf
                sql = sql & "inner JOIN rkv.QRR_RKVI_ITEMS AS QRR ON ASG.[KEY] = QRR.BESTAND_RKV_ID " & vbCrLf
                sql = sql & "left join t_gewerk   on t_gewerk.gewerk_id = ASG.GEWERK_ID" & vbCrLf
                sql = sql & "union all " & vbCrLf
                ' Second union branch: part-area assignments, marked IsTF = 1. Its Status is NULL,
                ' so the later "Status is null" filter never removes these rows.
                sql = sql & "select ID2 AREAL_ID,'RKV' [KEY_NAME],NULL [Status], qrri.rkv_id [KEY], convert(bit,1) IsTF, (select top 1 Name from torterio_dox.pidx where uid = @vuid) VersionName,(n.FLNUTZ_TEXT + ' (' + n.FLNUTZ_KAT +')') FLDisplayText, n.FLNUTZ_TEXT FLText, n.FLNUTZ_KAT FLKat" & vbCrLf
                sql = sql & ",IsNull(qrri.NUTZUNG,'') AS NUTZUNG, " & vbCrLf
                sql = sql & "IsNull(qrri.TUERSNR,'') + IsNull(qrri.BESCHRIFTUNG,'') AS NUMMER ," & vbCrLf
                sql = sql & "isnull(qrri.FLAECHE,0) AS FLAECHE," & vbCrLf
                sql = sql & "g.gewerk_untergruppe GEWERK, isnull(qrri.FLAECHE,0) FLAECHENEINGABE, rav.WERT PROZENTZUW, ra.VERSIONUID, ra.TFUID TFUID, ra.UID TFAssignUID" & vbCrLf
                sql = sql & "from [TORTERIO_dox].[OT_RKVI_ASSIGN] ra" & vbCrLf
                sql = sql & "inner join TORTERIO_dox.QRR_TEILFLAECHEN_ITEMS qrri on ra.TFUID = qrri.UID and qrri.VERSION_UID = @vuid" & vbCrLf
                sql = sql & "left join t_gewerk g on g.gewerk_id = qrri.GEWERK_ID" & vbCrLf
                ' Usage text and category are matched case-insensitively on both the usage id and
                ' the norm id.
                sql = sql & "left join T_FLNUTZ n on lower(qrri.FL_NUTZ_ID) = lower(n.FLNUTZ_ID) and lower(qrri.FL_NUTZ_NORMID) = lower(n.FLNORM_ID)" & vbCrLf
                sql = sql & "left join [TORTERIO_dox].[OT_RKVI_ASSIGN_VALUES_MietProz] rav on ra.UID = rav.ASSIGN_UID " & vbCrLf
                ' Only assignments with this fixed assign key count as areal assignments.
                sql = sql & $"where ra.assignkey = '{FixedGUIDs.RKVI_Zuweisung_Mietareal}' " & vbCrLf
                sql = sql & ")AS ASG" & vbCrLf
                sql = sql & "inner join T_MIET_AREAL AS Areal on ASG.AREAL_ID = Areal.AREAL_ID " & vbCrLf
                ' A left join, so an areal with no tenant valid at the cut time still yields a
                ' row, with null tenant columns.
                sql = sql & "left join T_MIET_MIETER_ZUW as MieterAsg on  ASG.AREAL_ID = MieterAsg.AREAL_Id AND (MieterAsg.DATE_TO >= @cutime AND MieterAsg.DATE_FROM <= @cutime)" & vbCrLf
                sql = sql & "left join T_MIET_MIETER as Mieter on MieterAsg.MIETER_ID=Mieter.MIETER_ID" & vbCrLf
                ' Price assignments are told apart by TYP: areal prices here, tenant prices two
                ' joins below.
                sql = sql & "left join T_MIET_PREIS_ZUW AS PZA ON ASG.AREAL_ID=PZA.ID1 AND " & RkvObjectType.rkvMietflachenmanagementAREAL & "=PZA.TYP" & vbCrLf
                sql = sql & "left join T_MIET_PREISE AS PA ON PZA.PREIS_ID=PA.PREIS_ID" & vbCrLf
                sql = sql & "left join T_MIET_PREIS_ZUW AS PZM ON Mieter.MIETER_ID=PZM.ID1 AND " & RkvObjectType.rkvMietflachenmanagementMIETER & "=PZM.TYP" & vbCrLf
                sql = sql & "left join T_MIET_PREISE AS PM ON PZM.PREIS_ID=PM.PREIS_ID" & vbCrLf
                ' Only the first 14 characters of the room key are compared. The list from
                ' session.GesIDsStr(True) quotes each id and is placed into the SQL text as is.
                sql = sql & "where LEFT(ASG.[KEY],14) in (" & session.GesIDsStr(True) & ") AND ASG.KEY_NAME='RKV'" & vbCrLf
                sql = sql & "AND (Areal.DATE_TO >= @cutime AND Areal.DATE_FROM <= @cutime)" & vbCrLf
                sql = sql & "and ASG.Status is null" & vbCrLf
                ' Sorted by room, then areal type, so rows for one room arrive together and in
                ' type order.
                sql = sql & "order by RKV_ID, MIET_TYP" & vbCrLf

                ' Only the cut time and version are sent as parameters; the id list and the assign
                ' key are part of the SQL text.
                Dim dt As DataTable = session.DS.RunQuery(sql, New Common.DbParameter() {session.DS.GetNewParameter("@cutime", cutTime), session.DS.GetNewParameter("@vuid", vuid)})

                ' dt.Select() with no filter returns all rows as a DataRow array, which satisfies
                ' the IList parameter.
                Return PublishData(session, dt.Select())
            End If
        Catch ex As Exception
            TORTERIO.LogHandler.LogError(GetType(MFDataProvider), "Fehler beim publizieren der Daten MietDataProvider.", ex)
        End Try
    End Function

    Public Function PublishData(ByVal session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData

    End Function

    ''' <summary>
    ''' Counts assignment rows per key "rkv_id_MIET_TYP" for the given ids. For example, rows
    ''' (R1,1), (R1,1), (R1,2) give {"R1_1": 2, "R1_2": 1}, and PublishData treats a count above 1
    ''' as a multiple assignment.
    ''' </summary>
    Private Function GetMultiAssignes(ds As TORTERIODataSource, gesIds As String, VersionUid As Guid) As Dictionary(Of String, Integer)

        Dim Ret As New Dictionary(Of String, Integer)

        Dim sqlMultiAssigne As String = ""
        sqlMultiAssigne = sqlMultiAssigne & "select ASG.[key] as rkv_id, MIET_TYP" & vbCrLf
        sqlMultiAssigne = sqlMultiAssigne & "from (" & vbCrLf
        sqlMultiAssigne = sqlMultiAssigne & "select AREAL_ID,[KEY_NAME],[Status],[KEY], convert(bit,0) IsTF from T_MIET_AREAL_ZUW" & vbCrLf
        sqlMultiAssigne = sqlMultiAssigne & "union all " & vbCrLf
        ' Part-area rows are taken from the hierarchy below the version: any pidx entry whose HID
        ' starts with the HID of the @vuid entry.
        sqlMultiAssigne = sqlMultiAssigne & "select ID2 AREAL_ID,'RKV' [KEY_NAME],NULL [Status], p.rkv_id [KEY], convert(bit,1) IsTF" & vbCrLf
        sqlMultiAssigne = sqlMultiAssigne & "from [TORTERIO_dox].[OT_RKVI_ASSIGN] ra" & vbCrLf
        sqlMultiAssigne = sqlMultiAssigne & "inner join torterio_dox.pidx p on ra.tfuid = p.uid and p.HID like (select HID + '%' from torterio_dox.pidx where UID = @vuid)" & vbCrLf
        sqlMultiAssigne = sqlMultiAssigne & $"where ra.assignkey = '{FixedGUIDs.RKVI_Zuweisung_Mietareal}' " & vbCrLf
        sqlMultiAssigne = sqlMultiAssigne & ")AS ASG" & vbCrLf
        ' A left join without the areal date check used in PublishAll. An areal outside the cut
        ' time still counts, and a missing areal yields a key ending in "_".
        sqlMultiAssigne = sqlMultiAssigne & "left join T_MIET_AREAL areal on ASG.AREAL_ID = areal.AREAL_ID" & vbCrLf
        sqlMultiAssigne = sqlMultiAssigne & "where LEFT(ASG.[KEY],14) in (" & gesIds & ") AND ASG.KEY_NAME='RKV'" & vbCrLf
        sqlMultiAssigne = sqlMultiAssigne & "and ASG.Status is null" & vbCrLf


        Dim dt = ds.RunQuery(sqlMultiAssigne, New Common.DbParameter() {ds.GetNewParameter("@vuid", VersionUid)})

        For Each rw As DataRow In dt.Rows
            Dim key = rw("rkv_id").ToString + "_" + rw("MIET_TYP").ToString
            If Ret.ContainsKey(key) Then
                Ret(key) += 1
            Else
                Ret.Add(key, 1)
            End If
        Next

        Return Ret
    End Function

    ''' <summary>
    ''' Turns the rows from PublishAll into per-room properties, sends them to the sink, and ends
    ''' with a PublishInformation call. The function has no Return statement, so it yields 0,
    ''' including after an exception is shown.
    ''' </summary>
    Public Function PublishData(ByVal session As PropertyPublishSession, ByVal data As IList) As Integer Implements IElementsDataProvider.PublishData
        Try

            ' Passed to GetMultiAssignes as the version whose hierarchy is counted.
            Dim vuid As Guid = Guid.Empty

            'Multiassignes checken
            Dim dicArealeByRkv As New Dictionary(Of String, String)
            ' Maps "rkv_id_MIET_TYP" to tenant names joined by "#". MieterIdsByRkv prevents the
            ' same tenant id from being entered twice for a key.
            Dim dicMieterByRkv As New Dictionary(Of String, String)
            Dim MieterIdsByRkv As New List(Of String)
            Dim ArealNamesByRkv As New List(Of String)
            ' Room ids that received data. Graph rooms outside this set are candidates for the
            ' empty-areal placeholder.
            Dim listOfRkv As New HashSet(Of String)

            Dim multiAssigns = GetMultiAssignes(session.DS, session.GesIDsStr(True), vuid)

            ' Shown instead of description, remark and prices when a room has several areals of
            ' one type.
            Dim notAnzeigen = "keine Anzeige - Mehrfachzuweisung"
            'Mietarealtypes holen
            Dim MietArealTypesDict As New Dictionary(Of Integer, String)
            Dim dtMietArealTypes = FMMiete.GetMietArealTypes(session.DS)
            If dtMietArealTypes?.Rows.Count > 0 Then
                For Each t In dtMietArealTypes.Rows
                    ' Maps type id to display name. A duplicate MIET_TYP_ID would make Add throw,
                    ' which ends the whole publish in the Catch block.
                    MietArealTypesDict.Add(t("MIET_TYP_ID"), t("Name").ToString)
                Next
            End If


            ' First pass: collects every distinct areal name and tenant per room and type before
            ' any property is built, so the first row of a group can show the full lists.
            For Each row As DataRow In data
                Dim key As String = row("rkv_id").ToString + "_" + row("MIET_TYP").ToString
                If dicArealeByRkv.ContainsKey(key) Then
                    If Not ArealNamesByRkv.Contains(row("Arealname") & "-" & key) Then
                        ArealNamesByRkv.Add(row("arealname").ToString + "-" + key)
                        ' New names are prepended. For example, areal A then B for key "R1_1"
                        ' gives "B#A".
                        dicArealeByRkv(key) = row("arealname").ToString & "#" & dicArealeByRkv(key)
                    End If
                Else
                    dicArealeByRkv.Add(key, row("arealname").ToString)
                    ArealNamesByRkv.Add(row("arealname").ToString + "-" + key)
                End If
                If dicMieterByRkv.ContainsKey(key) Then
                    ' Tenants are told apart by id, so two tenants with the same name are both
                    ' listed.
                    If Not MieterIdsByRkv.Contains(row("mieter_id") & "-" & key) Then
                        MieterIdsByRkv.Add(row("mieter_id") & "-" & key)
                        dicMieterByRkv(key) = row(PropDisplayNameMieterName).ToString() & "#" & dicMieterByRkv(key)
                    End If
                Else
                    dicMieterByRkv.Add(key, row(PropDisplayNameMieterName).ToString())
                    ' A missing tenant enters its "(kein Mieter)" name once, recorded under an
                    ' empty id.
                    MieterIdsByRkv.Add(row("mieter_id") & "-" & key)
                End If

            Next

            'project all Void data to a strong typed, enumerable list
            Dim allData = From row As DataRow In data Group By RKV_ID = row("RKV_ID") Into rows = Group

            ' Second pass: one property dictionary per room id, sent to the sink at the end of the
            ' group.
            For Each dataRKV In allData

                Dim props As New Dictionary(Of String, PropertyValue)
                If Not listOfRkv.Contains(dataRKV.RKV_ID) Then
                    listOfRkv.Add(dataRKV.RKV_ID)
                End If

                For Each row As DataRow In dataRKV.rows

                    ' A MIET_TYP that is missing from the type table throws KeyNotFoundException
                    ' here, and the Catch block ends the publish.
                    Dim t = MietArealTypesDict(row("MIET_TYP"))
                    Dim proppref = $"{MietflaechenmanagementCategorie}-{t}"

                    ' The key is always present, because GetMultiAssignes reads the same rooms. An
                    ' absent key would throw.
                    Dim Multi = multiAssigns(row("rkv_id") + "_" + row("MIET_TYP").ToString) > 1

                    ' Keeps property names unique per type and version. For example, type 3 gives
                    ' "MFAreal-3", and a part-area row of version g gives "MFAreal-3-g", in
                    ' category "Mietflächenmanagement-<type name>-<version name>".
                    Dim tsuffix As String = "-" + row("MIET_TYP").ToString

                    If row("VERSIONUID") IsNot Nothing AndAlso Not IsDBNull(row("VERSIONUID")) AndAlso CType(row("VERSIONUID"), Guid) <> Guid.Empty Then
                        tsuffix += "-" + row("VERSIONUID").ToString
                        proppref += "-" + row("VersionName").ToString
                    End If
                    ' A further row of the same type and version only adds to the name lists
                    ' above; the room's properties come from its first row.
                    If props.ContainsKey("MFAreal" + tsuffix) Then Continue For

                    Dim pv As PropertyValue

                    'Areal Eigenschaft
                    pv = New PropertyValue("MFAreal" + tsuffix, dicArealeByRkv(row("rkv_id") + "_" + row("MIET_TYP").ToString()), PropDisplayNameArealName, proppref, "", GetType(String).FullName)
                    props.Add(pv.Name, pv)
                    ' FormatNumber rounds to two decimals before the unit is added, e.g. 12.345
                    ' becomes "12.35m²" in a culture that uses a decimal point.
                    pv = New PropertyValue("MFArealFlaeche" + tsuffix, String.Concat(FormatNumber(row("arealflaeche").ToString(), 2), "m²"), "Arealfläche", proppref, "", GetType(String).FullName)
                    props.Add(pv.Name, pv)

                    'Mieter
                    pv = New PropertyValue("MFMieter" + tsuffix, dicMieterByRkv(row("rkv_id").ToString + "_" + row("MIET_TYP").ToString), PropDisplayNameMieterName, proppref, "", GetType(String).FullName)
                    props.Add(pv.Name, pv)
                    ' Splits the collected tenant list. Empty pieces are dropped, so a tenant name
                    ' that itself contains "#" would appear as several entries.
                    Dim mlist() = dicMieterByRkv(row("rkv_id").ToString + "_" + row("MIET_TYP").ToString).Split("#".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                    Dim c = 1
                    ' Numbered tenant properties are added only with two or more tenants. Because
                    ' tsuffix starts with "-", the names look like "MFMieter1--3".
                    If mlist.Count > 1 Then
                        For Each mie In mlist
                            pv = New PropertyValue("MFMieter" + c.ToString + "-" + tsuffix, mie, "Mieter " + c.ToString, proppref, "", GetType(String).FullName)
                            props.Add(pv.Name, pv)
                            c += 1
                        Next
                    End If


                    ' Version, usage, number, area text, category and area exist only for
                    ' part-area rows that carry a version.
                    If row("VERSIONUID") IsNot Nothing AndAlso Not IsDBNull(row("VERSIONUID")) AndAlso CType(row("VERSIONUID"), Guid) <> Guid.Empty Then

                        pv = New PropertyValue("MFVersion" + tsuffix, row("VersionName").ToString, "Version", proppref, "", GetType(String).FullName)
                        props.Add(pv.Name, pv)
                        'Nutzung
                        pv = New PropertyValue("MFNutz" + tsuffix, row("NUTZUNG").ToString, "Nutzung", proppref, "", GetType(String).FullName)
                        props.Add(pv.Name, pv)
                        'Nummer
                        pv = New PropertyValue("MFNr" + tsuffix, row("NUMMER").ToString, "Nummer", proppref, "", GetType(String).FullName)
                        props.Add(pv.Name, pv)
                        'FlzText
                        pv = New PropertyValue("MFFLz" + tsuffix, row("FLText").ToString, "Flächenzuweisung", proppref, "", GetType(String).FullName)
                        props.Add(pv.Name, pv)
                        'FLKat
                        pv = New PropertyValue("MFFLKat" + tsuffix, row("FLKat").ToString, "Flächenkategorie", proppref, "", GetType(String).FullName)
                        props.Add(pv.Name, pv)
                        'Flaeche
                        pv = New PropertyValue("MFFl" + tsuffix, row("FLAECHE").ToString, "Fläche (m²)", proppref, "", GetType(String).FullName)
                        props.Add(pv.Name, pv)

                    End If

                    'Prozent
                    pv = New PropertyValue("MFProz" + tsuffix, row("PROZENTZUW").ToString, "Prozent", proppref, "", GetType(String).FullName)
                    props.Add(pv.Name, pv)
                    'FlaecheEingabe
                    pv = New PropertyValue("MFFlE" + tsuffix, row("FLAECHENEINGABE").ToString, "Fläche Eingabe11", proppref, "", GetType(String).FullName)
                    props.Add(pv.Name, pv)


                    ' For multiple assignments, description, remark and the price fields show the
                    ' notice text; areal name, area and tenant are still published.
                    pv = New PropertyValue("MFDESC" + tsuffix, If(Multi, notAnzeigen, row("DESC").ToString), "Beschreibung", proppref, "", GetType(String).FullName)
                    props.Add(pv.Name, pv)
                    'Bemerkung
                    pv = New PropertyValue("MFBemerkung" + tsuffix, If(Multi, notAnzeigen, row("Bemerkung").ToString), "Bemerkung", proppref, "", GetType(String).FullName)
                    props.Add(pv.Name, pv)
                    ' A null price name converts to an empty string, so a price group is added
                    ' only when a price is linked.
                    If row("PAName").ToString <> String.Empty Then
                        'Preis PA
                        pv = New PropertyValue("MFPAName" + tsuffix, If(Multi, notAnzeigen, row("PAName").ToString), "Preis zu Areal", proppref, "", GetType(String).FullName)
                        props.Add(pv.Name, pv)
                        pv = New PropertyValue("MFPAPreis" + tsuffix, If(Multi, notAnzeigen, row("PAPreis").ToString), "Preis zu Areal Preis", proppref, "", GetType(String).FullName)
                        props.Add(pv.Name, pv)
                        pv = New PropertyValue("MFPAPreisMoeglich" + tsuffix, If(Multi, notAnzeigen, row("PAPreisMoglich").ToString), "Preis zu Areal Möglicher Preis", proppref, "", GetType(String).FullName)
                        props.Add(pv.Name, pv)
                    End If
                    If row("PMName").ToString <> String.Empty Then
                        'Preis PM
                        pv = New PropertyValue("MFPMName" + tsuffix, If(Multi, notAnzeigen, row("PMName").ToString), "Preis zu Mieter", proppref, "", GetType(String).FullName)
                        props.Add(pv.Name, pv)
                        pv = New PropertyValue("MFPMPreis" + tsuffix, If(Multi, notAnzeigen, row("PMPreis").ToString), "Preis zu Mieter Preis", proppref, "", GetType(String).FullName)
                        props.Add(pv.Name, pv)
                        pv = New PropertyValue("MFPMPreisMoeglich" + tsuffix, If(Multi, notAnzeigen, row("PMPreisMoglich").ToString), "Preis zu Mieter Möglicher Preis", proppref, "", GetType(String).FullName)
                        props.Add(pv.Name, pv)
                    End If

                Next

                ' Sends all property groups of this room, one per type and version, in one call.
                session.Sink.AddData(Me, dataRKV.RKV_ID, props)
            Next


            ' Runs only when a current XML document with a graph is open.
            If XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc IsNot Nothing Then

                For Each gra As ISHGBase In XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                    ' A Nothing id converts to Nothing, which equals String.Empty in this
                    ' comparison, so objects without an id are skipped.
                    If gra.RKVId?.ToString <> String.Empty Then
                        If Not listOfRkv.Contains(gra.RKVId?.ToString) Then

                            Dim props As New Dictionary(Of String, PropertyValue)
                            ' The option defaults to False; only then are unmatched rooms left
                            ' without any property from this provider.
                            If PropertyService.Get(Of Boolean)("RKVView.Mietflmgmt.ExportEmptyAreal", False) Then

                                ' The placeholder has no type suffix and uses the bare category.
                                Dim pv As New PropertyValue("MFAreal", $"(kein Areal)", PropDisplayNameArealName, MietflaechenmanagementCategorie, "", GetType(String).FullName)
                                props.Add(pv.Name, pv)
                                session.Sink.AddData(Me, gra.RKVId, props)
                            End If
                        End If
                    End If
                Next


            End If


            ' Sent once after all rooms, even when no rows were published.
            session.Sink.PublishInformation("Eigenschaftenfärbung", "MFMan", Nothing, Nothing)
        Catch ex As Exception
            ' Shows the error to the user with the exception message, while PublishAll only logs
            ' its own errors.
            LogHandler.ShowError(GetType(MFDataProvider), "Fehler " & vbCrLf & ex.Message, ex)
        End Try


    End Function

    ''' <summary>
    ''' Always Nothing, matching SupportsQuery returning False.
    ''' </summary>
    Public Function QueryData(ByVal session As PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData
        Return Nothing
    End Function

    ''' <summary>
    ''' False: this provider does not support publishing from externally supplied data.
    ''' </summary>
    Public ReadOnly Property SupportsPublishDataByData As Boolean Implements IElementsDataProvider.SupportsPublishDataByData
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True: data is published for the rooms of a document.
    ''' </summary>
    Public ReadOnly Property SupportsPublishDataByDoc As Boolean Implements IElementsDataProvider.SupportsPublishDataByDoc
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' True: PublishAll is the path that queries the database and feeds PublishData.
    ''' </summary>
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

    ''' <summary>
    ''' True: publishing all data for a project's ids is supported.
    ''' </summary>
    Public ReadOnly Property SupportsPulishAllProjectID As Boolean Implements IElementsDataProvider.SupportsPulishAllProjectID
        Get
            Return True

        End Get
    End Property



End Class
