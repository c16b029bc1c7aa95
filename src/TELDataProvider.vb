' Publishes telephone distributor data per room to the session's property sink. PublishAll keeps
' the buildings the security policy allows reading, queries every room in them together with the
' distributor and cables serving it, and passes the rows, sorted by room, to PublishData.
' PublishData groups consecutive rows with the same RKV_ID into one set: the distributor values
' plus numbered cable entries. It hands each set to PublishReverse, which adds it to the sink in
' reversed order.
Imports TORTERIO.BLL.DefaultSecProvider

''' <summary>
''' Datenprovider für Telefondaten
''' </summary>
Public Class TELDataProvider
  Implements IElementsDataProvider

  Private Const Category As String = "Telefondaten"
  Public Const ProvidedNameConst As String = "Telefonwartung"

#Region "IElementsDataProvider Members"

  Public ReadOnly Property Name() As String Implements IElementsDataProvider.Name
    Get
      Return "TELDataProvider"
    End Get
  End Property

  Public ReadOnly Property ProvidedName() As String Implements IElementsDataProvider.ProvidedName
    Get
      Return TELDataProvider.ProvidedNameConst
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

  Public Function PublishAll(session As TORTERIO.BLL.DataProvider.PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
    Try
      Dim GesIds = session.GesIds
      If GesIds?.Count > 0 Then
        Dim strGesIds As String = ""
        For Each GesId In GesIds
          ' Nur freigegebene Gebäude
          If session.SecProv.GetInheritedSecPolicyProjectDependend(ProvidedName, GesId).AllowRead = True Then
            ' Ids are quoted and joined with commas. After the trailing comma is trimmed below,
            ' readable ids A and B give 'A','B'.
            strGesIds = strGesIds & "'" & GesId & "',"
          End If
        Next
        strGesIds = strGesIds.TrimEnd(",")

        ' Nur wenns was zu laden gibt
        If strGesIds <> String.Empty Then
          ' The batch copies the rooms of the listed buildings into a table variable. It then
          ' joins the distributor table to it twice: once for the room holding the distributor and
          ' once for the room the cable serves.
          Dim sqlTEL As String = " declare @tabRBNR_to_RKV_ID table (RAUMBUCHNUMMER nvarchar(300),RKV_ID  nvarchar(300),TUERSNR  nvarchar(300), NUTZUNG nvarchar(400))" & vbCrLf
          sqlTEL &= "insert into @tabRBNR_to_RKV_ID (RAUMBUCHNUMMER,RKV_ID,TUERSNR,NUTZUNG)" & vbCrLf
          sqlTEL &= "select RAUMBUCHNUMMER, RKV_ID, TUERSNR, NUTZUNG" & vbCrLf
          sqlTEL &= "from QRR_RAUM" & vbCrLf
          ' A room belongs to a building when the first 14 characters of its RKV_ID match one of
          ' the quoted ids.
          sqlTEL &= "where left(rkv_id,14) in (" & strGesIds & ")" & vbCrLf
          sqlTEL &= "Select distinct" & vbCrLf
          sqlTEL &= "vert.VERT_VerteilerNr, vert.VERT_Kabel, qrr_vert.RAUMBUCHNUMMER As RBNR_VERT, qrr_vert.TUERSNR As TSNR_VERT, qrr_vert.NUTZUNG As NU_VERT," & vbCrLf
          sqlTEL &= "qrr.RKV_ID, qrr_vert.RKV_ID As rkv_id_vert" & vbCrLf
          sqlTEL &= "from t_umnt_verteiler As vert" & vbCrLf
          ' The distributor's own room must share its first 10 RKV_ID characters with Lieg_ID and
          ' carry the distributor's room book number.
          sqlTEL &= "inner join @tabRBNR_to_RKV_ID As qrr_vert On vert.Lieg_ID = LEFT(qrr_vert.rkv_id,10) And vert.VERT_RBNrVerteiler = qrr_vert.RAUMBUCHNUMMER" & vbCrLf
          ' The served room only needs an RKV_ID starting with Lieg_ID and a room book number
          ' equal to VERT_RBNr.
          sqlTEL &= "inner join @tabRBNR_to_RKV_ID As qrr On qrr.rkv_id Like vert.Lieg_ID + '%' and vert.VERT_RBNr = qrr.RAUMBUCHNUMMER" & vbCrLf
          ' Sorting by RKV_ID first is required. PublishData starts a new room at every change of
          ' RKV_ID, so unsorted rows would split one room into several sets.
          sqlTEL &= "order by qrr.rkv_id, vert.VERT_VerteilerNr , vert.VERT_Kabel"

          ' Failures in the query or in PublishData land in the catch below and are only logged;
          ' the function returns 0 either way.
          Dim data As DataTable = session.DS.RunQuery(sqlTEL)
          Me.PublishData(session, data.Select)
        End If
      End If

    Catch ex As Exception
      LogHandler.LogError(GetType(TELDataProvider), "Fehler beim publizieren der Daten Telefondatenwartung.", ex)
    End Try

  End Function

  Public Function PublishData(session As TORTERIO.BLL.DataProvider.PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData
    ' nicht relevant
  End Function

  Public Function PublishData(session As TORTERIO.BLL.DataProvider.PropertyPublishSession, data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData

    ' Missing or empty data publishes nothing and sends no notification.
    If data IsNot Nothing AndAlso data.Count > 0 Then
      Dim curRKV_ID As String
      Dim RKV_ID As String = Nothing
      Dim cur_vals As New Dictionary(Of String, PropertyValue)
      Dim pv As PropertyValue
      Dim kabelCounter As Integer = 0

      ' The first row seeds the distributor values for the first room; the loop then adds its
      ' cable, because its RKV_ID equals curRKV_ID.
      curRKV_ID = CStr(data.Item(0)("RKV_ID"))
      ' These column names differ in case from the query aliases such as RBNR_VERT; DataRow lookup
      ' by name falls back to a case-insensitive match.
      pv = New PropertyValue("TELVertRBNR", data.Item(0)("RBNR_Vert").ToString, "Verteiler Raumbuchnummer", Category, "", GetType(String).FullName)
      cur_vals.Add(pv.Name, pv)
      pv = New PropertyValue("TELVertTSNR", data.Item(0)("TSNR_Vert").ToString, "Verteiler Türschildnummer", Category, "", GetType(String).FullName)
      cur_vals.Add(pv.Name, pv)
      pv = New PropertyValue("TELVertNUTZUNG", data.Item(0)("NU_Vert").ToString, "Verteiler Nutzung", Category, "", GetType(String).FullName)
      cur_vals.Add(pv.Name, pv)
      pv = New PropertyValue("TELVertNr", data.Item(0)("VERT_VerteilerNr").ToString, "Verteilernummer", Category, "", GetType(String).FullName)
      cur_vals.Add(pv.Name, pv)

      For Each row As DataRow In data

        RKV_ID = CStr(row("RKV_ID"))

        ' Cables are numbered from 1 in every room: the counter goes up before use and is set
        ' to 1 for a new room's first cable. Example: room A with 3 rows gives Kabel1 to Kabel3,
        ' and room B with 2 rows gives Kabel1 and Kabel2.
        kabelCounter = kabelCounter + 1
        'wenn neue RKV_ID
        If curRKV_ID <> RKV_ID Then

          ' aktuelle Values melden
          PublishReverse(session, cur_vals, curRKV_ID)

          ' Distributor values come only from the first row of each room; later rows of the same
          ' room add only cables.
          cur_vals = New Dictionary(Of String, PropertyValue)
          kabelCounter = 1
          pv = New PropertyValue("TELVertRBNR", row("RBNR_Vert").ToString, "Verteiler Raumbuchnummer", Category, "", GetType(String).FullName)
          cur_vals.Add(pv.Name, pv)
          pv = New PropertyValue("TELVertTSNR", row("TSNR_Vert").ToString, "Verteiler Türschildnummer", Category, "", GetType(String).FullName)
          cur_vals.Add(pv.Name, pv)
          pv = New PropertyValue("TELVertNUTZUNG", row("NU_Vert").ToString, "Verteiler Nutzung", Category, "", GetType(String).FullName)
          cur_vals.Add(pv.Name, pv)
          pv = New PropertyValue("TELVertNr", row("VERT_VerteilerNr").ToString, "Verteilernummer", Category, "", GetType(String).FullName)
          cur_vals.Add(pv.Name, pv)

          pv = New PropertyValue("TELVertKabel" & CStr(kabelCounter), row("VERT_Kabel").ToString, "Verteilerkabel", Category, "", GetType(String).FullName)
          cur_vals.Add(pv.Name, pv)


        Else
          pv = New PropertyValue("TELVertKabel" & CStr(kabelCounter), row("VERT_Kabel").ToString, "Verteilerkabel", Category, "", GetType(String).FullName)
          cur_vals.Add(pv.Name, pv)
        End If

        ' Remembered after each row so the next row can detect a room change.
        curRKV_ID = RKV_ID
      Next
      'latest
      PublishReverse(session, cur_vals, RKV_ID)

      ' The last room was added just after the loop, because inside the loop a room is published
      ' only when the next one begins.
      session.Sink.PublishInformation("Eigenschaftenfärbung", "FLMan", Nothing, Nothing)
    End If

  End Function

  Public Function QueryData(session As TORTERIO.BLL.DataProvider.PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData
    ' nicht relevant
  End Function

  ''' <summary>
  ''' Copies the values into a list, reverses it and rebuilds a dictionary. AddData walks
  ''' data.Values, so it appends the entries to the sink in the reverse of the order they were
  ''' collected. For a room with two cables, the sink receives TELVertKabel2, TELVertKabel1,
  ''' TELVertNr, TELVertNUTZUNG, TELVertTSNR and TELVertRBNR.
  ''' </summary>
  Private Sub PublishReverse(session As TORTERIO.BLL.DataProvider.PropertyPublishSession, vals As Dictionary(Of String, PropertyValue), Key As String)
    Dim lstReverse As New List(Of PropertyValue)
    Dim dctReverse As Dictionary(Of String, PropertyValue)

    For Each value As PropertyValue In vals.Values
      lstReverse.Add(value)
    Next
    lstReverse.Reverse()
    dctReverse = New Dictionary(Of String, PropertyValue)

    For Each value As PropertyValue In lstReverse
      dctReverse.Add(value.Name, value)
    Next

    session.Sink.AddData(Me, Key, dctReverse)
  End Sub

  ''' <summary>
  ''' These are the same capability flags as the cleaning provider: PublishAll and document-based
  ''' publishing are supported, data-based publishing and queries are not.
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
