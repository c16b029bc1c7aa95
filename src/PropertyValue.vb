' Holds one named attribute value with display name, category, description, color, hatch style,
' provider, key and visibility flags, and turns it into JSON. The data type is kept as a type-name
' string and resolved to a Type only when DataType is read. The resolved Type is cached in a field
' excluded from serialization, so a deserialized copy resolves it again. Color is stored as one
' ARGB integer and offered both as a Color, excluded from JSON, and as Color_Int.
Imports System.Drawing
Imports Newtonsoft.Json

<Serializable()> _
Public Class PropertyValue

    Private m_Name As String
    Private m_Value As Object
    Private m_Category As String
    Private m_CategoryDisplayName As String
    Private m_DisplayName As String
    Private m_Description As String
    Private m_Color As Integer
    Private m_HatchStyle As Integer
    ''' <summary>
    ''' Defaults to the full name of String, taken from the shared field, which is initialized
    ''' before any instance.
    ''' </summary>
    Private m_DataType As String = m_DataTypeString ' Speicherung als String, da Typ sonst bei Zugriff mal vom real vorhandenen Typ abweichte.
    <NonSerialized()>
    Private m_DataTypeCurrent As Type
    Private m_Converter As Object
    Private m_ProviderName As String = String.Empty ' 28.11.11 [Ticket 454] fehlende Attribute f. RKV
    Private m_RkvKey As String = String.Empty       ' 28.11.11 [Ticket 454] fehlende Attribute f. RKV
    Private m_Enabled As Boolean = True             ' 06.02.12 [Ticket 611]
    Private m_Visible As Boolean = True             ' 06.02.12 [Ticket 557]

#Region "DataTypes"
    Private Const TYP_STRING_NAME As String = "System.String"
    Private Const TYP_DOUBLE_NAME As String = "System.Double"
    Private Const TYP_BOOLEAN_NAME As String = "System.Boolean"
    ''' <summary>
    ''' These names, like the ones above, are matched by the Select in DataType, so "System.Integer"
    ''' and "System.Date" resolve to Integer and Date without going through Type.GetType.
    ''' </summary>
    Private Const TYP_INTEGER_NAME As String = "System.Integer"
    Private Const TYP_DATE_NAME As String = "System.Date"

    Private Shared m_DataTypeString As Object = GetType(String).FullName ' Speicherung als String, da Typ sonst bei Zugriff mal vom real vorhandenen Typ abweichte.

    Private Shared ReadOnly TYP_STRING As Object = GetType(String)
    Private Shared ReadOnly TYP_DOUBLE As Object = GetType(Double)
    Private Shared ReadOnly TYP_BOOLEAN As Object = GetType(Boolean)
    Private Shared ReadOnly TYP_INTEGER As Object = GetType(Integer)
    Private Shared ReadOnly TYP_DATE As Object = GetType(Date)
