Imports System.Collections.Specialized
Namespace Utilities.General
''' <summary>Ordered name → value collection, keys ignore case; a missing key reads as Nothing, setting it adds it.</summary>
Public Class BaseCollection
    Inherits OrderedDictionary
    Public Sub New()
        MyBase.New(StringComparer.OrdinalIgnoreCase)
    End Sub
End Class
End Namespace
