' Publishes property data for one document or one project through a sink of providers. Publish
' stores the options, empties the element cache, fills GesIds from the document's rooms or the
' project's web-plan areas, then clears the sink data for each selected provider and calls its
' PublishAll with this session. Element lookups read from PlanElementCache, which Publish resets
' on every run. IsWeb chooses the data source. Before Publish sets the options, IsWeb is Nothing
' and an uncached lookup returns Nothing.
Imports TORTERIO.XMLStructure.XMLDocument
Imports DOX.Framework.Core
Imports Secure.Interface
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL.Common
Imports System.Data

''' <summary>
''' Objekt zur Veröffentlichung von Propertydaten
''' </summary>
Public Class PropertyPublishSession
    ''' <summary>Ziel-Senke.</summary>
    Protected m_Sink As PropertyDataDataSink
    ''' <summary>Veröffentlichungsoptionen.</summary>
    Protected m_Options As PropertyPublishSessionOptions

    Public ReadOnly Property Sink As PropertyDataDataSink
        Get
            Return m_Sink
        End Get
    End Property
    Public ReadOnly Property Options As PropertyPublishSessionOptions
        Get
            Return m_Options
        End Get
    End Property
    Public Property GesIds() As List(Of String)

    ''' <summary>
    ''' Keyed by trade ID. Key 0 holds all elements, and once it exists the other keys are filtered
    ''' from it. Each Publish clears it, so no elements of an earlier run's document or project stay.
    ''' </summary>
    Public ReadOnly Property PlanElementCache As Dictionary(Of Integer, List(Of PlanObject))
    ''' <summary>
    ''' Joins GesIds with commas, and with escaped set wraps each ID in single quotes: {"A","B"}
    ''' gives "'A','B'", or "A,B" unescaped. A Nothing or empty list gives an empty string.
    ''' </summary>
    Public ReadOnly Property GesIDsStr(escaped As Boolean) As String
        Get
            Dim result As String = String.Empty
            If GesIds?.Count > 0 Then
                If escaped Then
                    result = "'" & String.Join("','", GesIds) & "'"
                Else
                    result = String.Join(",", GesIds)
                End If
            End If
            Return result
        End Get
    End Property
    Public ReadOnly Property DS As TORTERIODataSource
        Get
            Return Options?.DS
        End Get
    End Property
    Public ReadOnly Property SecProv As ISecurityProvider
        Get
            Return Options?.SecProv
        End Get
    End Property
    Public ReadOnly Property Appspace As ApplicationSpace
        Get
            Return Options?.AppSpace
        End Get
    End Property
    ''' <summary>Gibt TRUE zurück, falls die Optionen das XmlDoc nicht setzen und ProjectId gefüllt ist. False, falls XmlDoc gesetzt ist, sonst Nothing.</summary>
    Public ReadOnly Property IsWeb As Boolean?
        Get
            ' A set XmlDoc wins over ProjectId. With no options, or with neither a document nor a
            ' positive project ID, the result stays Nothing, so LogPublishAll logs nothing and an
            ' uncached element lookup returns Nothing.
            Dim result As Boolean?
            result = Nothing
            If Options IsNot Nothing Then
                If Options.XmlDoc IsNot Nothing Then
                    result = False
                ElseIf Options.XmlDoc Is Nothing AndAlso Options.ProjectId > 0 Then
                    result = True
                End If
            End If
            Return result
        End Get
    End Property

    Friend Sub New(sink As PropertyDataDataSink)
        m_Sink = sink
        ' The cache is created once here and reused by every Publish call on this session, which
        ' only clears it.
        _PlanElementCache = New Dictionary(Of Integer, List(Of PlanObject))
    End Sub
    Public Function Publish(options As PropertyPublishSessionOptions) As Dictionary(Of String, List(Of PropertyValue))
        ' The options must be stored and the cache cleared before anything else, because DS, IsWeb
        ' and the element lookups all read m_Options.
        m_Options = options
        PlanElementCache.Clear()
        GesIds = New List(Of String)()
        If options.XmlDoc IsNot Nothing Then
            Dim floorIDs As String() = ObjectKeyProvider.GetFloorIds_FromROOMs_Arr(options.XmlDoc)
            If floorIDs IsNot Nothing AndAlso floorIDs.Length > 0 Then
                GesIds = New List(Of String)(floorIDs)
            End If
        ElseIf options.ProjectId > 0 Then
            ' Web path: keeps only RKV_ID values longer than 13 characters, cut to their first 14
            ' and made distinct. A 16-character ID "ABCDEFGHIJKLMNOP" becomes "ABCDEFGHIJKLMN".
            Dim tables As DataTable = FMWebPlan.GetTAreas(DS, options.WebPlanId, 49)
            If tables?.Rows.Count > 0 Then
                GesIds = (From tRow In tables Where tRow("RKV_ID").ToString.Length > 13 Select tRow("RKV_ID").ToString.Substring(0, 14)).Distinct.ToList
            End If
        End If
        If options.ProviderNames Is Nothing Then
            ' A missing list becomes empty, which selects every provider. This changes the
            ' caller's options object.
            options.ProviderNames = New List(Of String)()
        End If

        For Each prov As IElementsDataProvider In m_Sink.Providers.Values
            If options.ProviderNames.Count = 0 OrElse options.ProviderNames.Contains(prov.Name) Then
                ' The sink data of a provider is cleared before it republishes, so it holds only
                ' this run's results. The counts that PublishAll returns are not used.
                m_Sink.ClearData(prov)
                prov.PublishAll(Me)
            End If
        Next
        Return m_Sink.GetProperties()
    End Function
    Friend Sub LogPublishAll(provider As IElementsDataProvider)
        If IsWeb.HasValue Then
            If IsWeb Then
                LogHandler.LogDebug(provider.GetType, "provider PublishAll mit ProjectID:" & Options.ProjectId)
            Else
                LogHandler.LogDebug(provider.GetType, "provider PublishAll mit Dokument:" & Options.XmlDoc.XMLPath)
            End If
        End If
    End Sub

    Public Function GetAllElements() As List(Of PlanObject)
        ' Key 0 stands for all elements of every trade.
        Return GetElementsByGewerkID(0)
    End Function

    ''' <summary>
    ''' Concatenates the lists for each ID in order. A repeated ID, or 0 next to other IDs, makes
    ''' the same elements appear more than once.
    ''' </summary>
    Public Function GetElementsByGewerkID(gewerkIDs As Integer()) As List(Of PlanObject)
        Dim result As New List(Of PlanObject)
        For Each gewerkId As Integer In gewerkIDs
            Dim objs As List(Of PlanObject) = GetElementsByGewerkID(gewerkId)
            If objs?.Count > 0 Then
                result.AddRange(objs)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Gibt alle Elemente zum Gewerk zurück (0 für alle) und legt sie im Cache ab.
    ''' </summary>
    Public Function GetElementsByGewerkID(gewerkID As Integer) As List(Of PlanObject)
        ' PlanElementCache mit key 0 beinhaltet alle Objekte.
        If PlanElementCache.ContainsKey(gewerkID) Then
            Return PlanElementCache(gewerkID)
        ElseIf PlanElementCache.ContainsKey(0) Then
            ' Derives the trade list from the key-0 list and caches it. If key 0 holds five
            ' elements, two of them with GewerkID 3, key 3 gets those two same instances.
            Dim result As New List(Of PlanObject)
            For Each plObj As PlanObject In PlanElementCache(0)
                If plObj.GewerkID = gewerkID Then
                    result.Add(plObj)
                End If
            Next
            PlanElementCache.Add(gewerkID, result)
            Return PlanElementCache(gewerkID)
        ElseIf IsWeb.HasValue Then
            ' Loads from the source. The web path passes the trade ID to GetAttributes. The
            ' document path keeps graph objects of that trade, or all of them for 0.
            Dim solutionObjects As New List(Of PlanObject)
            If IsWeb Then
                Dim tables As DataTable = FMWebPlan.GetAttributes(Options.DS, Options.WebPlanId, gewerkID)
                If tables?.Rows.Count > 0 Then
                    For Each tableRow As DataRow In tables.Rows
                        solutionObjects.Add(New PlanObject(tableRow))
                    Next
                End If

            Else
                Dim solutions As IEnumerable(Of ISHGBase) = Options.XmlDoc.GraphDoc.GraphObjects.Cast(Of ISHGBase)().Where(Function(base) base.GewerkID = gewerkID OrElse gewerkID = 0)
                If solutions IsNot Nothing AndAlso solutions.Count > 0 Then
                    For Each obj As ISHGBase In solutions
                        solutionObjects.Add(New PlanObject(obj))
                    Next
                End If
            End If
            ' The cached list itself is returned, so a caller that changes it also changes later
            ' lookups.
            PlanElementCache.Add(gewerkID, solutionObjects)
            Return PlanElementCache(gewerkID)
        Else
            ' Nothing is not cached, so a later call after options are set still loads.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Füllt für jeden WebPlanElement alle Attribute.
    ''' </summary>
    Public Function GetDefaultProperties(showEmpty As Boolean) As Dictionary(Of String, List(Of PropertyValue))
        ' Results are grouped by RKVKEY. Elements without attributes add no key, and elements
        ' sharing a key have their values appended to one list.
        Dim result As New Dictionary(Of String, List(Of PropertyValue))
        Dim attributes As List(Of PlanObject) = GetAllElements()
        If attributes?.Count > 0 Then
            For Each attribute As PlanObject In attributes
                If attribute.Attributes?.Count > 0 Then
                    If Not result.ContainsKey(attribute.RKVKEY) Then
                        result.Add(attribute.RKVKEY, New List(Of PropertyValue))
                    End If
                    If showEmpty Then
                        ' Appends, so a shared RKVKEY gets the attributes of all its elements, as
                        ' in the filtered branch below.
                        result(attribute.RKVKEY).AddRange(attribute.Attributes.Values)
                    Else
                        For Each propValue As PropertyValue In attribute.Attributes.Values
                            ' Without showEmpty, values that are Nothing or whose ToString is
                            ' empty are left out.
                            If propValue.Value IsNot Nothing AndAlso propValue.Value.ToString <> String.Empty Then
                                result(attribute.RKVKEY).Add(propValue)
                            End If
                        Next
                    End If
                End If
            Next
        End If
        Return result
    End Function

End Class
