' Stand-in for the host's data layers (RKVView and its modules): each member runs its own
' parameterised query on stubs/schema.sql's tables and returns the columns its callers read.
Imports System.Data.Common
Imports TORTERIO

Namespace RKVView

  Friend Module LayerSql
    ''' <summary>
    ''' Reads a quoted SQL id list ('A','B') into parameters and returns the condition that the
    ''' column starts with one of the ids.
    ''' </summary>
    Function StartsWithAny(ds As TORTERIODataSource, column As String, quotedIds As String, parameters As List(Of DbParameter)) As String
      Return "(" & String.Join(" OR ", IdParameters(ds, quotedIds, parameters).Select(Function(name) $"{column} LIKE {name} || '%'")) & ")"
    End Function

    ''' <summary>Adds a parameter for each id of a quoted SQL id list and returns their names.</summary>
    Function IdParameters(ds As TORTERIODataSource, quotedIds As String, parameters As List(Of DbParameter)) As List(Of String)
      Dim names As New List(Of String)
      For Each id As String In quotedIds.Split(","c)
        names.Add("@id" & parameters.Count)
        parameters.Add(ds.GetNewParameter(names.Last(), id.Trim().Trim("'"c).Replace("''", "'")))
      Next
      Return names
    End Function
  End Module

  Public Class FMVersionLayer
    Public Enum FMVersionRangesEnum
      Grobbelegung = 1
      Detailbelegung = 2
      Flaechen = 3
      Kosten = 4
      Reinigung = 5
      Parkplatz = 6
    End Enum

    ''' <summary>The versions of one range whose key starts with the prefix.</summary>
    Public Shared Function GetVersionBestandByBerIdAndRKVId(ds As TORTERIODataSource, berId As Integer, rkvIdPrefix As String) As DataTable
      Return ds.RunQuery("SELECT ID, BESTAND, VERSION, NAME FROM T_FM_VERSION WHERE BER_ID = @berId AND RKV_ID LIKE @prefix || '%' ORDER BY ID",
                         New DbParameter() {ds.GetNewParameter("@berId", berId), ds.GetNewParameter("@prefix", rkvIdPrefix)})
    End Function
  End Class

  Public Class FMBelegungLayer
    ''' <summary>The departments of one rough-occupancy version on the floors of the project (key), sorted by RKV_KEY.</summary>
    Public Shared Function GetGBelegInfoPublish(ds As TORTERIODataSource, gesId As String, gVersId As String, key As String) As DataTable
      Dim parameters As New List(Of DbParameter) From {ds.GetNewParameter("@versId", CInt(gVersId)), ds.GetNewParameter("@key", key)}
      Return ds.RunQuery("SELECT g.RKV_KEY, g.NAME_KURZ, g.NAME, g.DIREKTION AS Direktion, v.VERSION, v.NAME AS GVersName, v.ID AS GVersID " &
                         "FROM T_FM_GBELEG g JOIN T_FM_VERSION v ON v.ID = g.VERS_ID WHERE g.VERS_ID = @versId AND g.RKV_KEY LIKE @key || '%' AND " &
                         StartsWithAny(ds, "g.RKV_KEY", gesId, parameters) & " ORDER BY g.RKV_KEY", parameters.ToArray())
    End Function

    ''' <summary>
    ''' The persons of one detail-occupancy version in the floors' rooms, grouped by RAUM_ID. A
    ''' room's free workstations are its workstations less the persons not marked "***".
    ''' </summary>
    Public Shared Function GetDetailBelegInfoPublish(ds As TORTERIODataSource, gesId As String, dVersId As String) As DataTable
      Dim parameters As New List(Of DbParameter) From {ds.GetNewParameter("@versId", CInt(dVersId))}
      Return ds.RunQuery("SELECT b.RAUM_ID, b.NAME, b.FNAM, b.VNAM, b.PKRK, b.BEXAUSM, b.BESCHAEFTIGUNGSART AS beschaeftigungsart, " &
                         "b.ABTEILUNG AS Abteilung, b.ABTEILUNG_LANG AS Abteilung_Lang, b.UABTEILUNG AS UAbteilung, b.DIREKTION AS Direktion, b.DSTNRK AS dstnrk, " &
                         "r.RAUMBUCHNUMMER AS RAUMNR, r.NUTZUNG AS RNAME, ifnull(r.ANZAHL_AP, 0) AS AnzahlAP, " &
                         "max(ifnull(r.ANZAHL_AP, 0) - (SELECT count(*) FROM T_FM_DBELEG p WHERE p.RAUM_ID = b.RAUM_ID AND p.VERS_ID = b.VERS_ID AND p.NAME NOT LIKE '***%'), 0) AS freieAP, " &
                         "v.VERSION AS Version, v.NAME AS DVersName, v.ID AS DVersID " &
                         "FROM T_FM_DBELEG b LEFT JOIN QRR_RAUM r ON r.RKV_ID = b.RAUM_ID JOIN T_FM_VERSION v ON v.ID = b.VERS_ID " &
                         "WHERE b.VERS_ID = @versId AND " & StartsWithAny(ds, "b.RAUM_ID", gesId, parameters) & " ORDER BY b.RAUM_ID, b.ROWID", parameters.ToArray())
    End Function

    ''' <summary>The workstations drawn in CAD per room of the floors.</summary>
    Public Shared Function SelectCadAPCount(ds As TORTERIODataSource, gesId As String) As DataTable
      Dim parameters As New List(Of DbParameter)
      Return ds.RunQuery("SELECT ZU_RAUM_ID, count(*) AS AP_CNT FROM T_CAD_AP WHERE " & StartsWithAny(ds, "ZU_RAUM_ID", gesId, parameters) &
                         " GROUP BY ZU_RAUM_ID ORDER BY ZU_RAUM_ID", parameters.ToArray())
    End Function

    ''' <summary>The persons at desks of one detail-occupancy version in rooms of the buildings and floors.</summary>
    Public Shared Function GetAPPublish(ds As TORTERIODataSource, keys As String, gesId As String, dVersId As String) As DataTable
      Dim parameters As New List(Of DbParameter) From {ds.GetNewParameter("@versId", CInt(dVersId))}
      Return ds.RunQuery("SELECT r.RAUMBUCHNUMMER AS RAUMNR, b.DESK, r.TUERSNR, b.NAME, b.FNAM, b.VNAM, b.FUNKTION, b.ABTEILUNG, b.UABTEILUNG, " &
                         "b.HAUPTNRBEZ AS hauptnrbez, b.KLAPPE AS klappe, b.HANDY AS handy, b.EMAIL AS email, b.BEXAUSM, b.PKRK, " &
                         "v.VERSION AS Version, v.NAME AS DVersName, v.ID AS DVersID, b.AP_RKV_ID AS ap_rkv_id " &
                         "FROM T_FM_DBELEG b LEFT JOIN QRR_RAUM r ON r.RKV_ID = b.RAUM_ID JOIN T_FM_VERSION v ON v.ID = b.VERS_ID " &
                         "WHERE b.DESK IS NOT NULL AND b.VERS_ID = @versId AND " & StartsWithAny(ds, "b.RAUM_ID", keys, parameters) & " AND " &
                         StartsWithAny(ds, "b.RAUM_ID", gesId, parameters) & " ORDER BY r.RAUMBUCHNUMMER, b.DESK, b.ROWID", parameters.ToArray())
    End Function
  End Class

  Public Class FMFlaechenLayer
    ''' <summary>
    ''' The area assignments of a version; the caller puts in @filter (a condition on
    ''' T_FM_BELEGFLAECHE.RKV_ID), @versid and @flnorm (the usage norm).
    ''' </summary>
    Public Shared Function GetSQLPublishAllInfo() As String
      Return "SELECT T_FM_BELEGFLAECHE.RKV_ID, n.FLNUTZ_KAT AS FLNUTZ_KAT_Kombi, n.FLNUTZ_TEXT AS FLNUTZ_TEXT_Kombi, n.FLNUTZ_TEXT, " &
             "n.FLNORM_OG AS flnorm_og, n.FLNORM_UG AS flnorm_ug, T_FM_BELEGFLAECHE.MIETFLAECHE AS mietflaeche, T_FM_BELEGFLAECHE.CHDAT, " &
             "T_FM_BELEGFLAECHE.BAUTEIL AS Bauteil, T_FM_BELEGFLAECHE.VERMIETET_KOMMENTAR AS vermietet_kommentar, " &
             "v.VERSION AS Version, v.NAME AS Name, v.ID AS VersionID, n.FLNUTZKAT_TEXT1, n.FLNUTZKAT_TEXT2, n.FLNUTZKAT_TEXT3, n.FLNUTZKAT_TEXT4, " &
             "n.FLNUTZ_KAT_EB1 AS flnutz_kat_eb1, n.FLNUTZ_KAT_EB2 AS flnutz_kat_eb2, n.FLNUTZ_KAT_EB3 AS flnutz_kat_eb3, n.FLNUTZ_KAT_EB4 AS flnutz_kat_eb4 " &
             "FROM T_FM_BELEGFLAECHE " &
             "LEFT JOIN T_FLNUTZ n ON n.FLNUTZ_ID = T_FM_BELEGFLAECHE.FLNUTZ_ID AND n.FLNORM_ID = @flnorm " &
             "LEFT JOIN T_FM_VERSION v ON v.ID = T_FM_BELEGFLAECHE.VERS_ID " &
             "WHERE @filter AND T_FM_BELEGFLAECHE.VERS_ID = @versid ORDER BY T_FM_BELEGFLAECHE.RKV_ID"
    End Function
  End Class

  Public Class FMKostenLayer
    ''' <summary>
    ''' Merges a room's rows of one cost centre: the first keeps the summed share, the others go.
    ''' </summary>
    Public Shared Sub BereicheZusammenfassen(table As DataTable)
      Dim first As New Dictionary(Of String, DataRow)
      For Each row As DataRow In table.Select()
        Dim key As String = row("RKV_ID").ToString() & "|" & row("KOSTEN_ID").ToString()
        If first.ContainsKey(key) Then
          first(key)("PROZENT") = CDbl(first(key)("PROZENT")) + CDbl(row("PROZENT"))
          table.Rows.Remove(row)
        Else
          first.Add(key, row)
        End If
      Next
    End Sub
  End Class

  Public Class FMReinigungLayer
    ''' <summary>The cleaning assignments of one version on the floors; REINKAT_ID -1 without category.</summary>
    Public Shared Function GetPublishAllInfo(ds As TORTERIODataSource, gesId As String, versId As String) As DataTable
      Dim parameters As New List(Of DbParameter) From {ds.GetNewParameter("@versId", CInt(versId))}
      Return ds.RunQuery("SELECT r.RKV_ID, r.CHDAT, r.CHNAME, r.CHUID, r.CRDAT, r.CRNAME, r.CRUID, ifnull(r.REINKAT_ID, -1) AS REINKAT_ID, " &
                         "k.BEZ AS REINKAT_BEZ, b.BEZ AS REINBER_BEZ, r.RAUM_REIN_INT, r.RAUM_REIN_INT_EINHEIT, r.RAUM_REIN_INTN, r.RAUM_REIN_INTN_EINHEIT, " &
                         "r.RAUM_REIN_INTN_DAUER, r.RAUM_REIN_INTN_DAUEREINHEIT, r.RAUM_REIN_INTN_BESCHREIBUNG, r.RAUM_REIN_AUFSCHLAG, r.RAUM_REIN_Verstellungsgrad, " &
                         "v.ID AS VersionId, v.VERSION AS Version, v.NAME AS Name " &
                         "FROM T_REIN_RAUM r LEFT JOIN T_REIN_KAT k ON k.ID = r.REINKAT_ID LEFT JOIN T_REIN_BER b ON b.ID = k.REINBER_ID " &
                         "LEFT JOIN T_FM_VERSION v ON v.ID = r.VERS_ID WHERE r.VERS_ID = @versId AND " & StartsWithAny(ds, "r.RKV_ID", gesId, parameters) &
                         " ORDER BY r.RKV_ID", parameters.ToArray())
    End Function
  End Class

  Public Class FMParkplatzLayer
    ''' <summary>The users of the parking places of one version and group, sorted by RKV_ID.</summary>
    Public Shared Function GetPublishAllInfo(ds As TORTERIODataSource, gesId As String, versId As Integer) As DataTable
      Dim parameters As New List(Of DbParameter) From {ds.GetNewParameter("@versId", versId)}
      Return ds.RunQuery("SELECT b.RKV_ID, b.IDENT, b.NAME_KURZ, p.PNUM, p.TYPBEZ, b.KENNZ01 AS Kennz01, b.KENNZ02 AS Kennz02, b.KENNZ03 AS Kennz03, " &
                         "v.VERSION AS Version, v.NAME AS VersName, v.ID AS Version_ID " &
                         "FROM T_FM_PARKBELEG b LEFT JOIN QRR_PARKPLATZ p ON p.RKV_ID = b.RKV_ID JOIN T_FM_VERSION v ON v.ID = b.VERS_ID " &
                         "WHERE b.VERS_ID = @versId AND " & StartsWithAny(ds, "b.RKV_ID", gesId, parameters) & " ORDER BY b.RKV_ID, b.ROWID", parameters.ToArray())
    End Function
  End Class

  Public Class FMLiegenschaftsLayer
    ''' <summary>The estates with their trimmed names.</summary>
    Public Shared Function SelectLiegList(ds As TORTERIODataSource, flag As Boolean, filter As Object) As DataTable
      Return ds.RunQuery("SELECT LIEGID AS liegid, trim(NAME) AS name_clean FROM T_LIEGENSCHAFT ORDER BY LIEGID")
    End Function
  End Class

  Public Class FMObjektLayer
    ''' <summary>The objects (buildings) with their trimmed names.</summary>
    Public Shared Function SelectObjektList(ds As TORTERIODataSource, flag1 As Boolean, flag2 As Boolean, filter As String, other As Object) As DataTable
      Return ds.RunQuery("SELECT RKV_ID AS rkv_id, trim(NAME) AS obj_name_clean FROM T_OBJEKT ORDER BY RKV_ID")
    End Function

    ''' <summary>The floors with their names.</summary>
    Public Shared Function SelectGeschossNameList(ds As TORTERIODataSource) As DataTable
      Return ds.RunQuery("SELECT RKV_KEY AS rkv_key, NAME AS name FROM T_GESCHOSS ORDER BY RKV_KEY")
    End Function
  End Class

End Namespace

Namespace RKVView.BLL

  Public Class FMSchluessel
    ''' <summary>The locking system of an estate.</summary>
    Public Shared Function GetSchliessanlage(ds As TORTERIODataSource, keyPrefix As String) As DataTable
      Return ds.RunQuery("SELECT ID AS id, NAME FROM SM_ANLAGE WHERE LIEG_ID = @prefix ORDER BY ID", New DbParameter() {ds.GetNewParameter("@prefix", keyPrefix)})
    End Function

    ''' <summary>
    ''' The cylinders of a locking system whose doors' keys lie between the two prefixes, with
    ''' the doors' inner and outer rooms and the keys (and their holders) that lock them.
    ''' </summary>
    Public Shared Function SelectSchluesselZuRaum(ds As TORTERIODataSource, systemId As Integer, fromRoom As String, toRoom As String, flag As Boolean) As DataTable
      Return ds.RunQuery("SELECT z.TUER_ID AS tuer_id, a.ID AS anlagenid, a.NAME AS anlagenname, t.INNEN AS innen, " &
                         "ri.RAUMBUCHNUMMER AS innenrbnr, ra.RAUMBUCHNUMMER AS aussenrbnr, ri.TUERSNR AS innentrsnr, ra.TUERSNR AS aussentrsnr, ri.NUTZUNG AS innennutzung, ra.NUTZUNG AS aussennutzung, " &
                         "z.SYSTEM AS zylindersystem, z.ZYLINDER_NR AS zylinder_nr, z.NAME AS zyl_name, s.SCHLUESSEL_NR AS schluessel_nr, s.NAME AS schl_name, s.IDENT AS ident " &
                         "FROM SM_ZYLINDER z JOIN SM_ANLAGE a ON a.ID = z.ANLAGEN_ID " &
                         "LEFT JOIN (SELECT RKV_ID, ZU_RAUM_INNEN AS INNEN, ZU_RAUM_AUSSEN AS AUSSEN FROM qrr_tuer UNION ALL SELECT RKV_ID, ZU_RAUM_INNEN, ZU_RAUM_AUSSEN FROM qrr_fenster " &
                         "UNION ALL SELECT RKV_ID, ZU_RAUM_ID, ZU_RAUM_ID FROM QRR_LOCKABLE_ITEMS) t ON t.RKV_ID = z.TUER_ID " &
                         "LEFT JOIN QRR_RAUM ri ON ri.RKV_ID = t.INNEN LEFT JOIN QRR_RAUM ra ON ra.RKV_ID = t.AUSSEN " &
                         "LEFT JOIN SM_SCHLIESST l ON l.ZYLINDER_NR = z.ZYLINDER_NR LEFT JOIN SM_SCHLUESSEL s ON s.SCHLUESSEL_NR = l.SCHLUESSEL_NR " &
                         "WHERE z.ANLAGEN_ID = @systemId AND substr(z.TUER_ID, 1, length(@from)) BETWEEN @from AND @to ORDER BY z.TUER_ID, z.ZYLINDER_NR, s.SCHLUESSEL_NR",
                         New DbParameter() {ds.GetNewParameter("@systemId", systemId), ds.GetNewParameter("@from", fromRoom), ds.GetNewParameter("@to", toRoom)})
    End Function
  End Class

  Public Class FMMiete
    Public Shared Function GetMietArealTypes(ds As TORTERIODataSource) As DataTable
      Return ds.RunQuery("SELECT MIET_TYP_ID, Name FROM T_MIET_TYP ORDER BY MIET_TYP_ID")
    End Function
  End Class

