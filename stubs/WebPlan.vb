' Stand-in for the host's web plans: a project's plan (T_WEBPLAN) and its element rows
' (T_WEBPLAN_ELEMENT) with their attributes as "KEY=VALUE" pairs separated by ";".
Imports System.Data.Common

Namespace TORTERIO.XMLStructure

  Public Class FMWebPlan

    Public Shared Function SelectWebPlanIDByProjectId(ds As TORTERIODataSource, projectId As Integer) As Guid
      Dim rows As DataTable = ds.RunQuery("SELECT ID FROM T_WEBPLAN WHERE PROJECT_ID = @projectId", New DbParameter() {ds.GetNewParameter("@projectId", projectId)})
      Return If(rows.Rows.Count > 0, CType(rows.Rows(0)("ID"), Guid), Guid.Empty)
    End Function

    ''' <summary>The plan's area rows of one trade.</summary>
    Public Shared Function GetTAreas(ds As TORTERIODataSource, webPlanId As Guid, gewerkId As Integer) As DataTable
      Return GetAttributes(ds, webPlanId, gewerkId)
    End Function

    ''' <summary>The plan's element rows of one trade; 0 means all trades.</summary>
    Public Shared Function GetAttributes(ds As TORTERIODataSource, webPlanId As Guid, gewerkId As Integer) As DataTable
      Return ds.RunQuery("SELECT ProjectID, RKV_ID, RKV_KEY, HID, GEWERK_ID, ATTRIBUTES FROM T_WEBPLAN_ELEMENT WHERE WEBPLAN_ID = @webPlanId AND (@gewerkId = 0 OR GEWERK_ID = @gewerkId) ORDER BY RKV_ID",
                         New DbParameter() {ds.GetNewParameter("@webPlanId", webPlanId), ds.GetNewParameter("@gewerkId", gewerkId)})
    End Function

    Public Shared Function AttributesToDictonary(attributes As String) As Dictionary(Of String, String)
      Dim result As New Dictionary(Of String, String)
      For Each pair As String In attributes.Split(";"c, StringSplitOptions.RemoveEmptyEntries)
        Dim parts As String() = pair.Split("="c, 2)
        result(parts(0).Trim()) = If(parts.Length > 1, parts(1).Trim(), String.Empty)
      Next
      Return result
    End Function
  End Class

End Namespace
