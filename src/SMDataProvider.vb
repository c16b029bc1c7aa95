Imports RKVView.BLL
''' <summary>
''' Collects key-management data (cylinders, keys, people, room numbers) per door, window or
''' lockable element and hands each element's property dictionary to session.Sink.AddData under that
''' element's ID. PublishAll reaches PublishIntern, then PublishAllInfo, which runs PublishInfo and
''' then PublishInfoRaum.
''' </summary>
Public Class SMDataProvider
Implements IElementsDataProvider

   ''' <summary>
   ''' ProvidedName returns this value.
   ''' </summary>
   Public Const ProvidedNameConst As String = "Schluessel"
Public Const ProvidedNameSAAusgabeRueckgabe AS STRING ="SchluesselmanagementSAAusRueckgabe"
Public Const ProvidedNameZylSchlnrAendern AS STRING ="SchluesselmanagementZylSchlAendern"
Public Const ProvidedNameSchluesselAnzahlAendern AS STRING ="SchluesselmanagementSchluesselAnzahlAendern"

'Variablen
Private m_ZylNameDesc As String = "Zylinderbeschreibung"
''' <summary>
''' Display name for both the numbered Zylindernr properties and the "Zylindername" placeholder that
''' is added when nothing was found.
''' </summary>
Private m_ZylName As String = "Zylindernummer"
Private m_ZylTuerDesc As String = "Zylindernummer die der Tür zugewiesen ist"
''' <summary>
''' Base category. PublishInfo and PublishInfoRaum append "_Anlagenname_" and the row's anlagenname,
''' so a plant named X gives the category "Schlüsselmanagement_Anlagenname_X".
''' </summary>
Private m_SMCategory As String = "Schlüsselmanagement"

Private m_PersDisplayName As String = "Person"
Private m_PersDesc As String = "Person die die Tür sperren kann"

Private m_KeyNameDesc As String = "Schlüsselbeschreibung"
Private m_KeyName As String = "Schlüsselnummer"
Private m_KeyTuerDesc As String = "Schlüssel mit der man die Tür sperren kann"


'Const
Public Const p_DataType As String = "System.String"

''' <summary>
''' Fixed identifier of this provider.
''' </summary>
Public ReadOnly Property Name() As String Implements IElementsDataProvider.Name
	Get
		Return "SMDataProvider"
	End Get
End Property
Public ReadOnly Property ProvidedName() As String Implements IElementsDataProvider.ProvidedName
	Get
           Return ProvidedNameConst
	End Get
