' Publishes the person, quality and species data of GewerkID 500 elements under unprefixed
' property names. PublishAll gathers distinct RKVIDs. PublishAllInternal optionally clears this
' provider's earlier sink data, then reuses BestDataProvider.GraveRows to build the rows.
' PublishData turns each row into a property dictionary for the sink. No PlanObject is attached to
' the rows, and nothing here reads one.
Imports TORTERIO.BLL
Imports TORTERIO.TORTERIO2DEngine
Imports DOX.Framework.Core

Public Class BestFuhrparkDataProvider
    Implements IElementsDataProvider

    Public Const ProvidedNameConst As String = "Bestattung"

    Public ReadOnly Property Name As String Implements IElementsDataProvider.Name
        Get
            Return "BestFuhrparkDataProvider"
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
    ''' ClearData runs before the rows are built, so a failure in GraveRows or PublishData leaves
    ''' the sink cleared or only partly refilled.
    ''' </summary>
    Friend Sub PublishAllInternal(session As PropertyPublishSession, GraveIds As List(Of String), Optional ClearPrevData As Boolean = True)
        If ClearPrevData Then session.Sink.ClearData(Me)
        PublishData(session, BestDataProvider.GraveRows(session, GraveIds).Select())
    End Sub

    ''' <summary>
    ''' Returns 0 even when an error was logged.
    ''' </summary>
    Public Function PublishAll(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
        Try
            Dim GraveIds = New List(Of String)

            ' List.Contains keeps the first occurrence of each RKVID in element order, and the
            ' result is always published with clearing.
            For Each Grave In session.GetElementsByGewerkID(500)
                If Not GraveIds.Contains(Grave.RKVID) Then GraveIds.Add(Grave.RKVID)
            Next

            PublishAllInternal(session, GraveIds, True)
        Catch ex As Exception
            LogHandler.LogError(GetType(BestFuhrparkDataProvider), ex.ToString(), ex)
        End Try

        Return 0
    End Function

    Public Function PublishData(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData
        Return 0
    End Function

    ''' <summary>
    ''' Unlike BestDataProvider, property names carry no BEST_ prefix and no "; " converter is set
    ''' here, so each person list is published as one string.
    ''' </summary>
    Public Function PublishData(session As PropertyPublishSession, data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData
        For Each row As DataRow In data
            Dim ObjectID = CStr(row("RKV_ID"))
            Dim OIDs = row("RKV_ID").ToString.Split("-")

            Dim ValueDic = New Dictionary(Of String, PropertyValue)
            Dim PropVal As PropertyValue

            PropVal = New PropertyValue("Kunden", row("Kunde"), "Kunden", ProvidedName, "zugewiesene Kunden", GetType(String).FullName)
            ValueDic.Add(PropVal.Name, PropVal)

            PropVal = New PropertyValue("Interessenten", row("Interessent"), "Interessenten", ProvidedName, "zugewiesene Interessenten", GetType(String).FullName)
            ValueDic.Add(PropVal.Name, PropVal)

            PropVal = New PropertyValue("Bestatteter", row("Bestatteter"), "Bestatteter", ProvidedName, "zugewiesener Bestatteter", GetType(String).FullName)
            ValueDic.Add(PropVal.Name, PropVal)

            ' The third segment is read without a length check, so an RKV_ID with fewer than two
            ' dashes throws, and PublishAll's catch handles it after the sink was cleared. Only
            ' segment "002" adds Qualität and Baumart.
            If OIDs(2) <> "001" Then
                If OIDs(2) = "002" Then
                    PropVal = New PropertyValue("Qualität", row("Qualitaet"), "Qualität", ProvidedName, "Qualität", GetType(String).FullName)
                    ValueDic.Add(PropVal.Name, PropVal)

                    PropVal = New PropertyValue("Baumart", row("Baumart"), "Baumart", ProvidedName, "Baumart", GetType(String).FullName)
                    ValueDic.Add(PropVal.Name, PropVal)
                End If
            End If

            ' Makes one AddData call per row, keyed by the full RKV_ID.
            session.Sink.AddData(Me, ObjectID, ValueDic)
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Returns 0 boxed as Object without running a query.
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
