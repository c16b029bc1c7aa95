' Holds a version ID and its range, stored as the integer value of FMVersionRangesEnum.
Imports RKVView.FMVersionLayer

Public Class PropertyPublishVersion
    Public ReadOnly Property ID As Integer
    Public ReadOnly Property BerId As Integer
    Public Sub New(id As Integer, berId As FMVersionRangesEnum)
        Me._ID = id
        Me._BerId = CInt(berId)
    End Sub
End Class
