Imports System.Collections.Generic

''' <summary>
''' Datensenke
''' </summary>
''' <remarks></remarks>
Public Class PropertyDataDataSink

  ''' <summary>
  ''' Flat list of every published value. Each entry carries its provider name and room key, so
  ''' clearing and grouping work on this list alone.
  ''' </summary>
  Public ReadOnly Property Properties() As List(Of PropertyValue)
  Public ReadOnly Property Providers() As Dictionary(Of String, IElementsDataProvider)

  Public Sub New()
    _Properties = New List(Of PropertyValue)
    _Providers = New Dictionary(Of String, IElementsDataProvider)
  End Sub

  ''' <summary>
  ''' The passed dictionary is kept itself, not copied, so providers added later through
  ''' AddProvider also appear in the caller's dictionary.
  ''' </summary>
  Public Sub New(providers As Dictionary(Of String, IElementsDataProvider))
    Me.New()
    _Providers = providers
  End Sub

  ''' <summary>
  ''' Providers are keyed by Name with the default case-sensitive comparer. A second provider with
  ''' an existing name is not added, and False is returned.
  ''' </summary>
  Public Function AddProvider(provider As IElementsDataProvider) As Boolean
    If Not Me.Providers.ContainsKey(provider.Name) Then
      Me.Providers.Add(provider.Name, provider)
      Return True
    Else
      ' Failed
      Return False
    End If
  End Function

  ''' <summary>
  ''' Fügt dem Sink Daten hinzu.
  ''' </summary>
  ''' <param name="provider"></param>
  ''' <param name="key"></param>
  ''' <param name="data"></param>
  ''' <remarks></remarks>
  Public Overridable Sub AddData(provider As IElementsDataProvider, key As String, data As Dictionary(Of String, PropertyValue))
    Me.AddData(provider.Name, key, data)
  End Sub

  ''' <summary>
  ''' Nothing or an empty dictionary adds nothing. Each value is stamped with the provider name
  ''' and room key before it is stored, which is what ClearData and GetProperties rely on.
  ''' </summary>
  Public Overridable Sub AddData(providerName As String, key As String, data As Dictionary(Of String, PropertyValue))
    If data IsNot Nothing AndAlso data.Count > 0 Then
      For Each item As PropertyValue In data.Values
        item.ProviderName = providerName
        item.RkvKey = key
        Me.Properties.Add(item)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Veröffentlicht ein Ereignis auf der Plattform
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub PublishInformation(receiver As String, sender As String, key As String, data As Object)
    TORTERIO.PlugInLib.PlugInManager.Instance.PublishInformation(receiver, sender, key, data)
  End Sub

  ''' <summary>
  ''' Veröffentlicht ein Ereignis auf der Plattform, dass sich die gesammelten Daten geändert haben und angewendet werden sollen
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub CollectedDataChanged(sender As Object)
  End Sub

  ''' <summary>
  ''' Löscht alle von bestimmten DP erzeugten Daten
  ''' </summary>
  ''' <param name="provider">Zu löschender DP</param>
  ''' <remarks></remarks>
  Public Sub ClearData(provider As IElementsDataProvider)
    Me.ClearData(provider.Name)
  End Sub

  ''' <summary>
  ''' Löscht alle von bestimmten DP erzeugten Daten
  ''' </summary>
  ''' <param name="providerName">Zu löschender DP</param>
  ''' <remarks></remarks>
  Public Sub ClearData(providerName As String)
    If Me.Properties IsNot Nothing AndAlso Me.Properties.Count > 0 Then
      ' Runs from the end so that RemoveAt does not shift entries still to be visited. Provider
      ' names are compared case-insensitively here, unlike the key check in AddProvider.
      For i As Integer = Me.Properties.Count - 1 To 0 Step -1
        If Me.Properties(i).ProviderName.ToLower() = providerName.ToLower() Then
          Me.Properties.RemoveAt(i)
        End If
      Next
    End If
  End Sub

  Public Sub ClearAll()
    Me.Properties.Clear()
  End Sub

  Public Function CreateSession() As PropertyPublishSession
    Return New PropertyPublishSession(Me)
  End Function

  ''' <summary>
  ''' Groups the flat list by room key and keeps the order in which values were added within each
  ''' key. An empty sink gives an empty dictionary, not Nothing.
  ''' </summary>
  Public Function GetProperties() As Dictionary(Of String, List(Of PropertyValue))
    Dim result As New Dictionary(Of String, List(Of PropertyValue))
    If Me.Properties IsNot Nothing AndAlso Me.Properties.Count > 0 Then
      For Each item As PropertyValue In Me.Properties
        If Not result.ContainsKey(item.RkvKey) Then
          result.Add(item.RkvKey, New List(Of PropertyValue))
        End If
        result(item.RkvKey).Add(item)
      Next
    End If
    Return result
  End Function
End Class
