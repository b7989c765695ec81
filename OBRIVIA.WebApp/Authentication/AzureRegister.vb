Imports OBRIVIA.Objects
Imports OBRIVIA.Processing

Namespace Authentication
    ''' <summary>Process AzureAuth_Register (named by setting AzureRegisterProcess): registers a user of the Azure directory.</summary>
    Public Class AzureRegister
        ''' <summary>Inserts Entity (an aspnetusers row) for the mail claim: user name and e-mail = mail, e-mail confirmed, no password.</summary>
        Public Shared Function Register(Entity As EntityObject, AzureUser As Dictionary(Of String, Object), ByRef Ret As ProcessManager.ProcessHelper) As Boolean
            Dim mail = AzureUser(ConstAzureMail).ToString()
            Entity("Id") = Guid.NewGuid().ToString()
            Entity("UserName") = mail
            Entity("Email") = mail
            Entity("EmailConfirmed") = True
            Entity("SecurityStamp") = Guid.NewGuid().ToString()
            If Entity.Insert() Then Return True
            Ret.LastException = Entity.LastException
            Return False
        End Function
    End Class
End Namespace
