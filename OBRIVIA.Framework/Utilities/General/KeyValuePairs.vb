Namespace Utilities.General
''' <summary>A name and its value (process filters, MVC-bound parameters).</summary>
Public Class KeyValuePairs
    Public Property Key As String
    Public Property Value As Object
    Public Sub New()
    End Sub
    Public Sub New(key As String, value As Object)
        Me.Key = key
        Me.Value = value
    End Sub
End Class
End Namespace
