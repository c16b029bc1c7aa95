' Stand-in for the document framework (DOX.Framework.Core): object types with their fields
' (torterio_dox.OBJECT_TYPE, OBJECT_TYPE_FIELD), elements indexed in torterio_dox.pidx, their
' assignments to rooms (ELEMENT_ASSIGN) and their field values (ELEMENT_VALUE).
Imports System.Data.Common
Imports TORTERIO

Namespace DOX.Framework.Core

  Public Enum PIDXEntryState
    Assigned = 10
  End Enum

  Public Class HID
    Public ReadOnly Property Text As String
    Public Sub New(text As String)
      Me.Text = text
    End Sub
  End Class

  Public Class ObjectTypeFieldDefinition
    Public Property Name As String
    Public Property DisplayName As String
    Public Property Category As String
    Public Property Type As String
    Public Property SortOrder As Integer
    Public Property IsProperty As Boolean
    Public Property IsAggreation As Boolean
  End Class

  Public Class ObjectType
    Public Property TypeId As Guid
    Public Property TableName As String
    ''' <summary>The element's name built from its fields, e.g. "{NAME} ({SERIAL})"; empty for none.</summary>
    Public Property NameExpression As String
    Public ReadOnly Property Fields As New Dictionary(Of String, ObjectTypeFieldDefinition)
    Public ReadOnly Property HasFields As Boolean
      Get
        Return Fields.Count > 0
      End Get
    End Property
    Public ReadOnly Property HasAggregations As Boolean
      Get
        Return Fields.Values.Any(Function(f) f.IsAggreation)
      End Get
    End Property
  End Class

  ''' <summary>A HID is assigned to the user unless torterio_dox.SEC_HID says otherwise.</summary>
  Public Class DoxSecurityProvider
    Private ReadOnly m_DS As TORTERIODataSource
    Public Sub New(ds As TORTERIODataSource)
      m_DS = ds
    End Sub
    Public Function IsHidAssigned(hid As String) As Boolean
      Dim rows As DataTable = m_DS.RunQuery("SELECT ASSIGNED FROM torterio_dox.SEC_HID WHERE HID = @hid", New DbParameter() {m_DS.GetNewParameter("@hid", hid)})
      Return rows.Rows.Count = 0 OrElse CBool(rows.Rows(0)("ASSIGNED"))
    End Function
  End Class

  Public Class ApplicationSpace
    Public ReadOnly Property ObjectTypes As New Dictionary(Of Guid, ObjectType)
    Public ReadOnly Property SecurityProvider As DoxSecurityProvider

    ''' <summary>Loads the object types and their fields from the data.</summary>
    Public Sub New(ds As TORTERIODataSource)
      SecurityProvider = New DoxSecurityProvider(ds)
      For Each row As DataRow In ds.RunQuery("SELECT TYPE_UID, TABLE_NAME, NAME_EXPRESSION FROM torterio_dox.OBJECT_TYPE").Rows
        ObjectTypes.Add(row("TYPE_UID"), New ObjectType With {.TypeId = row("TYPE_UID"), .TableName = row("TABLE_NAME").ToString(), .NameExpression = row("NAME_EXPRESSION").ToString()})
      Next
      For Each row As DataRow In ds.RunQuery("SELECT * FROM torterio_dox.OBJECT_TYPE_FIELD ORDER BY SORT_ORDER").Rows
        ObjectTypes(row("TYPE_UID")).Fields.Add(row("NAME"), New ObjectTypeFieldDefinition With {
          .Name = row("NAME"), .DisplayName = row("DISPLAY_NAME").ToString(), .Category = row("CATEGORY").ToString(), .Type = row("DATA_TYPE").ToString(),
          .SortOrder = row("SORT_ORDER"), .IsProperty = row("IS_PROPERTY"), .IsAggreation = row("IS_AGGREGATION")})
      Next
    End Sub
  End Class

  Public Class PIDXEntry
    Public Property Hid As String
    Public Property TypeId As Guid

    Public Shared Function FromRow(row As DataRow, appSpace As ApplicationSpace) As PIDXEntry
      Return New PIDXEntry With {.Hid = row("HID").ToString(), .TypeId = row("TYPE_UID")}
    End Function
  End Class

  Public Class DataElements

    Private Const ElementColumns As String = "SELECT p.uid AS UID, p.HID, p.TYPE_UID, p.STATE, p.Name AS NAME"

    ''' <summary>
    ''' One table per object type (named by its table name): the elements assigned to rooms
    ''' whose RKV id starts with one of the ids, with their field values.
    ''' </summary>
    Public Shared Function SelectAssignedElementsData(ds As TORTERIODataSource, appSpace As ApplicationSpace, ids As String(), flag As Boolean) As DataSet
      Dim result As New DataSet()
      For Each type As ObjectType In appSpace.ObjectTypes.Values
        Dim parameters As New List(Of DbParameter) From {ds.GetNewParameter("@type", type.TypeId)}
        For Each id As String In ids
          parameters.Add(ds.GetNewParameter("@id" & parameters.Count, id))
        Next
        Dim condition As String = String.Join(" OR ", parameters.Skip(1).Select(Function(p) $"a.RKV_ID LIKE {p.ParameterName} || '%'").DefaultIfEmpty("0"))
        Dim table As DataTable = ds.RunQuery(ElementColumns & ", a.RKV_ID AS ASSIGNED_RKVID, a.ASGTYPE_NAME FROM torterio_dox.pidx p " &
                                             "JOIN torterio_dox.ELEMENT_ASSIGN a ON a.ELEMENT_UID = p.uid WHERE p.TYPE_UID = @type AND (" & condition & ") ORDER BY a.RKV_ID, p.HID",
                                             parameters.ToArray())
        table.TableName = type.TableName
        AddFieldValues(ds, type, table)
        result.Tables.Add(table)
      Next
      Return result
    End Function

    ''' <summary>The index entry of the element with that HID, or Nothing.</summary>
    Public Shared Function SelectElement(ds As TORTERIODataSource, hid As HID, filter As String) As PIDXEntry
      Dim rows As DataTable = ds.RunQuery("SELECT HID, TYPE_UID FROM torterio_dox.pidx WHERE HID = @hid", New DbParameter() {ds.GetNewParameter("@hid", hid.Text)})
      Return If(rows.Rows.Count > 0, PIDXEntry.FromRow(rows.Rows(0), Nothing), Nothing)
    End Function

    ''' <summary>The element's row with its state, name expression and field values.</summary>
    Public Shared Function SelectFullElement(ds As TORTERIODataSource, appSpace As ApplicationSpace, entry As PIDXEntry) As DataRow
      Dim table As DataTable = ds.RunQuery(ElementColumns & " FROM torterio_dox.pidx p WHERE p.HID = @hid", New DbParameter() {ds.GetNewParameter("@hid", entry.Hid)})
      AddFieldValues(ds, appSpace.ObjectTypes(entry.TypeId), table)
      Return table.Rows(0)
    End Function

    ''' <summary>Adds the type's field columns (aggregations with their _Value) and NAME_EXPR.</summary>
    Private Shared Sub AddFieldValues(ds As TORTERIODataSource, type As ObjectType, table As DataTable)
      For Each field As ObjectTypeFieldDefinition In type.Fields.Values
        If Not table.Columns.Contains(field.Name) Then table.Columns.Add(field.Name, GetType(String))
        If field.IsAggreation Then table.Columns.Add(field.Name & "_Value", GetType(String))
      Next
      table.Columns.Add("NAME_EXPR", GetType(String))
      For Each row As DataRow In table.Rows
        For Each value As DataRow In ds.RunQuery("SELECT FIELD_NAME, VALUE, AGG_VALUE FROM torterio_dox.ELEMENT_VALUE WHERE ELEMENT_UID = @uid",
                                                 New DbParameter() {ds.GetNewParameter("@uid", row("UID"))}).Rows
          If type.Fields.ContainsKey(value("FIELD_NAME")) Then
            row(value("FIELD_NAME")) = value("VALUE")
            If type.Fields(value("FIELD_NAME")).IsAggreation Then row(value("FIELD_NAME") & "_Value") = value("AGG_VALUE")
          End If
        Next
        Dim name As String = If(type.NameExpression = String.Empty, row("NAME").ToString(), type.NameExpression)
        For Each column As DataColumn In table.Columns
          name = name.Replace("{" & column.ColumnName & "}", row(column).ToString())
        Next
        row("NAME_EXPR") = name
      Next
    End Sub
  End Class

  Public Class DataTypes
    ''' <summary>The categories set on elements, keyed "HID__TYPE_UID".</summary>
    Public Shared Function GetCategoryPerElement(ds As TORTERIODataSource, appSpace As ApplicationSpace) As Dictionary(Of String, String)
      Return ds.RunQuery("SELECT HID, TYPE_UID, CATEGORY FROM torterio_dox.pidx WHERE CATEGORY IS NOT NULL").Rows.Cast(Of DataRow)().
        ToDictionary(Function(r) r("HID").ToString() & "__" & r("TYPE_UID").ToString(), Function(r) r("CATEGORY").ToString())
    End Function
  End Class

End Namespace