End Property
   ''' <summary>
   ''' ProvidedName2 and ProvidedName3 both return an empty string, so ProvidedName is the only name
   ''' this provider reports.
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

   Public Function PublishData(ByVal session As PropertyPublishSession, ByVal data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData

End Function

Public Function PublishData(ByVal session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData

   End Function

   ''' <summary>
   ''' Runs PublishIntern and shows any exception through LogHandler.ShowError instead of passing it
   ''' on. The function has no Return, so it yields the Integer default 0.
   ''' </summary>
   Public Function PublishAll(ByVal session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
       Try
		PublishIntern(session)
       Catch ex As Exception
           LogHandler.ShowError(GetType(SMDataProvider), "Fehler in PublishAll " & vbNewLine & ex.Message, ex)
       End Try

   End Function
   ''' <summary>
   ''' Uses only the first entry of session.GesIds. Its first six characters select the plant table,
   ''' and the first row's id becomes the plant ID. An ID shorter than six characters makes
   ''' Substring throw, and PublishAll catches that.
   ''' </summary>
   Public Sub PublishIntern(ByVal session As PropertyPublishSession)
       If session.GesIds.Count > 0 Then
		Dim DT As DataTable = FMSchluessel.GetSchliessanlage(session.DS, session.GesIds(0).Substring(0, 6))
           If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
               ' The limit is read with a default of 0. PublishInfo and PublishInfoRaum only
               ' enforce it when it is greater than 0, so 0 means no limit.
               PublishAllInfo(CInt(DT.Rows(0)("id")), TORTERIO.PropertyService.Get(Of Integer)("RKVView.Schluesselmanagement.PublishMaxAnzahl", 0), session)
           End If
       End If
   End Sub
   ''' <summary>
   ''' Skips the plant lookup and the property-service read; the caller supplies the plant ID and
   ''' the row limit directly.
   ''' </summary>
   Public Sub PublishIntern(ByVal SAId As Integer, ByVal PublishMaxAnzahl As Integer, ByVal session As PropertyPublishSession)
           PublishAllInfo(SAId, PublishMaxAnzahl, session)
   End Sub


   ''' <summary>
   ''' Erstellt die AllInfo für einen Raum
   ''' </summary>
   ''' <param name="dt"></param>
   ''' <param name="TuerIDs">String mit den RaumIDs die Publiziert werden sollen</param>
   ''' <param name="PublishMaxAnzahl">Maximale Anzahl an Eigenschaften die gesetzt werden sollen</param>
   ''' <param name="session"></param>
   Public Sub PublishInfo(ByVal dt As DataTable, ByVal TuerIDs As String, ByVal PublishMaxAnzahl As Integer, ByVal session As PropertyPublishSession)
	' Works in two modes. If dt has rows, it builds one property set per door from consecutive
	' rows. If dt is empty and TuerIDs is set, it loads room data for those IDs. In both modes it
	' then gives SMZylZugew "Nein" to every element that got no room data.
	Try
		Dim InnenID As String = TuerIDs
		Dim TuerID As String = ""
		' Holds the current door's properties. It is flushed to the sink whenever tuer_id changes
		' and once more after the loop.
		Dim DicValues As Dictionary(Of String, PropertyValue) = New Dictionary(Of String, PropertyValue)
		' Counts the rows processed so far, for the PublishMaxAnzahl limit.
		Dim ZaehlerAnzahlExd As Integer = 0
		Dim pv As PropertyValue
		' zi numbers the cylinder and key properties on each row, and pi numbers the persons. Both
		' restart at 1 for every new door.
		Dim zi As Integer = 1
           Dim pi As Integer = 1
           ' Cylinder numbers already published for the current door, each followed by ", ", for
           ' example "12, 123, ".
           Dim lastZylinderNr As String = ""
		' Key numbers already published for the current cylinder. It is cleared when a new
		' cylinder starts.
		Dim dicSchl As New Dictionary(Of String, String)
		Dim lastinnenid As String = ""
           Dim propertycat As String = ""
           Dim versperrbareGewerke As List(Of Integer) = ReturnVersperrbareList()
           ' Door IDs that already received room data and SMZylZugew "Ja". It is never reset
           ' within a run, and the final "Nein" pass checks it.
           Dim dicExd As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
           propertycat = m_SMCategory

           If dt.Rows.Count > 0 Then
			For Each DR As DataRow In dt.Rows
				ZaehlerAnzahlExd = ZaehlerAnzahlExd + 1
				' Example with PublishMaxAnzahl = 3: rows 1 to 3 are processed, and on row 4
				' SMMaxCountExceeded is added to the current door's dictionary and the loop ends.
				' That door's dictionary is still published by the AddData call after the loop.
				If PublishMaxAnzahl > 0 AndAlso ZaehlerAnzahlExd > PublishMaxAnzahl Then
                       pv = New PropertyValue("SMMaxCountExceeded", "max. Eigenschaftsanzahl (" & PublishMaxAnzahl.ToString & ") überschritten.", "max. Zuwesiung", propertycat, "", p_DataType)
                       DicValues.Add(pv.Name, pv)
                       Exit For
                   End If
				InnenID = DR("tuer_id").ToString & "-" & DR("anlagenid")
                   TuerID = DR("tuer_id")
                   propertycat = m_SMCategory & "_Anlagenname_" & DR("anlagenname").ToString
                   ' The first row skips the flush because lastinnenid is still empty. Only
                   ' consecutive rows with the same tuer_id are grouped, so rows for one door that
                   ' are not adjacent are sent as separate dictionaries under the same ID.
                   If lastinnenid <> DR("tuer_id").ToString And lastinnenid <> "" Then
                       session.Sink.AddData(Me, lastinnenid, DicValues)
                       DicValues = New Dictionary(Of String, PropertyValue)
                       lastZylinderNr = ""
                       dicSchl.Clear()
                       zi = 1
                       pi = 1
                   End If
                   ' Room data and the "Ja" flag are added once per tuer_id for the whole run,
                   ' because dicExd keeps its entries across door changes.
                   If Not dicExd.ContainsKey(TuerID) Then
                       dicExd.Add(TuerID, 0)
                       ' DBNull.ToString gives an empty string, so each room property is only
                       ' added when its column holds a value.
                       If DR("innenrbnr").ToString <> String.Empty Then
                           pv = New PropertyValue("RBNR_I", IIf(IsDBNull(DR("innenrbnr")), "keine Zuweisung", DR("innenrbnr")), "RBNR", "Schlüsselrauminformation (INNEN)", "RBNR", p_DataType)
                           DicValues.Add(pv.Name, pv)
                       End If
                       If DR("aussenrbnr").ToString <> String.Empty Then
                           pv = New PropertyValue("RBNR_A", IIf(IsDBNull(DR("aussenrbnr")), "keine Zuweisung", DR("aussenrbnr")), "RBNR", "Schlüsselrauminformation (AUSSEN)", "RBNR", p_DataType)
                           DicValues.Add(pv.Name, pv)
                       End If
                       If DR("innentrsnr").ToString <> String.Empty Then
                           pv = New PropertyValue("TUERSNR_I", IIf(IsDBNull(DR("innentrsnr")), "keine Zuweisung", DR("innentrsnr")), "Türschildnr.", "Schlüsselrauminformation (INNEN)", "Türschildnr.", p_DataType)
                           DicValues.Add(pv.Name, pv)
                       End If
                       If DR("aussentrsnr").ToString <> String.Empty Then
                           pv = New PropertyValue("TUERSNR_A", IIf(IsDBNull(DR("aussentrsnr")), "keine Zuweisung", DR("aussentrsnr")), "Türschildnr.", "Schlüsselrauminformation (AUSSEN)", "Türschildnr.", p_DataType)
                           DicValues.Add(pv.Name, pv)
                       End If
                       If DR("innennutzung").ToString <> String.Empty Then
                           pv = New PropertyValue("NUTZUNG_I", IIf(IsDBNull(DR("innennutzung")), "keine Zuweisung", DR("innennutzung")), "Nutzung", "Schlüsselrauminformation (INNEN)", "Nutzung", p_DataType)
                           DicValues.Add(pv.Name, pv)
                       End If
                       If DR("aussennutzung").ToString <> String.Empty Then
                           pv = New PropertyValue("NUTZUNG_A", IIf(IsDBNull(DR("aussennutzung")), "keine Zuweisung", DR("aussennutzung")), "Nutzung", "Schlüsselrauminformation (AUSSEN)", "Nutzung", p_DataType)
                           DicValues.Add(pv.Name, pv)
                       End If
                       If DR("zylindersystem").ToString <> String.Empty Then
                           pv = New PropertyValue("SMZylSystem", DR("zylindersystem"), "Zylindersystem", propertycat, "", p_DataType)
                           ' The guard stops a second SMZylZugew or SMZylSystem for the same door
                           ' from making Add throw.
                           If Not DicValues.ContainsKey(pv.Name) Then
                               DicValues.Add(pv.Name, pv)
                           End If
                       End If
                       pv = New PropertyValue("SMZylZugew", "Ja", "Zylinder zugewiesen", propertycat, "", p_DataType)
                       If Not DicValues.ContainsKey(pv.Name) Then
                           DicValues.Add(pv.Name, pv)
                       End If
                   End If
                   ' Both sides are wrapped in ", " so a number cannot match part of another. With
                   ' the list "12, 123, " and row number "23", the search for ", 23, " in ", 12,
                   ' 123, " fails, so 23 is treated as a new cylinder.
                   If (", " & lastZylinderNr).Contains(", " & DR("zylinder_nr").ToString & ", ") Then
					lastinnenid = DR("tuer_id").ToString
				Else
					lastZylinderNr = lastZylinderNr & DR("zylinder_nr").ToString & ", "
                       ' A new cylinder starts its own key list, so the same key number can appear
                       ' again under a different cylinder.
                       dicSchl.Clear()
					lastinnenid = DR("tuer_id").ToString
					' Each property name includes zi and the category, so names differ from row to
					' row within one door. Add throws on a repeated name, and the outer Catch
					' would end the whole run. The Zylindernr name uses the category with "ü"
					' replaced by "ue"; the other names use it unchanged.
					pv = New PropertyValue("Zylinderbesch" & zi & propertycat, IIf(IsDBNull(DR("zyl_name")), "keine Zuweisung", DR("zyl_name")), m_ZylNameDesc, propertycat, m_ZylTuerDesc, p_DataType)
					DicValues.Add(pv.Name, pv)
					pv = New PropertyValue("Zylindernr" & zi & propertycat.Replace("ü", "ue"), IIf(IsDBNull(DR("zylinder_nr")), "keine Zuweisung", DR("zylinder_nr")), m_ZylName, propertycat, m_ZylTuerDesc, p_DataType)
                       DicValues.Add(pv.Name, pv)
                   End If
				' A row with an empty key number always passes this test. For a DBNull key only
				' the description is added, because the number and the dicSchl entry need a
				' non-null value.
				If Not dicSchl.ContainsKey(DR("schluessel_nr").ToString) OrElse DR("schluessel_nr").ToString = String.Empty Then
                       pv = New PropertyValue("Schlüsselbes" & zi & propertycat, IIf(IsDBNull(DR("schl_name")), "keine Zuweisung", DR("schl_name")), m_KeyNameDesc, propertycat, m_KeyTuerDesc, p_DataType)
                       DicValues.Add(pv.Name, pv)
                       If Not IsDBNull(DR("schluessel_nr")) Then
						dicSchl.Add(DR("schluessel_nr").ToString, DR("schluessel_nr").ToString)
						pv = New PropertyValue("Schlüssel" & zi & propertycat, IIf(IsDBNull(DR("schluessel_nr")), "keine Zuweisung", DR("schluessel_nr")), m_KeyName, propertycat, m_KeyTuerDesc, p_DataType)
                       DicValues.Add(pv.Name, pv)
                   End If
                   End If
                   ' pi only advances when a person is present, so Person1, Person2 and so on have
                   ' no gaps. zi advances on every row.
                   If Not IsDBNull(DR("ident")) Then
                       pv = New PropertyValue("Person" & pi & propertycat, IIf(IsDBNull(DR("ident")), "keine Zuweisung", DR("ident")), m_PersDisplayName & " " & pi, propertycat, m_PersDesc, p_DataType)
                       DicValues.Add(pv.Name, pv)
                       pi = pi + 1
                   End If
                   ' zi grows even on rows that added no cylinder or key property, so the suffixes
                   ' on those properties can skip numbers.
                   zi = zi + 1
               Next
           Else
               ' TuerIDs goes straight into the IN clauses, so it must already be a
               ' comma-separated list of quoted IDs, like the one PublishAllInfo builds. InnenID
               ' is the same list without quotes and serves as the dicExd key below.
               If InnenID <> String.Empty Then
                   InnenID = InnenID.Replace("'", "")
                   Dim sql As String = "select RKV_id,ZU_RAUM_INNEN as INNEN,ZU_RAUM_AUSSEN as AUSSEN " + vbNewLine
                   sql += "from qrr_tuer " + vbNewLine
                   sql += " where  rkv_id  in (" + TuerIDs + ")" + vbNewLine
                   sql += "union all select RKV_id,ZU_RAUM_INNEN as INNEN,ZU_RAUM_AUSSEN as AUSSEN " + vbNewLine
                   sql += "from qrr_fenster " + vbNewLine
                   sql += " where  rkv_id  in (" + TuerIDs + ")" + vbNewLine

                   ' The same query fills two tables. dtTuer gets extra columns and becomes the
                   ' working table, and dt2 serves as a lookup keyed by RKV_ID.
                   Dim dtTuer As DataTable = session.DS.RunQuery(sql)
                   Dim dt2 As DataTable = session.DS.RunQuery(sql)
                   Dim DicTuerZUId As New Dictionary(Of String, DataRow)
                   Dim ge As DataTable
                   For Each dr1 As DataRow In dt2.Rows
                       ' When an RKV_ID comes back more than once, the first row wins.
                       If Not DicTuerZUId.ContainsKey(dr1("RKV_ID")) Then
                           DicTuerZUId.Add(dr1("RKV_ID"), dr1)
                       End If
                   Next
                   'sql holen der Räume zu dem Flur
                   Dim flurid = TuerIDs.Substring(1, 10)
                   ' Substring(1, 10) skips the leading quote of the first ID and takes its next
                   ' ten characters. For example, "'ABCDEFGHIJKL'" gives "ABCDEFGHIJ", and every
                   ' room whose rkv_id starts with that prefix is loaded. A TuerIDs shorter than
                   ' eleven characters makes Substring throw.
                   Dim sql2 As String = "SELECT * FROM QRR_RAUM WHERE left(rkv_id,10)  = '" & flurid & "'"
                   Dim dt3 As DataTable = session.DS.RunQuery(sql2)
                   'Räume mit Tabelle
                   Dim DicRaum As New Dictionary(Of String, DataRow)
                   ' Rooms keyed by RKV_ID; when a key repeats, the first row is kept.
                   For Each dr3 As DataRow In dt3.Rows
                       If Not DicRaum.ContainsKey(dr3("RKV_ID")) Then
                           DicRaum.Add(dr3("RKV_ID"), dr3)
                       End If
                   Next
                   ge = dtTuer
                   ' These columns are added in mixed case, but the reads further down use lower
                   ' case ("innenrbnr"). DataTable column lookup falls back to a case-insensitive
                   ' match, so the reads find these columns.
                   ge.Columns.Add("innenRBNR", GetType(System.String))
                   ge.Columns.Add("innenTRSNR", GetType(System.String))
                   ge.Columns.Add("innenNUTZUNG", GetType(System.String))

                   ge.Columns.Add("aussenRBNR", GetType(System.String))
                   ge.Columns.Add("aussenTRSNR", GetType(System.String))
                   ge.Columns.Add("aussenNUTZUNG", GetType(System.String))
                   For Each dr As DataRow In ge.Rows
                       ' Copies the inner and outer room references from the lookup table onto the
                       ' working row.
                       If DicTuerZUId.ContainsKey(dr("RKV_ID")) Then
                           dr("INNEN") = DicTuerZUId(dr("RKV_ID"))("INNEN")
                           dr("AUSSEN") = DicTuerZUId(dr("RKV_ID"))("AUSSEN")
                       End If
                       ' Only rooms under the same ten-character prefix can be found here. The
                       ' room columns of other rows stay empty, so their properties are skipped
                       ' below.
                       If DicRaum.ContainsKey(dr("INNEN").ToString) Then
                           Dim Raum As DataRow = DicRaum(dr("INNEN"))
                           dr("innenRBNR") = Raum("RAUMBUCHNUMMER")
                           dr("innenTRSNR") = Raum("TUERSNR")
                           dr("innenNUTZUNG") = Raum("NUTZUNG")
                       End If
                       If DicRaum.ContainsKey(dr("AUSSEN").ToString) Then
                           Dim raum As DataRow = DicRaum(dr("AUSSEN"))
                           dr("aussenRBNR") = raum("RAUMBUCHNUMMER")
                           dr("aussenTRSNR") = raum("TUERSNR")
                           dr("aussenNUTZUNG") = raum("NUTZUNG")
                       End If
                   Next
                   'AllInfo bei Raumzeileninformation
                   For Each DR As DataRow In ge.Rows
                       ' The key is InnenID, which is the same for every row. Only the first row
                       ' of ge adds room properties, and later rows find the key already present.
                       If Not dicExd.ContainsKey(InnenID) Then
                           dicExd.Add(InnenID, 0)
                           If DR("innenrbnr").ToString <> String.Empty Then
                               pv = New PropertyValue("RBNR_I", IIf(IsDBNull(DR("innenrbnr")), "keine Zuweisung", DR("innenrbnr")), "RBNR", "Schlüsselrauminformation (INNEN)", "RBNR", p_DataType)
                               DicValues.Add(pv.Name, pv)
                           End If
                           If DR("aussenrbnr").ToString <> String.Empty Then
                               pv = New PropertyValue("RBNR_A", IIf(IsDBNull(DR("aussenrbnr")), "keine Zuweisung", DR("aussenrbnr")), "RBNR", "Schlüsselrauminformation (AUSSEN)", "RBNR", p_DataType)
                               DicValues.Add(pv.Name, pv)
                           End If
                           If DR("innentrsnr").ToString <> String.Empty Then
                               pv = New PropertyValue("TUERSNR_I", IIf(IsDBNull(DR("innentrsnr")), "keine Zuweisung", DR("innentrsnr")), "Türschildnr.", "Schlüsselrauminformation (INNEN)", "Türschildnr.", p_DataType)
                               DicValues.Add(pv.Name, pv)
                           End If
                           If DR("aussentrsnr").ToString <> String.Empty Then
                               pv = New PropertyValue("TUERSNR_A", IIf(IsDBNull(DR("aussentrsnr")), "keine Zuweisung", DR("aussentrsnr")), "Türschildnr.", "Schlüsselrauminformation (AUSSEN)", "Türschildnr.", p_DataType)
                               DicValues.Add(pv.Name, pv)
                           End If
                           If DR("innennutzung").ToString <> String.Empty Then
                               pv = New PropertyValue("NUTZUNG_I", IIf(IsDBNull(DR("innennutzung")), "keine Zuweisung", DR("innennutzung")), "Nutzung", "Schlüsselrauminformation (INNEN)", "Nutzung", p_DataType)
                               DicValues.Add(pv.Name, pv)
                           End If
                           If DR("aussennutzung").ToString <> String.Empty Then
                               pv = New PropertyValue("NUTZUNG_A", IIf(IsDBNull(DR("aussennutzung")), "keine Zuweisung", DR("aussennutzung")), "Nutzung", "Schlüsselrauminformation (AUSSEN)", "Nutzung", p_DataType)
                               DicValues.Add(pv.Name, pv)
                           End If
                       End If
                   Next
               End If
           End If
           'Die Punkte außerhalb des Scripts bei dem es keine Zylinder bzw. Räume ect. gibt wird hier gesetzt
           If dt.Rows.Count = 0 AndAlso TuerIDs = String.Empty Then
                   ' Placeholder that marks the element as having no assignment when there are
                   ' neither rows nor IDs.
                   pv = New PropertyValue("Zylindername", "keine Zuweisung", m_ZylName, propertycat, m_ZylTuerDesc, p_DataType)
                   DicValues.Add(pv.Name, pv)
           End If
           ' Final flush of the last door's properties. In the room branch lastinnenid is never
           ' assigned, so those properties go out under an empty ID.
           session.Sink.AddData(Me, lastinnenid, DicValues)
           ' With no ID list, every lockable element in the session is checked. With an ID list,
           ' only those IDs are checked.
           If TuerIDs = String.Empty Then
               'Ablauf:
               '1. als Enumlist alle versperrbaren Gewerken zusammenstellen
               '2. alle Versperrbaren holen und prüfen, ob bereits ein Zylinder zugewiesen wurde
               Dim gewerkIds As List(Of Integer) = New List(Of Integer)
               ' When the list is Nothing, ?.Count gives Nothing and the If treats it as False. A
               ' failed ReturnVersperrbareList therefore just leaves only the two fixed IDs below.
               If versperrbareGewerke?.Count > 0 Then
                   gewerkIds.AddRange(versperrbareGewerke)
               End If
               ' IDs 46 and 47 are always included, added once even when they are already in the
               ' list.
               If Not gewerkIds.Contains(46) Then
                   gewerkIds.Add(46)
               End If
               If Not gewerkIds.Contains(47) Then
                   gewerkIds.Add(47)
               End If
               Dim versperrbare As List(Of PlanObject) = session.GetElementsByGewerkID(gewerkIds.ToArray)
               If versperrbare?.Count > 0 Then
                   For Each po As PlanObject In versperrbare
                       If Not po Is Nothing Then
                           ' Elements that got no room data earlier get SMZylZugew "Nein". Each
                           ' one gets its own new dictionary and its own AddData call, so the
                           ' current door's properties are not overwritten.
                           If Not dicExd.ContainsKey(po.RKVID) Then
                               DicValues = New Dictionary(Of String, PropertyValue)
                               pv = New PropertyValue("SMZylZugew", "Nein", "Zylinder zugewiesen", propertycat, "", p_DataType)
                               DicValues.Add(pv.Name, pv)
                               session.Sink.AddData(Me, po.RKVID, DicValues)
                           End If
                       End If
                   Next
               End If
           Else
               ' For example, "'A','B'" splits into "'A'" and "'B'", and removing the quotes gives
               ' the keys "A" and "B" for the dicExd check.
               Dim TuerArr() As String = Split(TuerIDs, ",", -1, CompareMethod.Text)
               For chi As Integer = 0 To TuerArr.Length - 1
                   Dim SchlId As String = Replace(TuerArr(chi), "'", "")
                   If SchlId IsNot Nothing Then
                       If Not dicExd.ContainsKey(SchlId) Then
                           DicValues = New Dictionary(Of String, PropertyValue)
                           pv = New PropertyValue("SMZylZugew", "Nein", "Zylinder zugewiesen", propertycat, "", p_DataType)
                           DicValues.Add(pv.Name, pv)
                           session.Sink.AddData(Me, SchlId, DicValues)
                       End If
                   End If
               Next
           End If
	Catch ex As Exception
           ' Errors are logged and not passed on. Anything already handed to the sink before the
           ' error stays published.
           LogHandler.LogError(GetType(SMDataProvider), "Fehler beim publizieren der Daten SMDataProvider.", ex)
	End Try
End Sub

   ''' <summary>
   ''' Publiziert alle SM-Details (AllInfo) PropertyService 
   ''' </summary>
   ''' <param name="SAID">ID der ausgewählten Schlüsselanlage</param>
   ''' <param name="PublishMaxAnzahl">MaximlaAnzahl für performance</param>
   ''' <param name="session">PropertyPublishSession</param>
   Public Sub PublishAllInfo(ByVal SAID As Integer, ByVal PublishMaxAnzahl As Integer, ByVal session As PropertyPublishSession)
       ' The session flag is set to False before publishing and back to True after the Try block,
       ' so it is restored even when an error is caught here.
       Try
           ' Same six-character prefix of the first GesId as in PublishIntern. It is passed as
           ' both room arguments to the key lookup.
           Dim RaumID As String = session.GesIds(0).Substring(0, 6)

           If RaumID <> String.Empty Then
               Dim dtSchluessel As DataTable = FMSchluessel.SelectSchluesselZuRaum(session.DS, SAID, RaumID, RaumID, True)
               'AllInfo bei Raumsuche
               'Status/Flag in Session setzen, solange publiziert wird
               TORTERIO.SessionService.Set(CStr(True), False)
               ' Empty TuerIDs selects the door mode of PublishInfo and then the "Nein" pass over
               ' all lockable elements in the session.
               PublishInfo(dtSchluessel, "", PublishMaxAnzahl, session)

               'Alle TuerIds holen
               Dim TuerEx As String = ""
               ' Collects the IDs of doors, windows and lockable items whose first 14 characters
               ' are in the session's ID list. Lockable items report ZU_RAUM_ID as both their
               ' inner and outer room.
               TuerEx += "select RKV_id,ZU_RAUM_INNEN as INNEN,ZU_RAUM_AUSSEN as AUSSEN " + vbNewLine
               TuerEx += "from qrr_tuer " + vbNewLine
               TuerEx += "where Left(rkv_id, 14) In (" + session.GesIDsStr(True) + ")" + vbNewLine
               TuerEx += "union all select RKV_id,ZU_RAUM_INNEN as INNEN,ZU_RAUM_AUSSEN as AUSSEN " + vbNewLine
               TuerEx += "from qrr_fenster " + vbNewLine
               TuerEx += "where Left(rkv_id, 14) In (" + session.GesIDsStr(True) + ")" + vbNewLine
               TuerEx += "union all select RKV_id,ZU_RAUM_ID as INNEN,ZU_RAUM_ID as AUSSEN " + vbNewLine
               TuerEx += "from QRR_LOCKABLE_ITEMS " + vbNewLine
               TuerEx += "where Left(rkv_id, 14) In (" + session.GesIDsStr(True) + ")" + vbNewLine
               Dim TuerIDsListe As String = ""
               Dim dtT As DataTable = session.DS.RunQuery(TuerEx)
               For Each drT As DataRow In dtT.Rows
                   ' Builds a quoted list, for example rows X and Y give "'X','Y',". TrimEnd then
                   ' gives "'X','Y'". With no rows the list stays empty.
                   TuerIDsListe &= "'" & drT("rkv_id") & "',"
               Next
               TuerIDsListe = TuerIDsListe.TrimEnd(","c)
               'Die Raum Punkte werden hier gesetzt
               'Parameter MaximalAnzahlPropertys durchschleifen
               PublishInfoRaum(dtSchluessel, TuerIDsListe, PublishMaxAnzahl, session)
           End If
           ' Only reached when nothing above threw an exception. It runs after both publishing
           ' passes.
           session.Sink.PublishInformation("Eigenschaftenfärbung", "SMMan", Nothing, Nothing)
       Catch ex As Exception
           LogHandler.LogError(GetType(SMDataProvider), "Fehler beim publizieren der Daten SMDataProvider.", ex)
       End Try
       'Status/Flag in Session aufheben damit gefärbt wird
       TORTERIO.SessionService.Set(CStr(True), True)
   End Sub

   ''' <summary>
   ''' Groups the same key rows by their inner room ("innen") instead of by door. It publishes
   ''' cylinder, key and person properties under each room ID.
   ''' </summary>
   Public Sub PublishInfoRaum(ByVal dt As DataTable, ByVal TuerIDs As String, ByVal PublishMaxAnzahl As Integer, ByVal session As PropertyPublishSession)
       Try
           Dim InnenID As String = ""
           Dim DicValues As Dictionary(Of String, PropertyValue) = New Dictionary(Of String, PropertyValue)
           Dim pv As PropertyValue
           Dim ZaehlerAnzahlExd As Integer = 0
           Dim zi As Integer = 1
           Dim pi As Integer = 1
           Dim lastZylinderNr As String = ""
           ' Plays the role that dicSchl plays in PublishInfo, as a ", "-separated string. It is
           ' cleared for each new cylinder and each new room.
           Dim lastSchluesselNr As String = ""
           Dim propertycat As String = ""

           Dim dicExd As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)

           'Variable anlegen die zählt ob x schlüssel zu
           'dem Raum gehören
           'da es in der dt mehre Zeilen zu einem schlüssel gibt
           Dim counterSchluRaum As Integer = 0

           Dim tempTuerAnwesend As String

           ' Sends an empty dictionary under the whole TuerIDs text before any room data is
           ' collected.
           session.Sink.AddData(Me, TuerIDs, DicValues)

           ' Rows are collected in a new dictionary, separate from the one just handed to the
           ' sink.
           DicValues = New Dictionary(Of String, PropertyValue)

           propertycat = m_SMCategory

           For Each DR As DataRow In dt.Rows
               ZaehlerAnzahlExd = ZaehlerAnzahlExd + 1
               ' Unlike PublishInfo, reaching the limit adds no marker property; the loop simply
               ' stops. Rows with an empty innen still count toward the limit.
               If PublishMaxAnzahl > 0 AndAlso ZaehlerAnzahlExd > PublishMaxAnzahl Then
                   Exit For
               End If
               ' Rows without an inner room are skipped, apart from being counted.
               If DR("innen").ToString <> String.Empty Then
                   counterSchluRaum += 1
                   ' Flushes the previous room when innen changes, so only consecutive rows for
                   ' the same room are grouped into one dictionary.
                   If InnenID <> DR("innen").ToString And InnenID <> "" Then
                       session.Sink.AddData(Me, InnenID, DicValues)
                       DicValues = New Dictionary(Of String, PropertyValue)

                       ' Infos Für Zylinder
                       counterSchluRaum = 0
                       pi = 1
                       zi = 1
                       lastZylinderNr = ""
                       lastSchluesselNr = ""
                   End If
                   ' The category follows the current row's plant name, so one room can carry
                   ' properties under several categories.
                   propertycat = m_SMCategory & "_Anlagenname_" & DR("anlagenname").ToString

                   InnenID = DR("innen").ToString

                   ' Same ", "-delimited membership test as in PublishInfo. A cylinder already
                   ' seen for this room adds no properties again.
                   If (", " & lastZylinderNr).Contains(", " & DR("zylinder_nr").ToString & ", ") Then

                       tempTuerAnwesend = DR("zylinder_nr").ToString

                   Else
                       ' Infos Für Zylinder

                       lastZylinderNr = lastZylinderNr & DR("zylinder_nr").ToString & ", "
                       lastSchluesselNr = ""

                       tempTuerAnwesend = DR("zylinder_nr").ToString

                       pv = New PropertyValue("Zylinderbesch" & zi & propertycat, IIf(IsDBNull(DR("zyl_name")), "keine Zuweisung", DR("zyl_name")), m_ZylNameDesc, propertycat, m_ZylTuerDesc, p_DataType)
                       DicValues.Add(pv.Name, pv)
                       pv = New PropertyValue("Zylindernr" & zi & propertycat.Replace("ü", "ue"), IIf(IsDBNull(DR("zylinder_nr")), "keine Zuweisung", DR("zylinder_nr")), m_ZylName, propertycat, m_ZylTuerDesc, p_DataType)
                       DicValues.Add(pv.Name, pv)
                   End If
                   ' An empty key number always passes. Unlike PublishInfo, the Schlüssel number
                   ' property is added even when the key is DBNull, with the value "keine
                   ' Zuweisung".
                   If Not (", " & lastSchluesselNr).Contains(", " & DR("schluessel_nr").ToString & ", ") OrElse DR("schluessel_nr").ToString = String.Empty Then
                       pv = New PropertyValue("Schlüsselbes" & zi & propertycat, IIf(IsDBNull(DR("schl_name")), "keine Zuweisung", DR("schl_name")), m_KeyNameDesc, propertycat, m_KeyTuerDesc, p_DataType)
                       DicValues.Add(pv.Name, pv)
                       lastSchluesselNr = lastSchluesselNr & DR("schluessel_nr").ToString & ", "
                       pv = New PropertyValue("Schlüssel" & zi & propertycat, IIf(IsDBNull(DR("schluessel_nr")), "keine Zuweisung", DR("schluessel_nr")), m_KeyName, propertycat, m_KeyTuerDesc, p_DataType)
                       DicValues.Add(pv.Name, pv)
                   End If

                   ' pi only advances for rows with a person, so person numbering has no gaps,
                   ' while zi advances on every counted row.
                   If Not IsDBNull(DR("ident")) Then
                       pv = New PropertyValue("Person" & pi & propertycat, IIf(IsDBNull(DR("ident")), "keine Zuweisung", DR("ident")), m_PersDisplayName & " " & pi, propertycat, m_PersDesc, p_DataType)
                       DicValues.Add(pv.Name, pv)
                       pi = pi + 1
                   End If
                   zi = zi + 1
               End If
           Next
           ' With no rows, a non-empty ID list is published as the RBNR_I value itself; otherwise
           ' the Zylindername placeholder is used.
           If dt.Rows.Count = 0 Then
               If TuerIDs <> String.Empty Then
                   pv = New PropertyValue("RBNR_I", IIf(IsDBNull(TuerIDs), "keine Zuweisung", TuerIDs), "RBNR", "Schlüsselrauminformation (INNEN)", "RBNR", p_DataType)
                   DicValues.Add(pv.Name, pv)
               Else
                   pv = New PropertyValue("Zylindername", "keine Zuweisung", m_ZylName, propertycat, m_ZylTuerDesc, p_DataType)
                   DicValues.Add(pv.Name, pv)
               End If
           End If

           ' InnenID stays empty when no row had an inner room, so those properties are sent under
           ' an empty ID.
           session.Sink.AddData(Me, InnenID, DicValues)
           ' The suffix is the category of the last row handled, or the base category when no row
           ' had an inner room.
           session.Sink.PublishInformation("Eigenschaftenfärbung", "SMMan" & propertycat, Nothing, Nothing)
       Catch ex As Exception
           LogHandler.LogError(GetType(SMDataProvider), "Fehler beim Publizieren der Eigenschaften! (SMDataProvider)" & vbNewLine & ex.Message, ex)
       End Try
   End Sub

   ''' <summary>
   ''' Liste alle Versperrbaren Zeichnungselemente
   ''' z.B. Tür, PiT, Schließmittel
   ''' </summary>
   Public Function ReturnVersperrbareList() As List(Of Integer)
       Try
           ' Fixed set of four IDs. If parsing fails, the function shows the error and returns
           ' Nothing, which the ?.Count check in PublishInfo accepts.
           Dim Keyfilterstring As String = "51,63,127,4001"
           Dim filterlist As String() = Keyfilterstring.Split(","c)
           Dim Keylist As New List(Of Integer)
           For Each Lstz As String In filterlist
               Keylist.Add(CInt(Lstz))
           Next
           Return Keylist

       Catch ex As Exception
           LogHandler.ShowError(GetType(SMDataProvider), " " & vbNewLine & ex.Message, ex)
           Return Nothing
       End Try

   End Function
   Public Function QueryData(ByVal session As PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData

   End Function

   ''' <summary>
   ''' These flags tell a caller of IElementsDataProvider which entry points to use. Within this
   ''' class, PublishAll is the one that leads into PublishIntern.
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

Public ReadOnly Property SupportsPulishAll As Boolean Implements IElementsDataProvider.SupportsPulishAll
	Get
		Return True
	End Get
End Property

Public ReadOnly Property SupportsQuery() As Boolean Implements IElementsDataProvider.SupportsQuery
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
