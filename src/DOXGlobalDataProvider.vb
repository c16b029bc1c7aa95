' Publishes properties from several DOXDataProvider instances as one combined set. PublishAll and
' the single-argument PublishData both run PublishDataInternal, which passes one dictionary
' through each provider's GetAllData in list order. Earlier providers' entries therefore take
' precedence over later ones for the same key and property name. After each provider the
' accumulated entries go to the sink, and once any data has been seen the coloring and annotation
' notices are sent.
Imports TORTERIO.LogHandler
Imports TORTERIO.Tools
Imports Secure.Interface
Imports IO = System.IO
Imports TORTERIO.Publisher.Logic
Imports DOX.Framework.Core

Public Class DOXGlobalDataProvider
    Implements IElementsDataProvider

    Private Const DOXAddress As String = "DOX"
    Private Const DataCollectorAddress As String = "TORTERIOPlugIn.DRARALIODataCollector"
    Private Const PropertyColorAddress As String = "Eigenschaftenfärbung"
    Private Const AnnotateAddress As String = "Beschriften"

    ''' <summary>
    ''' Starts empty from the constructor. With no providers added, a publish sends no data and no
    ''' notices.
    ''' </summary>
    Private _DOXDataProviders As List(Of DOXDataProvider)
    Public Property DOXDataProviders() As List(Of DOXDataProvider)
        Get
            Return _DOXDataProviders
        End Get
        Set(value As List(Of DOXDataProvider))
            _DOXDataProviders = value
        End Set
    End Property


    Public ReadOnly Property Name As String = "DOXGlobalDataProvider" Implements IElementsDataProvider.Name
    Public ReadOnly Property ProvidedName As String = String.Empty Implements IElementsDataProvider.ProvidedName
    Public ReadOnly Property ProvidedName2 As String = String.Empty Implements IElementsDataProvider.ProvidedName2
    Public ReadOnly Property ProvidedName3 As String = String.Empty Implements IElementsDataProvider.ProvidedName3

    Public Sub New()
        DOXDataProviders = New List(Of DOXDataProvider)
    End Sub

    Public Function PublishAll(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
        PublishDataInternal(session)

    End Function

    Public Function PublishData(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData
        PublishDataInternal(session)
    End Function
    Private Function PublishDataInternal(session As PropertyPublishSession) As Integer

        Try
            ' One dictionary is shared by every provider, and GetAllData returns it after adding
            ' to it in place.
            Dim PValsByKey As New Dictionary(Of String, Dictionary(Of String, PropertyValue))
            Dim hasData = False
            For Each prov In DOXDataProviders
                PValsByKey = prov.GetAllData(session, PValsByKey)
                If PValsByKey.Count > 0 Then
                    ' Each time this runs, every key accumulated so far, including those from
                    ' earlier providers, is passed to the sink with this instance as source.
                    For Each key In PValsByKey.Keys
                        session.Sink.AddData(Me, key, PValsByKey(key))
                    Next
                    hasData = True
                End If
            Next
            ' Both notices are sent once, after all providers, and only when at least one provider
            ' call left the dictionary non-empty. An exception is logged and ends the loop without
            ' sending notices.
            If hasData Then
                session.Sink.PublishInformation(PropertyColorAddress, DOXAddress, Nothing, Nothing)
                session.Sink.PublishInformation(AnnotateAddress, DOXAddress, Nothing, Nothing)
            End If
        Catch ex As Exception
            LogError(GetType(DOXGlobalDataProvider), "Fehler beim Publizieren der Eigenschaften!", ex)
        End Try
    End Function

    Public Function PublishData(session As PropertyPublishSession, data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData
        Throw New NotImplementedException("Publish Data by Data is not supported.")
    End Function

    Public Function QueryData(session As PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData
        Throw New NotImplementedException("Query Data is not supported.")
    End Function
    ''' <summary>
    ''' Unlike DOXDataProvider, this class reports publish-all and publish-all-by-project as
    ''' supported, matching PublishAll running the shared routine.
    ''' </summary>
    Public ReadOnly Property SupportsPublishDataByData As Boolean = False Implements IElementsDataProvider.SupportsPublishDataByData
    Public ReadOnly Property SupportsPublishDataByDoc As Boolean = True Implements IElementsDataProvider.SupportsPublishDataByDoc
    Public ReadOnly Property SupportsPulishAll As Boolean = True Implements IElementsDataProvider.SupportsPulishAll
    Public ReadOnly Property SupportsQuery As Boolean = False Implements IElementsDataProvider.SupportsQuery
    Public ReadOnly Property SupportsPulishAllProjectID As Boolean = True Implements IElementsDataProvider.SupportsPulishAllProjectID
End Class
