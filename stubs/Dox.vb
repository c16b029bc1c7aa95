' Stand-in for the document framework (DOX.Framework.Core): object types with their fields,
' elements indexed in torterio_dox.pidx, their assignments to rooms and their field values.

Namespace DOX.Framework.Core

  Public Enum PIDXEntryState
    Assigned = 10
  End Enum

  Public Class HID
    Public ReadOnly Property Text As String
    Public Sub New(text As String)
      Me.Text = text
    End Sub
    Public Overrides Function ToString() As String
      Return Text
    End Function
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

  Public Class DoxSecurityProvider
    Public Function IsHidAssigned(hid As String) As Boolean
      Throw New NotImplementedException()
    End Function
  End Class

  Public Class ApplicationSpace
    Public ReadOnly Property ObjectTypes As New Dictionary(Of Guid, ObjectType)
    Public ReadOnly Property SecurityProvider As New DoxSecurityProvider
  End Class

  Public Class PIDXEntry
    Public Property TypeId As Guid
    Public Shared Function FromRow(row As DataRow, appSpace As ApplicationSpace) As PIDXEntry
      Throw New NotImplementedException()
    End Function
  End Class

  Public Class DataElements
    Public Shared Function SelectAssignedElementsData(ds As TORTERIO.TORTERIODataSource, appSpace As ApplicationSpace, ids As String(), flag As Boolean) As DataSet
      Throw New NotImplementedException()
    End Function
    Public Shared Function SelectElement(ds As TORTERIO.TORTERIODataSource, hid As HID, filter As String) As PIDXEntry
      Throw New NotImplementedException()
    End Function
    Public Shared Function SelectFullElement(ds As TORTERIO.TORTERIODataSource, appSpace As ApplicationSpace, entry As PIDXEntry) As DataRow
      Throw New NotImplementedException()
    End Function
  End Class

  Public Class DataTypes
    Public Shared Function GetCategoryPerElement(ds As TORTERIO.TORTERIODataSource, appSpace As ApplicationSpace) As Dictionary(Of String, String)
      Throw New NotImplementedException()
    End Function
  End Class

End Namespace
