' Wraps one plan element that comes either from a data row or from a graphics object, and exposes
' its identifiers and attributes the same way for both. Each constructor sets one of the two
' sources. Every property that reads both checks the graphics object first and falls back to the
' row. When the needed source is absent, it returns an empty string, zero or Nothing.
Imports System
Imports System.Data

Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.XMLDocument

Public Class PlanObject

  Private m_Row As DataRow
  ''' <summary>
  ''' Checked before m_Row in every getter that reads both, so the row branches are never reached
  ''' for an object built from a graphics object.
  ''' </summary>
  Private m_TorterioObj As ISHGBase

  Private m_Attributes As Dictionary(Of String, PropertyValue)

  Public ReadOnly Property Row As DataRow
    Get
      Return m_Row
    End Get
  End Property

  Public ReadOnly Property TorterioObj As ISHGBase
    Get
      Return m_TorterioObj
    End Get
  End Property

  Public ReadOnly Property ProjectID As Integer
    Get
      If m_Row IsNot Nothing Then
        Return CInt(m_Row("ProjectID"))
      Else
        Return 0
      End If
    End Get
  End Property

  ''' <summary>
  ''' Raumbuch-Id des übergebenen Objekts (kann auch ndet sein!)
  ''' </summary>
  ''' <value>RKV-Id</value>
  ''' <remarks></remarks>
  Public ReadOnly Property RKVID As String
    Get
      Dim value As String = String.Empty
      If m_TorterioObj IsNot Nothing Then
        value = m_TorterioObj.RKVId
      ElseIf m_Row IsNot Nothing Then
        value = m_Row("RKV_ID").ToString
      End If
      Return value
    End Get
  End Property

  ''' <summary>
  ''' Reads the same RKVId member as RKVID when a graphics object is present; only the row path uses
  ''' the separate RKV_KEY column.
  ''' </summary>
  Public ReadOnly Property RKVKEY As String
    Get
      Dim value As String = String.Empty
      If m_TorterioObj IsNot Nothing Then
        value = m_TorterioObj.RKVId
      ElseIf m_Row IsNot Nothing Then
        value = m_Row("RKV_KEY").ToString
      End If
      Return value
    End Get
  End Property

  Public ReadOnly Property HID As String
    Get
      Dim value As String = String.Empty
      If m_TorterioObj IsNot Nothing Then
        value = m_TorterioObj.HID
      ElseIf m_Row IsNot Nothing Then
        value = m_Row("HID").ToString
      End If
      Return value
    End Get
  End Property

  ''' <summary>
  ''' Returns 0 when neither source is set. The row branch parses the GEWERK_ID text with CInt, so a
  ''' null or non-numeric cell throws.
  ''' </summary>
  Public ReadOnly Property GewerkID As Integer
    Get
      Dim value As Integer
      If m_TorterioObj IsNot Nothing Then
        value = m_TorterioObj.GewerkID
      ElseIf m_Row IsNot Nothing Then
        value = CInt(m_Row("GEWERK_ID").ToString)
      End If
      Return value
    End Get
  End Property


  ''' <summary>
  ''' Both sources yield text that CInt converts, so "12" gives 12 and a non-numeric value throws;
  ''' the row path reads the RKV_ID column.
  ''' </summary>
  Public ReadOnly Property Name As Integer
    Get
      Dim value As String = String.Empty
      If m_TorterioObj IsNot Nothing Then
        value = m_TorterioObj.Name
      ElseIf m_Row IsNot Nothing Then
        value = m_Row("RKV_ID").ToString
      End If
      Return CInt(value)
    End Get
  End Property

  ''' <summary>
  ''' Raumbuch-Attribute
  ''' </summary>
  ''' <value>Key-Value-Pairs</value>
  ''' <remarks></remarks>
  Public ReadOnly Property Attributes As Dictionary(Of String, PropertyValue)
    Get
      ' Built on first access and cached; only a row-backed object gets attributes. When the
      ' parsed text has no entries the field stays Nothing, so the parse runs again on the next
      ' call.
      If Me.m_Attributes Is Nothing Then
        If m_TorterioObj Is Nothing Then

          If m_Row IsNot Nothing Then

            Dim data As Dictionary(Of String, String) = FMWebPlan.AttributesToDictonary(m_Row("ATTRIBUTES").ToString)

            If data?.Count > 0 Then

              Me.m_Attributes = New Dictionary(Of String, PropertyValue)
              For Each item In data
                Dim value As New PropertyValue(item.Key, item.Value, item.Key, "ThemeFieldValues", item.Key,
                                               GetType(String).ToString, "Themenfelder")
                ' Add throws if two entries produce the same Name.
                Me.m_Attributes.Add(value.Name, value)
              Next

            End If

          End If

        End If
      End If
      Return Me.m_Attributes
    End Get
  End Property

  Public Sub New(row As DataRow)
    m_Row = row
  End Sub

  Public Sub New(torterioObj As ISHGBase)
    m_TorterioObj = torterioObj
  End Sub

End Class
