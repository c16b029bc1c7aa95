' Collects, for each requested element id, the names of components assigned to it from one
' component table, and publishes them as a single sorted, line-separated property. PublishAll is
' the only working path. It fetches assigned-element data as a DataSet, loads the full record of
' each matching row, keeps only those whose state is Assigned, and then sends one property set per
' id through PlugInManager to the data collector address.
Imports TORTERIO.PlugInLib
Imports DOX

Public Class ITDocDataProvider
    Implements IElementsDataProvider

#Region "Private Properties"

    Private Const DOXAddress As String = "DOX_ITDoc"
    Private Const DataCollectorAddress As String = "TORTERIOPlugIn.DRARALIODataCollector"
    Private Const PropertyColorAddress As String = "Eigenschaftenfärbung"

    ''' <summary>
    ''' The stored names are lowercase and table names are lowercased before lookup, so matching
    ''' ignores case.
    ''' </summary>
    Private TABLENAMES As New List(Of String)(New String() {"TABLE_OT_IT_KOMPONENTE".ToLower()})

#End Region

#Region "IElementsDataProvider"

    Public ReadOnly Property Name As String Implements IElementsDataProvider.Name
        Get
            Return "ITDocDataProvider"
        End Get
    End Property

    Public ReadOnly Property ProvidedName As String Implements IElementsDataProvider.ProvidedName
        Get
            Return String.Empty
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


    ''' <summary>
    ''' Returns -1 when no DataSet comes back, and 0 otherwise, including after a logged exception.
    ''' If GesIds is Nothing, the NullReferenceException is caught and logged.
    ''' </summary>
    Public Function PublishAll(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
        Try
            If session.GesIds.Count > 0 Then
                Dim ds As DataSet = Framework.Core.DataElements.SelectAssignedElementsData(session.DS, session.Appspace, session.GesIds.ToArray(), True)
                If ds Is Nothing Then
                    Return -1
                End If

                Dim data As New Dictionary(Of String, List(Of String))

                For Each tbl As DataTable In ds.Tables
                    If TABLENAMES.Contains(tbl.TableName.ToLower) Then
                        For Each row As DataRow In tbl.Rows
                            Dim assignedRkvid As String = row("ASSIGNED_RKVID").ToString()
                            ' The key is created before the state check, so an id whose rows are
                            ' all unassigned is still published, with an empty string.
                            If Not data.ContainsKey(assignedRkvid) Then
                                data.Add(assignedRkvid, New List(Of String))
                            End If

                            Dim lst As List(Of String) = data(assignedRkvid)
                            ' Each row triggers a separate full-element lookup to read STATE and
                            ' NAME_EXPR.
                            Dim fullrow As DataRow = Framework.Core.DataElements.SelectFullElement(session.DS, session.Appspace, Framework.Core.PIDXEntry.FromRow(row, Nothing))
                            If fullrow("STATE") = Framework.Core.PIDXEntryState.Assigned Then
                                ' Trailing padding is trimmed, so padded names sort and join
                                ' cleanly.
                                lst.Add(fullrow("NAME_EXPR").ToString.TrimEnd())
                            End If
                        Next
                    End If
                Next

                For Each gesid As String In data.Keys
                    ' Names are sorted per id before joining; for example, ["Server2","Drucker"]
                    ' becomes "Drucker" and "Server2" separated by CRLF.
                    data(gesid).Sort()
                    Dim publprop As New Dictionary(Of String, PropertyValue)
                    ' The dictionary key is "Key", while the property's own name is "Geraete".
                    ' Consumers read the PropertyValue itself.
                    publprop.Add("Key", New PropertyValue("Geraete", Join(data(gesid).ToArray, vbCrLf), "Geräte", "IT-Verwaltung", "", GetType(String).FullName))
                    PlugInManager.Instance.PublishInformation(DataCollectorAddress, DOXAddress, gesid, publprop)
                Next
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(ITDocDataProvider), "Error while publishing itdoc data.", ex)
        End Try

        Return 0
    End Function

    Public Function PublishData(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData
        Throw New NotImplementedException()
    End Function

    Public Function PublishData(session As PropertyPublishSession, data As IList) As Integer Implements IElementsDataProvider.PublishData
        Throw New NotImplementedException()
    End Function

    Public Function QueryData(session As PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData
        Throw New NotImplementedException()
    End Function

    Public ReadOnly Property SupportsPublishDataByData As Boolean Implements IElementsDataProvider.SupportsPublishDataByData
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsPublishDataByDoc As Boolean Implements IElementsDataProvider.SupportsPublishDataByDoc
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsPulishAll As Boolean Implements IElementsDataProvider.SupportsPulishAll
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsQuery As Boolean Implements IElementsDataProvider.SupportsQuery
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsPulishAllProjectID As Boolean Implements IElementsDataProvider.SupportsPulishAllProjectID
        Get
            Return True
        End Get
    End Property

#End Region

End Class
