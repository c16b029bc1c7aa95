' Stand-in for the host's plan document: an XML file whose elements each describe one graph
' object (attributes gewerk, rkvid, hid, name).
Imports System.Xml.Linq

Namespace TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects

  Public Interface ISHGBase
    ReadOnly Property GewerkID As Integer
    ReadOnly Property RKVId As String
    ReadOnly Property HID As String
    ReadOnly Property Name As String
  End Interface

  Public Class SHGObject
    Implements ISHGBase
    Public Property GewerkID As Integer Implements ISHGBase.GewerkID
    Public Property RKVId As String Implements ISHGBase.RKVId
    Public Property HID As String Implements ISHGBase.HID
    Public Property Name As String Implements ISHGBase.Name
  End Class

End Namespace

Namespace TORTERIO.XMLStructure.XMLDocument

  Public Class GraphDoc
    Public ReadOnly Property GraphObjects As New List(Of TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase)
  End Class

  Public Class XMLDoc
    ''' <summary>The document loaded last.</summary>
    Public Shared Property CurrentXMLDoc As XMLDoc

    Public ReadOnly Property XMLPath As String
    Public ReadOnly Property GraphDoc As New GraphDoc

    Public Sub New(path As String)
      XMLPath = path
      For Each element As XElement In XDocument.Load(path).Root.Elements()
        GraphDoc.GraphObjects.Add(New TORTERIO2DEngine.TORTERIOGraphObjects.SHGObject With {
          .GewerkID = CInt(If(element.Attribute("gewerk")?.Value, "0")),
          .RKVId = If(element.Attribute("rkvid")?.Value, String.Empty),
          .HID = If(element.Attribute("hid")?.Value, String.Empty),
          .Name = If(element.Attribute("name")?.Value, String.Empty)})
      Next
      CurrentXMLDoc = Me
    End Sub
  End Class

End Namespace

Namespace TORTERIO.XMLStructure

  Public Class ObjectKeyProvider
    ''' <summary>The distinct 14-character prefixes of the room objects' (Gewerk 49) RKV ids.</summary>
    Public Shared Function GetFloorIds_FromROOMs_Arr(doc As XMLDocument.XMLDoc) As String()
      Return doc.GraphDoc.GraphObjects.Where(Function(o) o.GewerkID = 49 AndAlso o.RKVId.Length >= 14).Select(Function(o) o.RKVId.Substring(0, 14)).Distinct().ToArray()
    End Function
  End Class

End Namespace
