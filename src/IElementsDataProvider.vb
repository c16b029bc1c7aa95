''' <summary>
''' Toplevel-Interface für Datenproviders.
''' </summary>
Public Interface IElementsDataProvider
    ''' <summary>Gibt eine Sprach-neutralen Namen zurück.</summary>
    ReadOnly Property Name() As String
    ''' <summary>Gibt den Displaynamen für Config-Oberflaeche zurück.</summary>
    ReadOnly Property ProvidedName() As String
    ''' <summary>Gibt den Displaynamen für Kopfdaten-Maske oder Datafield-Browser in Kopfdaten zurück.</summary>
    ReadOnly Property ProvidedName2() As String
    ''' <summary>Gibt den Displaynamen für Datenprovider-Sort-Order-Maske zurück.</summary>
    ReadOnly Property ProvidedName3() As String
    ''' <summary>True für Kontext-Menüeintrag "Datenprovider ausführen...".</summary>
    ReadOnly Property SupportsQuery() As Boolean
    ''' <summary>True für Kontext-Menüeintrag "Datenprovider per Data ausführen...".</summary>
    ReadOnly Property SupportsPublishDataByData() As Boolean
    ''' <summary>True für Kontext-Menüeintrag "Datenprovider per Document ausführen...".</summary>
    ReadOnly Property SupportsPublishDataByDoc() As Boolean
    ''' <summary>True für Kontext-Menüeintrag "PublishAll".</summary>
    ReadOnly Property SupportsPulishAll() As Boolean
    ''' <summary>True für Kontext-Menüeintrag "Publish ProjectID".</summary>
    ReadOnly Property SupportsPulishAllProjectID() As Boolean
    ''' <summary>
    ''' Query entry point, with the session as context. The result type is up to the provider.
    ''' </summary>
    Function QueryData(ByVal session As PropertyPublishSession) As Object
    Function PublishData(ByVal session As PropertyPublishSession, ByVal data As IList) As Integer
    Function PublishData(ByVal session As PropertyPublishSession) As Integer
    ''' <summary>
    ''' Publish calls this for each selected provider right after clearing that provider's sink
    ''' data. Publish does not use the returned count.
    ''' </summary>
    Function PublishAll(ByVal session As PropertyPublishSession) As Integer
End Interface
