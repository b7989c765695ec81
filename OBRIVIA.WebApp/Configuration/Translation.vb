Imports System.Runtime.CompilerServices
Imports OBRIVIA.Localization

Namespace Configuration
    ''' <summary>Error messages of the UI controllers; Translate gives the text in the user's culture.</summary>
    Public Enum Translation
        ''' <summary>
        ''' Members number from 0 in declaration order and that number indexes Texts, so adding,
        ''' removing or reordering a member needs the same change at the same position in Texts.
        ''' </summary>
        kanbanLoad
        FunnelGetHTML
        OrgChartGetNodes
        GetChatterMessages
        SetChatterMessages
        MenuManagerGetAppMenus
        MenuManagerAddNew
        MenuManagerDeleteMenu
        MenuManagerRelocateMenu
        FilebrowserGetResult
        FilebrowserSetDocument
        FilebrowserAppend
        FilebrowserRemoveDocument
        MailConfig
        GetMails
        DownloadMails
        MailBadgeValue
        ImageRecognitionManagerGetImages
        ImageRecognitionManagerSetImage
        ImageRecognitionManagerRemoveImage
        ImageRecognitionManagerUpdateImage
        ImageRecognitionManagerRemoveAllImages
        ImageRecognitionManagerDownloadAllImages
    End Enum

    ''' <summary>
    ''' As a module with an Extension method, it lets callers write
    ''' Translation.MailConfig.Translate().
    ''' </summary>
    Public Module TranslationExtensions
        ''' <summary>
        ''' Holds 23 texts, one per enum member in order: MailConfig is member 13, so it maps to
        ''' Texts(13), "The mail settings could not be loaded.".
        ''' </summary>
        Private ReadOnly Texts As String() = {
            "The kanban could not be loaded.", "The funnel could not be loaded.", "The organization chart could not be loaded.",
            "The messages could not be loaded.", "The message could not be saved.", "The menus could not be loaded.", "The menu could not be added.",
            "The menu could not be deleted.", "The menu could not be moved.", "The files could not be listed.", "The document could not be saved.",
            "The document could not be appended to.", "The document could not be removed.", "The mail settings could not be loaded.",
            "The mails could not be loaded.", "The mails could not be downloaded.", "The unread mail count could not be loaded.",
            "The images could not be loaded.", "The image could not be saved.", "The image could not be removed.", "The image could not be updated.",
            "The images could not be removed.", "The images could not be downloaded."}

        ''' <summary>The message of t translated into the signed-in user's culture (translations table, area Global).</summary>
        <Extension> Public Function Translate(t As Translation) As String
            ' The English text is passed to a new Translator on each call; a value outside 0 to
            ' 22, such as CType(99, Translation), throws IndexOutOfRangeException.
            Return New Translator().Translate(Texts(t))
        End Function
    End Module
End Namespace
