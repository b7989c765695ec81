Namespace Utilities.General
Public Module Util
    ''' <summary>True for Nothing, DBNull, an empty array and a value whose text is empty or white space.</summary>
    Public Function IsBlank(value As Object) As Boolean
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return True
        If TypeOf value Is Array Then Return value.Length = 0
        Return String.IsNullOrWhiteSpace(value.ToString())
    End Function
End Module
End Namespace