#End Region

    Public Sub New()
    End Sub
    ''' <summary>
    ''' With a String value, overload resolution picks the String overload below, which stores it
    ''' the same way. Only the overload taking CategoryDisplay sets the category display name.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Value As Object, ByVal DisplayName As String, ByVal Category As String, ByVal Description As String, ByVal DataType As String)
        m_Name = Name
        m_Value = Value
        m_DisplayName = DisplayName
        m_Category = Category
        m_Description = Description
        m_DataType = DataType
    End Sub
    Public Sub New(ByVal Name As String, ByVal Value As String, ByVal DisplayName As String, ByVal Category As String, ByVal Description As String, ByVal DataType As String)
        m_Name = Name
        m_Value = Value
        m_DisplayName = DisplayName
        m_Category = Category
        m_Description = Description
        m_DataType = DataType
    End Sub
    Public Sub New(ByVal Name As String, ByVal Value As String, ByVal DisplayName As String, ByVal Category As String, ByVal Description As String, ByVal DataType As String, ByVal CategoryDisplay As String)
        m_Name = Name
        m_Value = Value
        m_DisplayName = DisplayName
        m_Category = Category
        m_Description = Description
        m_DataType = DataType
        m_CategoryDisplayName = CategoryDisplay
    End Sub
    Public Sub New(ByVal Name As String, ByVal Value As Object, ByVal DisplayName As String, ByVal Category As String, ByVal Description As String, ByVal DataType As String, ByVal converter As Object)
        m_Name = Name
        m_Value = Value
        m_DisplayName = DisplayName
        m_Category = Category
        m_Description = Description
        m_DataType = DataType
        m_Converter = converter
    End Sub
    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    Public Property Value() As Object
        Get
            Return m_Value
        End Get
        Set(ByVal value As Object)
            m_Value = value
        End Set
    End Property

    Public Property Category() As String
        Get
            Return m_Category
        End Get
        Set(ByVal value As String)
            m_Category = value
        End Set
    End Property
    Public Property CategoryDisplayName() As String
        Get
            ' In Visual Basic, Nothing compares equal to an empty string, so both fall back to
            ' Category.
            If m_CategoryDisplayName <> String.Empty Then
                Return m_CategoryDisplayName
            Else
                Return m_Category
            End If
        End Get
        Set(ByVal value As String)
            m_CategoryDisplayName = value
        End Set
    End Property

    Public Property DisplayName() As String
        Get
            Return m_DisplayName
        End Get
        Set(ByVal value As String)
            m_DisplayName = value
        End Set
    End Property
    Public ReadOnly Property Description() As String
        Get
            Return m_Description
        End Get
    End Property

    <JsonIgnore()> _
    Public ReadOnly Property DataType() As System.Type
        Get
            Try
                ' Resolves once and reuses the cached Type. If the name stays unresolved, the
                ' cache stays Nothing and the lookup runs again on the next read.
                If m_DataTypeCurrent Is Nothing Then
                    Select Case m_DataType
                        Case TYP_STRING_NAME
                            m_DataTypeCurrent = TYP_STRING
                        Case TYP_DOUBLE_NAME
                            m_DataTypeCurrent = TYP_DOUBLE
                        Case TYP_BOOLEAN_NAME
                            m_DataTypeCurrent = TYP_BOOLEAN
                        Case TYP_INTEGER_NAME
                            m_DataTypeCurrent = TYP_INTEGER
                        Case TYP_DATE_NAME
                            m_DataTypeCurrent = TYP_DATE
                        Case Else
                            ' Other names go to Type.GetType, which needs a type name it can find.
                            ' An unknown name leaves the result Nothing.
                            m_DataTypeCurrent = Type.GetType(m_DataType)
                    End Select
                End If
                Return m_DataTypeCurrent
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    <JsonIgnore()> _
    Public ReadOnly Property DataTypeName() As String
        Get
            Return m_DataType
        End Get
    End Property

    <JsonIgnore()> Public Property Color() As Color
        Set(ByVal value As Color)
            ' Packs the color into ARGB, the same field that Color_Int reads and writes, so JSON
            ' keeps the color through Color_Int.
            m_Color = value.ToArgb()
        End Set
        Get
            ' A value never set is 0, and FromArgb(0) is fully transparent black.
            Return System.Drawing.Color.FromArgb(m_Color)
        End Get
    End Property
    Public Property Color_Int() As Integer
        Set(value As Integer)
            m_Color = value
        End Set
        Get
            Return m_Color
        End Get
    End Property

    Public Property HatchStyle() As Integer
        Set(ByVal value As Integer)
            m_HatchStyle = value
        End Set
        Get
            Return m_HatchStyle
        End Get
    End Property

    Public Property ProviderName() As String
        Set(ByVal value As String)
            m_ProviderName = value
        End Set
        Get
            Return m_ProviderName
        End Get
    End Property

    Public Property RkvKey() As String
        Set(ByVal value As String)
            m_RkvKey = value
        End Set
        Get
            Return m_RkvKey
        End Get
    End Property

    <JsonIgnore()> Public Property Converter() As Object
        Set(ByVal value As Object)
            m_Converter = value
        End Set
        Get
            Return m_Converter
        End Get
    End Property

    ' 06.02.12 [Ticket 611]
    Public Property Enabled() As Boolean
        Get
            Return m_Enabled
        End Get
        Set(ByVal value As Boolean)
            m_Enabled = value
        End Set
    End Property

    ' 06.02.12 [Ticket 557]
    Public Property Visible() As Boolean
        Get
            Return m_Visible
        End Get
        Set(ByVal value As Boolean)
            m_Visible = value
        End Set
    End Property

    Public Function ToJson() As String
        Dim settings As New JsonSerializerSettings
        ' Ignored reference loops are skipped rather than raising an error during serialization.
        settings.ReferenceLoopHandling = ReferenceLoopHandling.Ignore
        ' Properties marked JsonIgnore (DataType, DataTypeName, Color, Converter) are left out,
        ' while Name and Description are written although they are read-only.
        Dim result As String = JsonConvert.SerializeObject(Me, Formatting.None, settings)
        If result <> String.Empty Then
            ' Removes every leading and trailing double-quote character, so the text "\"abc\""
            ' would become abc.
            result = result.TrimStart(""""c).TrimEnd(""""c)
        End If
        Return result
    End Function
End Class
