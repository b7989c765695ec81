Imports System.Security.Principal
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

Namespace Utilities.General
    ''' <summary>Who a request is signed in as.</summary>
    Public Class Security
        ''' <summary>The principal's identity when it is authenticated, else Nothing.</summary>
        Public Shared Function getIdentity(principal As IPrincipal) As IIdentity
            If principal Is Nothing OrElse principal.Identity Is Nothing OrElse Not principal.Identity.IsAuthenticated Then Return Nothing
            Return principal.Identity
        End Function
    End Class
End Namespace

Namespace Utilities.SQL
    ''' <summary>Query results as client data.</summary>
    Public Class SQLUtilities
        ''' <summary>One name → value collection per row (nulls as Nothing); token: the user the data was read for.</summary>
        Public Shared Function DataTableToList(dt As DataTable, token As ConfToken) As List(Of BaseCollection)
            Dim l As New List(Of BaseCollection)
            For Each r As DataRow In dt.Rows
                Dim b As New BaseCollection
                For Each c As DataColumn In dt.Columns
                    b.Add(c.ColumnName, If(IsDBNull(r(c)), Nothing, r(c)))
                Next
                l.Add(b)
            Next
            Return l
        End Function
    End Class
End Namespace

Namespace UI
    ''' <summary>Helpers of list data.</summary>
    Public Class List
        ''' <summary>Adds to each row "ObjectWhere", the where text selecting it by the object's key fields ([Table].[Key]=value AND ...); keysOnly: keep only the key fields besides.</summary>
        Public Shared Function SetTableDataKeys(rows As Generic.List(Of BaseCollection), objectName As String, keysOnly As Boolean) As Generic.List(Of BaseCollection)
            Dim conf = GlobalVars.ConfToken.ObjectsConfiguration(objectName)
            If conf.IsCollection Then conf = GlobalVars.ConfToken.ObjectsConfiguration(conf.DefaultChild)
            Dim table = "[" & conf.TableName.Replace(".", "].[") & "]"
            Dim result As New Generic.List(Of BaseCollection)
            For Each r In rows
                Dim b = r
                If keysOnly Then
                    b = New BaseCollection
                    For Each k In conf.KeyFields
                        b.Add(k, r(k))
                    Next
                End If
                b("ObjectWhere") = String.Join(" AND ", conf.KeyFields.Select(Function(k) table & ".[" & k & "]=" & SqlLiteral(r(k))))
                result.Add(b)
            Next
            Return result
        End Function
    End Class
End Namespace
