' Stand-in for the host's plug-in platform: its log, settings, session store, plug-in manager
' (which records each published event in order) and the property grid's type converter.
Imports System.ComponentModel

Namespace TORTERIO

  ''' <summary>The host's log; here every line goes to standard error.</summary>
  Public Module LogHandler
    Public Sub LogDebug(source As Type, message As String)
      Console.Error.WriteLine($"DEBUG {source.Name}: {message}")
    End Sub

    Public Sub LogError(source As Type, message As String)
      Console.Error.WriteLine($"ERROR {source.Name}: {message}")
    End Sub

    Public Sub LogError(source As Type, message As String, ex As Exception)
      LogError(source, $"{message} {ex}")
    End Sub

    ''' <summary>The host shows the error to the user; here it is logged.</summary>
    Public Sub ShowError(source As Type, message As String, ex As Exception)
      LogError(source, message, ex)
    End Sub
  End Module

  ''' <summary>Settings that the host sets.</summary>
  Public Class PropertyService
    Private Shared ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Public Shared Sub [Set](key As String, value As Object)
      Values(key) = value
    End Sub

    Public Shared Function [Get](Of T)(key As String, defaultValue As T) As T
      Dim value As Object = Nothing
      If Values.TryGetValue(key, value) Then
        Return CType(Convert.ChangeType(value, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
      End If
      Return defaultValue
    End Function
  End Class

  ''' <summary>Values kept for the user's session.</summary>
  Public Class SessionService
    Public Shared ReadOnly Property Values As New Dictionary(Of String, Object)

    Public Shared Sub [Set](key As String, value As Object)
      Values(key) = value
    End Sub
  End Class

  Namespace PlugInLib

    Public Class PublishedEvent
      Public Property Receiver As String
      Public Property Sender As String
      Public Property Key As String
      Public Property Data As Object
    End Class

    ''' <summary>The platform's event bus; here it records each event in order.</summary>
    Public Class PlugInManager
      Public Shared ReadOnly Property Instance As New PlugInManager
      Public ReadOnly Property Events As New List(Of PublishedEvent)

      Public Sub PublishInformation(receiver As String, sender As String, key As String, data As Object)
        Events.Add(New PublishedEvent With {.Receiver = receiver, .Sender = sender, .Key = key, .Data = data})
      End Sub
    End Class

  End Namespace

  Namespace TypeConverters

    ''' <summary>Shows a text in the property grid as the array of its parts.</summary>
    Public Class ExpandableStringToArrayConverter
      Inherits ExpandableObjectConverter

      Public ReadOnly Property Separator As String

      Public Sub New(separator As String)
        Me.Separator = separator
      End Sub
    End Class

  End Namespace

End Namespace
