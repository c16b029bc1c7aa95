' Test helper: does the host's part for one test, on a fresh stand-in data source.
Imports DOX.Framework.Core
Imports Secure.Interface
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure.XMLDocument

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Host
  Public ReadOnly Property DS As New TORTERIODataSource()
  Public ReadOnly Property Sink As New PropertyDataDataSink()
  Public ReadOnly Property AppSpace As ApplicationSpace

  ''' <summary>Loads the schema and the test's rows; clears the recorded platform events.</summary>
  Public Sub New(data As String)
    DS.ExecuteScript(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")))
    DS.ExecuteScript(data)
    AppSpace = New ApplicationSpace(DS)
    PlugInManager.Instance.Events.Clear()
  End Sub

  Public Shared ReadOnly Property Events As List(Of PublishedEvent)
    Get
      Return PlugInManager.Instance.Events
    End Get
  End Property

  ''' <summary>Options for a plan document holding one graph object per (gewerk, rkvid, hid, name).</summary>
  Public Function DocumentOptions(ParamArray objects As String()()) As PropertyPublishSessionOptions
    Dim file As String = Path.GetTempFileName()
    Dim plan As New XElement("plan", objects.Select(Function(o) New XElement("object",
      New XAttribute("gewerk", o(0)), New XAttribute("rkvid", o(1)), New XAttribute("hid", If(o.Length > 2, o(2), "")), New XAttribute("name", If(o.Length > 3, o(3), "1")))))
    plan.Save(file)
    Return New PropertyPublishSessionOptions(DS, New TableSecurityProvider(DS), New XMLDoc(file), AppSpace)
  End Function

  Public Function ProjectOptions(projectId As Integer) As PropertyPublishSessionOptions
    Return New PropertyPublishSessionOptions(DS, New TableSecurityProvider(DS), projectId, AppSpace)
  End Function

  ''' <summary>Registers the providers and publishes as the host does.</summary>
  Public Function Publish(options As PropertyPublishSessionOptions, ParamArray providers As IElementsDataProvider()) As Dictionary(Of String, List(Of PropertyValue))
    For Each provider As IElementsDataProvider In providers
      Sink.AddProvider(provider)
    Next
    Return Sink.CreateSession().Publish(options)
  End Function

  ''' <summary>The value of the named property of a room, or Nothing.</summary>
  Public Shared Function Value(result As Dictionary(Of String, List(Of PropertyValue)), key As String, name As String) As String
    If Not result.ContainsKey(key) Then Return Nothing
    Return result(key).Where(Function(p) p.Name = name).Select(Function(p) p.Value?.ToString()).LastOrDefault()
  End Function
End Class
