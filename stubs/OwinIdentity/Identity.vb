' Stand-in for ASP.NET Identity (Microsoft.AspNet.Identity.Core, .EntityFramework, .Owin), which can't be had here.
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography

Namespace Microsoft.AspNet.Identity
    ''' <summary>A user with a key and a name.</summary>
    Public Interface IUser(Of Out TKey)
        ReadOnly Property Id As TKey
        Property UserName As String
    End Interface

    ''' <summary>A user keyed by a string.</summary>
    Public Interface IUser
        Inherits IUser(Of String)
    End Interface

    ''' <summary>Outcome of a user-manager operation: success, or the errors.</summary>
    Public Class IdentityResult
        Public ReadOnly Property Succeeded As Boolean
        Public ReadOnly Property Errors As IEnumerable(Of String)
        Public Shared ReadOnly Property Success As New IdentityResult(True)

        ''' <summary>A failure with these error texts.</summary>
        Public Sub New(ParamArray errors As String())
            Me.Errors = errors
        End Sub

        Private Sub New(ok As Boolean)
            Succeeded = ok
            Errors = New String() {}
        End Sub
    End Class

    ''' <summary>Where users are read and saved.</summary>
    Public Interface IUserStore(Of TUser)
        Function FindById(userId As String) As TUser
        Function FindByName(userName As String) As TUser
        Sub Update(user As TUser)
    End Interface

    ''' <summary>User operations over a store; passwords are kept as PBKDF2 hashes (ASP.NET Identity v2 format).</summary>
    Public Class UserManager(Of TUser As EntityFramework.IdentityUser)
        Public ReadOnly Property Store As IUserStore(Of TUser)

        Public Sub New(store As IUserStore(Of TUser))
            Me.Store = store
        End Sub

        Public Function FindById(userId As String) As TUser
            Return Store.FindById(userId)
        End Function

        Public Function FindByName(userName As String) As TUser
            Return Store.FindByName(userName)
        End Function

        ''' <summary>True when password matches the user's stored hash.</summary>
        Public Function CheckPassword(user As TUser, password As String) As Boolean
            Return user IsNot Nothing AndAlso VerifyHashedPassword(user.PasswordHash, password)
        End Function

        ''' <summary>Confirms the e-mail when token is the user's current security stamp (the code of the confirmation link); the stamp stays, so the link works until a password is set.</summary>
        Public Function ConfirmEmail(userId As String, token As String) As IdentityResult
            Dim u = FindById(userId)
            If u Is Nothing Then Return New IdentityResult("User not found.")
            If String.IsNullOrEmpty(token) OrElse token <> u.SecurityStamp Then Return New IdentityResult("Invalid token.")
            u.EmailConfirmed = True
            Store.Update(u)
            Return IdentityResult.Success
        End Function

        ''' <summary>Sets the first password of a user that has none (6 characters at least).</summary>
        Public Function AddPassword(userId As String, password As String) As IdentityResult
            Dim u = FindById(userId)
            If u Is Nothing Then Return New IdentityResult("User not found.")
            If Not String.IsNullOrEmpty(u.PasswordHash) Then Return New IdentityResult("User already has a password set.")
            If If(password, "").Length < 6 Then Return New IdentityResult("Passwords must be at least 6 characters.")
            u.PasswordHash = HashPassword(password)
            u.SecurityStamp = Guid.NewGuid().ToString()
            Store.Update(u)
            Return IdentityResult.Success
        End Function

        ''' <summary>Base64 of 0x00, a 16-byte random salt and the 32-byte PBKDF2 (HMAC-SHA1, 1000 rounds) key.</summary>
        Public Shared Function HashPassword(password As String) As String
            Using k As New Rfc2898DeriveBytes(password, 16, 1000)
                Dim b(48) As Byte
                Buffer.BlockCopy(k.Salt, 0, b, 1, 16)
                Buffer.BlockCopy(k.GetBytes(32), 0, b, 17, 32)
                Return Convert.ToBase64String(b)
            End Using
        End Function

        ''' <summary>True when password gives the key stored in hash (made by HashPassword).</summary>
        Public Shared Function VerifyHashedPassword(hash As String, password As String) As Boolean
            If String.IsNullOrEmpty(hash) OrElse password Is Nothing Then Return False
            Dim b = Convert.FromBase64String(hash)
            If b.Length <> 49 OrElse b(0) <> 0 Then Return False
            Dim salt(15) As Byte
            Buffer.BlockCopy(b, 1, salt, 0, 16)
            Using k As New Rfc2898DeriveBytes(password, salt, 1000)
                Return k.GetBytes(32).SequenceEqual(b.Skip(17))
            End Using
        End Function
    End Class
End Namespace

Namespace Microsoft.AspNet.Identity.EntityFramework
    ''' <summary>A user row: the columns the user manager reads and writes.</summary>
    Public Class IdentityUser
        Implements IUser
        Public Property Id As String Implements IUser(Of String).Id
        Public Property UserName As String Implements IUser(Of String).UserName
        Public Property Email As String
        Public Property EmailConfirmed As Boolean
        Public Property PasswordHash As String
        Public Property SecurityStamp As String
        Public Property LockoutEnabled As Boolean
        Public Property LockoutEndDateUtc As Date?
    End Class
End Namespace

Namespace Microsoft.AspNet.Identity.Owin
    ''' <summary>Result of a sign-in.</summary>
    Public Enum SignInStatus
        Success
        LockedOut
        RequiresVerification
        Failure
    End Enum

    ''' <summary>GetUserManager on the OWIN context.</summary>
    Public Module OwinContextExtensions
        ''' <summary>The request's user manager of type TManager, created on first use.</summary>
        <Extension> Public Function GetUserManager(Of TManager)(context As Microsoft.Owin.IOwinContext) As TManager
            Dim key = GetType(TManager).AssemblyQualifiedName
            Dim m = context.Get(Of TManager)(key)
            If m Is Nothing Then
                m = Activator.CreateInstance(Of TManager)()
                context.Set(key, m)
            End If
            Return m
        End Function
    End Module
End Namespace