End Namespace

Namespace TORTERIO.BLL

  Public Class FMCommon
    ''' <summary>The date of a 14-character yyyyMMddHHmmss text.</summary>
    Public Shared Function FromX14Date(text As String) As Date
      Return Date.ParseExact(text, "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>The yyyyMMddHHmmss text of the date with its time part zeroed.</summary>
    Public Shared Function ToX14DateNulled(value As Date) As String
      Return value.Date.ToString("yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
    End Function
  End Class

  Public Class FixedGUIDs
    ''' <summary>The assign key of rental-area assignments.</summary>
    Public Shared ReadOnly Property RKVI_Zuweisung_Mietareal As New Guid("5a6e1c2b-7d4f-4e8a-9b3c-0f1d2e3a4b5c")
  End Class

  Public Enum RkvObjectType
    rkvMietflachenmanagementAREAL = 1
    rkvMietflachenmanagementMIETER = 2
  End Enum

End Namespace

Namespace DOX.Framework.Core.ModuleLayers.Best

  Public Class DBlayerBest
    ''' <summary>The persons' links (ID1 ends in the PNR, XID in the role) to the graves in the quoted list.</summary>
    Public Shared Function SelectPersonForGrab(ds As TORTERIODataSource, quotedIds As String) As DataTable
      Dim parameters As New List(Of DbParameter)
      Return ds.RunQuery("SELECT ID1, ID2, XID, DATE_FROM, DATE_TO FROM BEST_LINK WHERE ID2 IN (" & String.Join(",", RKVView.IdParameters(ds, quotedIds, parameters)) & ") ORDER BY ID2, ROWID",
                         parameters.ToArray())
    End Function

    Public Shared Function SelectAllPersonsForPropertyPublish(ds As TORTERIODataSource) As DataTable
      Return ds.RunQuery("SELECT PNR, FNAM, VNAM FROM BEST_PERSON")
    End Function

    Public Shared Function SelectBaumQualitaet(ds As TORTERIODataSource, treeId As String) As String
      Return TreeText(ds, "QUALITAET", treeId)
    End Function

    Public Shared Function SelectBaumart(ds As TORTERIODataSource, treeId As String) As String
      Return TreeText(ds, "BAUMART", treeId)
    End Function

    Private Shared Function TreeText(ds As TORTERIODataSource, column As String, treeId As String) As String
      Dim rows As DataTable = ds.RunQuery($"SELECT {column} FROM BEST_BAUM WHERE BAUM_ID = @treeId", New DbParameter() {ds.GetNewParameter("@treeId", treeId)})
      Return If(rows.Rows.Count > 0, rows.Rows(0)(0).ToString(), String.Empty)
    End Function

    ''' <summary>The text of a two-character place code; an unknown code is its own text.</summary>
    Public Shared Function GetPlatzText(code As String) As String
      Dim texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"LI", "links"}, {"RE", "rechts"}, {"MI", "Mitte"}}
      Return If(texts.ContainsKey(code), texts(code), code)
    End Function
  End Class

End Namespace
