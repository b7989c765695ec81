' Provides the base for the test classes: it makes sure an HttpContext exists, supplies the
' configuration token that is passed to the fixtures, and turns exception chains into one failure
' message, either as plain text or as HTML.
Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports OBRIVIA.Web
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Entity
Imports System.Web

Namespace Testing
<TestClass()> Public Class UnitTest

    Friend _conftoken As ConfToken = New ConfToken(New UserConnectionCollection("ConfConnectionString", "DataConnectionString"), My.Settings.UserName)
    Public FormatedExceptions As Boolean = False

    Public Sub New()
        'Before all
        'Mock http context.
        If (HttpContext.Current Is Nothing) Then
            HttpContextManager.SetCurrentContext(OBRIVIA.Mocks.MockHelper.GetMockedHttpContext(), My.Settings.UserName)
        End If
        ' A token is created and registered globally only when the session holds none; otherwise
        ' the instance keeps the one built by the field initializer.
        If Not MySession.Contains("ConfToken") Then
            _conftoken = New ConfToken(New UserConnectionCollection("ConfConnectionString", "DataConnectionString"), My.Settings.UserName)
            GlobalVars.SetConfToken(_conftoken)
        End If
    End Sub

    Public Sub SetConfToken(ByVal lConfToken As ConfToken, Optional ByVal HTMLFormat As Boolean = False)
        _conftoken = lConfToken
        Me.FormatedExceptions = HTMLFormat
    End Sub

    Public Function AsertFormatException(ByVal ex As Exception, Optional ByVal text As String = "") As String
        Return ReadInnerExceptions(ex, text)
    End Function

    Private Function ReadInnerExceptions(ByVal ex As Exception, Optional ByVal text As String = "") As String
        Dim body As String = ex.Message
        If Not Util.IsBlank(text) Then body = text & " " & body

        If Not (ex.InnerException Is Nothing) Then
            ' IIf returns Object, hence the ToString calls. An exception A with inner B gives A, a
            ' line break, ---------, a line break, then B, with <br/> used in HTML mode.
            body &= IIf(Me.FormatedExceptions, "<br/>", vbCrLf).ToString & "---------" & IIf(Me.FormatedExceptions, "<br/>", vbCrLf).ToString
            ' The recursive call passes no text, so the prefix appears only before the outermost
            ' message.
            Return body & ReadInnerExceptions(ex.InnerException)
        End If

        Return body

    End Function

End Class

End Namespace
