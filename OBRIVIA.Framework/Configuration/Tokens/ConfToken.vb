Imports System.IO
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings

Namespace Configuration.Tokens
    ''' <summary>Connection-string names of a user: configuration and data.</summary>
    Public Class UserConnectionCollection
        Public ReadOnly Property ConfConnectionString As String
        Public ReadOnly Property DataConnectionString As String
        Public Sub New(confConnectionString As String, dataConnectionString As String)
            Me.ConfConnectionString = confConnectionString
            Me.DataConnectionString = dataConnectionString
        End Sub
    End Class

    ''' <summary>The user of a token (an aspnetusers row).</summary>
    Public Class UserSecurityInfo
        Public Property UserId As String
        Public Property UserName As String
        Public Property Email As String
        Public Property Reference As Object
        Public Property RoleId As String
        Public Property CultureId As String

        ''' <summary>Values of the user by variable name: currentReference, currentRoleId, currentUserEmail.</summary>
        Public ReadOnly Property DefaultVars(key As String) As Object
            Get
                Select Case If(key, "").ToLowerInvariant()
                    Case "currentreference" : Return Reference
                    Case "currentroleid" : Return RoleId
                    Case "currentuseremail" : Return Email
                End Select
                Return Nothing
            End Get
        End Property
    End Class

    ''' <summary>The user's account id (ConfToken.account.u_id).</summary>
    Public Class UserAccount
        Public ReadOnly Property u_id As String
        Public Sub New(userId As String)
            u_id = userId
        End Sub
    End Class

    ''' <summary>A user's context: who it is, its connections, object settings and the application's paths.</summary>
    Public Class ConfToken
        Public ReadOnly Property Connections As UserConnectionCollection
        Public ReadOnly Property UserSecurity As New UserSecurityInfo
        Public ReadOnly Property account As UserAccount
        Public ReadOnly Property ObjectsConfiguration As ObjectsConfigurationCollection

        ''' <summary>Loads the user by name from aspnetusers; an unknown name gives a token without id or role (no rights).</summary>
        Public Sub New(connections As UserConnectionCollection, userName As String)
            Me.Connections = connections
            UserSecurity.UserName = userName
            Dim dm As New DataManager(connections.ConfConnectionString)
            Try
                Dim dt = Query(dm, "SELECT * FROM [aspnetusers] WHERE LOWER([username]) = LOWER(@UserName)", Pars("UserName", userName))
                If dt.Rows.Count > 0 Then
                    Dim r = dt.Rows(0)
                    UserSecurity.UserId = r("id").ToString()
                    UserSecurity.UserName = r("username").ToString()
                    UserSecurity.Email = If(IsDBNull(r("email")), Nothing, r("email").ToString())
                    UserSecurity.Reference = If(IsDBNull(r("reference")), Nothing, r("reference"))
                    UserSecurity.RoleId = If(IsDBNull(r("roleid")), Nothing, r("roleid").ToString())
                    UserSecurity.CultureId = If(IsDBNull(r("cultureid")), Nothing, r("cultureid").ToString())
                End If
            Finally
                dm.Close()
            End Try
            account = New UserAccount(UserSecurity.UserId)
            ObjectsConfiguration = New ObjectsConfigurationCollection(Me)
        End Sub

        ''' <summary>Absolute site URL (app setting AppFullPath), ending in "/".</summary>
        Public ReadOnly Property AppFullPath As String
            Get
                Dim p = If(System.Configuration.ConfigurationManager.AppSettings("AppFullPath"), "")
                Return If(p.EndsWith("/"), p, p & "/")
            End Get
        End Property

        ''' <summary>Physical path of "~/..." under the application's folder.</summary>
        Public Function MapPath(virtualPath As String) As String
            Return Under(AppRoot(), virtualPath)
        End Function

        ''' <summary>Physical path of a stored document path, under app setting DocumentsPath.</summary>
        Public Function MapDocumentPath(filePath As String) As String
            Return Under(Path.Combine(AppRoot(), If(System.Configuration.ConfigurationManager.AppSettings("DocumentsPath"), "")), filePath)
        End Function

        Private Shared Function Under(root As String, relative As String) As String
            Dim rel = If(relative, "").TrimStart("~"c).TrimStart("/"c, "\"c).Replace("/"c, Path.DirectorySeparatorChar).Replace("\"c, Path.DirectorySeparatorChar)
            Return Path.GetFullPath(Path.Combine(root, rel))
        End Function

        ''' <summary>The app domain's base folder (a hosted web application's root) and app setting ApplicationPath; not HostingEnvironment, whose use on Mono switches a test process to the web configuration.</summary>
        Private Shared Function AppRoot() As String
            Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, If(System.Configuration.ConfigurationManager.AppSettings("ApplicationPath"), "")))
        End Function
    End Class
End Namespace
