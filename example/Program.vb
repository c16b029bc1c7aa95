' The host's part: opens a stand-in data source, registers every provider of the library in one
' sink, publishes a plan document or a project, and prints the properties and platform events.
' Usage: DATA.sql (PLAN.xml | PROJECTID) [PROVIDER ...] [KEY=VALUE ...]
Imports DOX.Framework.Core
Imports Secure.Interface
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure.XMLDocument

Module Program

  ''' <summary>
  ''' Returns the process exit code: 2 when fewer than two arguments are given, otherwise 0 once the
  ''' properties and events have been printed.
  ''' </summary>
  Function Main(args As String()) As Integer
    If args.Length < 2 Then
      Console.Error.WriteLine("Usage: DATA.sql (PLAN.xml | PROJECTID) [PROVIDER ...] [KEY=VALUE ...]")
      Return 2
    End If
    Dim ds As New TORTERIODataSource()
    ' schema.sql is read from the program's own folder and runs before the script named in the
    ' first argument, so that script works on the tables it sets up.
    ds.ExecuteScript(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")))
    ds.ExecuteScript(File.ReadAllText(args(0)))
    Dim secProv As New TableSecurityProvider(ds)
    Dim appSpace As New ApplicationSpace(ds)
    Dim projectId As Integer
    Dim options As PropertyPublishSessionOptions
    ' A second argument that parses as an integer, such as "42", selects project 42; anything
    ' else, such as "plan.xml", is loaded as a plan document.
    If Integer.TryParse(args(1), projectId) Then
      options = New PropertyPublishSessionOptions(ds, secProv, projectId, appSpace)
    Else
      options = New PropertyPublishSessionOptions(ds, secProv, New XMLDoc(args(1)), appSpace)
    End If

    Dim sink As New PropertyDataDataSink()
    Dim doxGlobal As New DOXGlobalDataProvider()
    ' The DOX provider is not registered on its own; it is reached through doxGlobal, which is
    ' registered like the other providers.
    doxGlobal.DOXDataProviders.Add(New DOXDataProvider())
    For Each provider As IElementsDataProvider In New IElementsDataProvider() {
        New BELDataProvider(), New BegehungDataProvider(), New BestDataProvider(), New BestFuhrparkDataProvider(),
        New BHFDataProvider(), doxGlobal, New FLDataProvider(), New ITDocDataProvider(), New KOSTDataProvider(),
        New MarkupDataProvider(), New LIGDataProvider(), New MFDataProvider(), New PARKDataProvider(),
        New TuerSchildDataProvider(), New ReinDataProvider(), New SMDataProvider(), New TELDataProvider()}
      sink.AddProvider(provider)
    Next
    ' Arguments are split at the first "=" only, so "A=b=c" sets A to "b=c". Arguments without "="
    ' are added to the options as provider names.
    For Each arg As String In args.Skip(2)
      If arg.Contains("=") Then
        Dim parts As String() = arg.Split("="c, 2)
        PropertyService.Set(parts(0), parts(1))
      Else
        options.AddProvider(arg)
      End If
    Next

    Dim result As Dictionary(Of String, List(Of PropertyValue)) = sink.CreateSession().Publish(options)
    ' Keys are printed in ordinal order, and each key's values in list order, so the output for
    ' the same input is repeatable.
    For Each key As String In result.Keys.OrderBy(Function(k) k, StringComparer.Ordinal)
      For Each value As PropertyValue In result(key)
        Console.WriteLine($"{key}{vbTab}{value.ToJson()}")
      Next
    Next
    ' Events published on the platform are printed after the properties. Only data of type
    ' Dictionary(Of String, PropertyValue) gets its values printed; other events print just their
    ' header line.
    For Each published As PublishedEvent In PlugInManager.Instance.Events
      Console.WriteLine($"event{vbTab}{published.Receiver}{vbTab}{published.Sender}{vbTab}{published.Key}")
      Dim values = TryCast(published.Data, Dictionary(Of String, PropertyValue))
      If values IsNot Nothing Then
        For Each value As PropertyValue In values.Values
          Console.WriteLine($"{vbTab}{value.ToJson()}")
        Next
      End If
    Next
    Return 0
  End Function

End Module
