Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General
Namespace Localization
''' <summary>Areas of the translations table (its column area holds the name).</summary>
Public Enum eTranslation_Areas
    [Global]
    Process
    Login
    SysNotice
    Visual_XML_Files
    Custom
    WebServer
    SysProcess
End Enum

''' <summary>Translates texts into one culture from the translations table of the configuration database.</summary>
Public Class Translator
    Private ReadOnly _cultureId As String

    ''' <summary>Culture of the current user (GlobalVars.ConfToken); none without a token.</summary>
    Public Sub New()
        Dim tok = Web.GlobalVars.ConfToken
        If tok IsNot Nothing Then _cultureId = tok.UserSecurity.CultureId
    End Sub

    Public Sub New(cultureId As String)
        _cultureId = cultureId
    End Sub

    ''' <summary>The translation of text in area for the culture; text itself when there is none.</summary>
    Public Function Translate(text As String, Optional area As eTranslation_Areas = eTranslation_Areas.Global) As String
        If Util.IsBlank(text) OrElse Util.IsBlank(_cultureId) Then Return text
        Dim dm As New DataManager("ConfConnectionString")
        Try
            Dim p As New BaseCollection From {{"CultureId", _cultureId}, {"Area", area.ToString()}, {"Text", text}}
            Dim t = dm.GetValue("SELECT [Translation] FROM [Translations] WHERE [CultureId]=@CultureId AND [Area]=@Area AND [Text]=@Text", p)
            Return If(Util.IsBlank(t), text, t.ToString())
        Finally
            dm.Close()
        End Try
    End Function
End Class
End Namespace
