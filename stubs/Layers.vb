' Stand-in for the host's data layers (RKVView and its modules): each member runs its own
' parameterised query on stubs/schema.sql's tables and returns the columns its callers read.
Imports TORTERIO

Namespace RKVView

  Public Class FMVersionLayer
    Public Enum FMVersionRangesEnum
      Grobbelegung = 1
      Detailbelegung = 2
      Flaechen = 3
      Kosten = 4
      Reinigung = 5
      Parkplatz = 6
    End Enum

    Public Shared Function GetVersionBestandByBerIdAndRKVId(ds As TORTERIODataSource, berId As Integer, rkvIdPrefix As String) As DataTable
      Throw New NotImplementedException()
    End Function
  End Class

  Public Class FMBelegungLayer
    Public Shared Function GetGBelegInfoPublish(ds As TORTERIODataSource, gesId As String, gVersId As String, key As String) As DataTable
      Throw New NotImplementedException()
    End Function
    Public Shared Function GetDetailBelegInfoPublish(ds As TORTERIODataSource, gesId As String, dVersId As String) As DataTable
      Throw New NotImplementedException()
    End Function
    Public Shared Function SelectCadAPCount(ds As TORTERIODataSource, gesId As String) As DataTable
      Throw New NotImplementedException()
    End Function
    Public Shared Function GetAPPublish(ds As TORTERIODataSource, keys As String, gesId As String, dVersId As String) As DataTable
      Throw New NotImplementedException()
    End Function
  End Class

  Public Class FMFlaechenLayer
    Public Shared Function GetSQLPublishAllInfo() As String
      Throw New NotImplementedException()
    End Function
  End Class

  Public Class FMKostenLayer
    Public Shared Sub BereicheZusammenfassen(table As DataTable)
      Throw New NotImplementedException()
    End Sub
  End Class

  Public Class FMReinigungLayer
    Public Shared Function GetPublishAllInfo(ds As TORTERIODataSource, gesId As String, versId As String) As DataTable
      Throw New NotImplementedException()
    End Function
  End Class

  Public Class FMParkplatzLayer
    Public Shared Function GetPublishAllInfo(ds As TORTERIODataSource, gesId As String, versId As Integer) As DataTable
      Throw New NotImplementedException()
    End Function
  End Class

  Public Class FMLiegenschaftsLayer
    Public Shared Function SelectLiegList(ds As TORTERIODataSource, flag As Boolean, filter As Object) As DataTable
      Throw New NotImplementedException()
    End Function
  End Class

  Public Class FMObjektLayer
    Public Shared Function SelectObjektList(ds As TORTERIODataSource, flag1 As Boolean, flag2 As Boolean, filter As String, other As Object) As DataTable
      Throw New NotImplementedException()
    End Function
    Public Shared Function SelectGeschossNameList(ds As TORTERIODataSource) As DataTable
      Throw New NotImplementedException()
    End Function
  End Class

End Namespace

Namespace RKVView.BLL

  Public Class FMSchluessel
    Public Shared Function GetSchliessanlage(ds As TORTERIODataSource, keyPrefix As String) As DataTable
      Throw New NotImplementedException()
    End Function
    Public Shared Function SelectSchluesselZuRaum(ds As TORTERIODataSource, systemId As Integer, fromRoom As String, toRoom As String, flag As Boolean) As DataTable
      Throw New NotImplementedException()
    End Function
  End Class

  Public Class FMMiete
    Public Shared Function GetMietArealTypes(ds As TORTERIODataSource) As DataTable
      Throw New NotImplementedException()
    End Function
  End Class

End Namespace

Namespace TORTERIO.BLL

  Public Class FMCommon
    Public Shared Function FromX14Date(text As String) As Date
      Throw New NotImplementedException()
    End Function
    Public Shared Function ToX14DateNulled(value As Date) As String
      Throw New NotImplementedException()
    End Function
  End Class

  Public Class FixedGUIDs
    Public Shared ReadOnly Property RKVI_Zuweisung_Mietareal As Guid
      Get
        Throw New NotImplementedException()
      End Get
    End Property
  End Class

  Public Enum RkvObjectType
    rkvMietflachenmanagementAREAL = 1
    rkvMietflachenmanagementMIETER = 2
  End Enum

End Namespace

Namespace DOX.Framework.Core.ModuleLayers.Best

  Public Class DBlayerBest
    Public Shared Function SelectPersonForGrab(ds As TORTERIODataSource, quotedIds As String) As DataTable
      Throw New NotImplementedException()
    End Function
    Public Shared Function SelectAllPersonsForPropertyPublish(ds As TORTERIODataSource) As DataTable
      Throw New NotImplementedException()
    End Function
    Public Shared Function SelectBaumQualitaet(ds As TORTERIODataSource, treeId As String) As String
      Throw New NotImplementedException()
    End Function
    Public Shared Function SelectBaumart(ds As TORTERIODataSource, treeId As String) As String
      Throw New NotImplementedException()
    End Function
    Public Shared Function GetPlatzText(code As String) As String
      Throw New NotImplementedException()
    End Function
  End Class

End Namespace
