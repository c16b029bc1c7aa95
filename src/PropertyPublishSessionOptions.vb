Imports TORTERIO.XMLStructure.XMLDocument
Imports TORTERIO.XMLStructure
Imports DOX.Framework.Core
Imports Secure.Interface

''' <summary>
''' Optionen zur Veröffentlichung.
''' </summary>
Public Class PropertyPublishSessionOptions
    ''' <summary>Dokument, für das die Plandaten veröffentlicht werden sollen und deren Plandaten ausgewertet werden sollen. null für Veröffentlichung aller Plandaten des Projekts.</summary>
    Public Property XmlDoc As XMLDoc
    ''' <summary>Projekt, dessen Plandaten veröffentlicht werden sollen. 0 für Veröffentlichung von einem Dokument.</summary>
    Public Property ProjectId As Integer
    ''' <summary>
    ''' Filled from the project by the ProjectId constructors. The web queries use this, not
    ''' ProjectId.
    ''' </summary>
    Public Property WebPlanId As Guid
    ''' <summary>Versionen, für deren Repräsentation Infos publiziert werden sollen.</summary>
    Public Property Versions As List(Of PropertyPublishVersion)
    ''' <summary>Namen der zu berücksichtigenden Provider. Leer bedeutet, dass alle berücksichtigt werden.</summary>
    Public Property ProviderNames As List(Of String)
    ''' <summary>TORTERIODataSource auf dem momentan exportiert wird.</summary>
    Public Property DS As TORTERIODataSource
    ''' <summary>Security Provider auf dem momentan exportiert wird.</summary>
    Public Property SecProv As ISecurityProvider
    ''' <summary>Ausführungszeitpunkt.</summary>
    Public Property SysTime As Date
    ''' <summary>Anwendungskontextsession</summary>
    Public Property AppSpace As ApplicationSpace

    ''' <summary>
    ''' SysTime is the local time at construction, not at publishing. An empty ProviderNames means
    ''' all providers.
    ''' </summary>
    Public Sub New()
        _SysTime = Now()
        ProviderNames = New List(Of String)()
        Versions = New List(Of PropertyPublishVersion)()
    End Sub

    Public Sub New(ds As TORTERIODataSource)
        Call Me.New()
        Me.DS = ds
    End Sub
    Public Sub New(ds As TORTERIODataSource, secProv As ISecurityProvider)
        Call Me.New(ds)
        Me.SecProv = secProv
    End Sub
    Public Sub New(ds As TORTERIODataSource, secProv As ISecurityProvider, projectId As Integer)
        Call Me.New(ds, secProv)
        Me.ProjectId = projectId
        ' This reads the data source while constructing.
        Me.WebPlanId = FMWebPlan.SelectWebPlanIDByProjectId(ds, projectId)
    End Sub
    Public Sub New(ds As TORTERIODataSource, secProv As ISecurityProvider, projectId As Integer, appSpace As ApplicationSpace)
        Call Me.New(ds, secProv, projectId)
        Me.AppSpace = appSpace
    End Sub
    ''' <summary>
    ''' Leaves ProjectId at 0 and WebPlanId empty, so the session runs in document mode.
    ''' </summary>
    Public Sub New(ds As TORTERIODataSource, secProv As ISecurityProvider, xmlDoc As XMLDoc)
        Call Me.New(ds, secProv)
        Me.XmlDoc = xmlDoc
    End Sub
    Public Sub New(ds As TORTERIODataSource, secProv As ISecurityProvider, xmlDoc As XMLDoc, appSpace As ApplicationSpace)
        Call Me.New(ds, secProv, xmlDoc)
        Me.AppSpace = appSpace
    End Sub
    Public Sub AddProvider(provider As IElementsDataProvider)
        AddProvider(provider.Name)
    End Sub
    ''' <summary>
    ''' The first added name switches Publish from all providers to only the listed ones. Duplicates
    ''' are not checked.
    ''' </summary>
    Public Sub AddProvider(providerName As String)
        If Me.ProviderNames Is Nothing Then
            Me.ProviderNames = New List(Of String)()
        End If
        Me.ProviderNames.Add(providerName)
    End Sub
End Class
