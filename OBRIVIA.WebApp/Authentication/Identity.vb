Imports System.Web
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General

Namespace Authentication.Identity
    ''' <summary>A row of aspnetusers.</summary>
    Public Class ApplicationUser
        Inherits IdentityUser
    End Class

    ''' <summary>The users of the configuration database (aspnetusers).</summary>
    Public Class ApplicationUserStore
        Implements IUserStore(Of ApplicationUser)

        ''' <summary>
        ''' Matches the id exactly, unlike the name and e-mail lookups; an empty or Nothing id
        ''' returns Nothing without a query, through Find.
        ''' </summary>
        Public Function FindById(userId As String) As ApplicationUser Implements IUserStore(Of ApplicationUser).FindById
            Return Find("[id] = @V", userId)
        End Function

        Public Function FindByName(userName As String) As ApplicationUser Implements IUserStore(Of ApplicationUser).FindByName
            Return Find("LOWER([username]) = LOWER(@V)", userName)
        End Function

        ''' <summary>
        ''' Not part of IUserStore, so ApplicationUserManager reaches it by casting its Store.
        ''' </summary>
        Public Function FindByEmail(email As String) As ApplicationUser
            Return Find("LOWER([email]) = LOWER(@V)", email)
        End Function

        ''' <summary>Saves the e-mail confirmation, password hash and security stamp.</summary>
        Public Sub Update(user As ApplicationUser) Implements IUserStore(Of ApplicationUser).Update
            Dim dm As New DataManager("ConfConnectionString")
            Try
                ' Only these four columns are written; changes to UserName, Email or the lockout
                ' fields are not saved here.
                dm.ExecuteSql("UPDATE [aspnetusers] SET [emailconfirmed]=@EmailConfirmed, [passwordhash]=@PasswordHash, [securitystamp]=@SecurityStamp WHERE [id]=@Id",
                              New BaseCollection From {{"EmailConfirmed", user.EmailConfirmed}, {"PasswordHash", user.PasswordHash}, {"SecurityStamp", user.SecurityStamp}, {"Id", user.Id}})
                ' Raises a failed update to the caller instead of letting it pass silently; the
                ' Finally still closes the connection.
                If dm.LastException IsNot Nothing Then Throw dm.LastException
            Finally
                dm.Close()
            End Try
        End Sub

        Private Function Find(where As String, value As String) As ApplicationUser
            ' A blank name, e-mail or id stops here and never reaches the database.
            If String.IsNullOrEmpty(value) Then Return Nothing
            Dim dm As New DataManager("ConfConnectionString")
            Try
                ' Only the caller's fixed condition text is concatenated; the value travels as @V,
                ' and only the first row is used when several match.
                Dim dt = dm.DataTable("SELECT * FROM [aspnetusers] WHERE " & where, New BaseCollection From {{"V", value}})
                ' A database error becomes an exception rather than a "no such user" answer.
                If dm.LastException IsNot Nothing Then Throw dm.LastException
                If dt.Rows.Count = 0 Then Return Nothing
                ' s turns a DBNull cell into Nothing and anything else into its string, so a
                ' missing hash or e-mail stays Nothing rather than "".
                Dim r = dt.Rows(0), s = Function(c As String) If(IsDBNull(r(c)), Nothing, r(c).ToString())
                Return New ApplicationUser With {.Id = s("id"), .UserName = s("username"), .Email = s("email"), .EmailConfirmed = CBool(r("emailconfirmed")),
                    .PasswordHash = s("passwordhash"), .SecurityStamp = s("securitystamp"), .LockoutEnabled = CBool(r("lockoutenabled")),
                    .LockoutEndDateUtc = If(IsDBNull(r("lockoutenddateutc")), Nothing, CType(r("lockoutenddateutc"), Date?))}
            Finally
                dm.Close()
            End Try
        End Function
    End Class

    ''' <summary>User manager over aspnetusers (GetOwinContext().GetUserManager(Of ApplicationUserManager)()).</summary>
    Public Class ApplicationUserManager
        Inherits UserManager(Of ApplicationUser)

        Public Sub New()
            MyBase.New(New ApplicationUserStore())
        End Sub

        ''' <summary>The user whose user name or else e-mail is value (ignoring case); Nothing when none.</summary>
        Public Function FindByEmailOrUserName(value As String) As ApplicationUser
            ' If returns the name match when there is one and only then tries the e-mail, so a
            ' user whose user name equals another user's e-mail wins; the cast holds because the
            ' constructor always passes an ApplicationUserStore.
            Return If(FindByName(value), DirectCast(Store, ApplicationUserStore).FindByEmail(value))
        End Function
    End Class

    ''' <summary>Values of sign-in and confirmation requests.</summary>
    Public Class IdentityHelper
        ''' <summary>The confirmation code (query "code"); Nothing when absent.</summary>
        Public Shared Function GetCodeFromRequest(request As HttpRequest) As String
            Return request.QueryString("code")
        End Function

        ''' <summary>The user id (query "userId"); Nothing when absent.</summary>
        Public Shared Function GetUserIdFromRequest(request As HttpRequest) As String
            Return request.QueryString("userId")
        End Function

        ''' <summary>Redirects to returnUrl when it is a local address, else to the site root; without endResponse the rest of the request is skipped.</summary>
        Public Shared Sub RedirectToReturnUrl(returnUrl As String, response As HttpResponse, endResponse As Boolean, context As HttpContext)
            Dim local = Not String.IsNullOrEmpty(returnUrl) AndAlso (returnUrl.StartsWith("~/") OrElse (returnUrl.StartsWith("/") AndAlso Not returnUrl.StartsWith("//") AndAlso Not returnUrl.StartsWith("/\")))
            response.Redirect(If(local, returnUrl, "~/"), endResponse)
            ' Skips the rest of the pipeline without the thread abort that Redirect with
            ' endResponse True causes; code after the call still runs.
            If Not endResponse Then context.ApplicationInstance.CompleteRequest()
        End Sub
    End Class
End Namespace
