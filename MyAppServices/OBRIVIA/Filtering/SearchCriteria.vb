' Plain data holder for one search entry; callers read and set its public fields directly.
Namespace OBRIVIA.Filtering
Public Class SearchCriteria
    Public SearchId As String
    Public ObjectName As String
    Public CollectionName As String
    Public Descrip As String
    Public IconClass As String
    Public Count As Integer
    Public Filter As String
    ''' <summary>
    ''' New instances start active.
    ''' </summary>
    Public Active As Boolean = True
    Public Order As Integer
End Class
End Namespace
