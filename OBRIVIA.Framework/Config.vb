Imports System.Configuration
Namespace Global.Config
''' <summary>Top-level settings access: Config.AppSettings(key).Value.</summary>
Public Module AppConfig
    Public ReadOnly Property AppSettings As New AppSettingsCollection
End Module

''' <summary>The appSettings of the configuration file.</summary>
Public Class AppSettingsCollection
    Public Function Contains(key As String) As Boolean
        Return ConfigurationManager.AppSettings(key) IsNot Nothing
    End Function

    ''' <summary>The setting key; its Value is Nothing when it is absent.</summary>
    Default Public ReadOnly Property Item(key As String) As KeyValueConfigurationElement
        Get
            Return New KeyValueConfigurationElement(key, ConfigurationManager.AppSettings(key))
        End Get
    End Property
End Class

''' <summary>App-setting keys of the AI / Azure storage services (FormRecognizer).</summary>
Public Class OBRIVIA
    Public Const AI_API_URL As String = "AI_API_URL"
    Public Const AI_API_SUBSCRIPTION_KEY As String = "AI_API_SUBSCRIPTION_KEY"
    Public Const AZURE_STORAGE_NAME As String = "AZURE_STORAGE_NAME"
    Public Const AZURE_STORAGE_KEY As String = "AZURE_STORAGE_KEY"
    Public Const AZURE_CONTAINER As String = "AZURE_CONTAINER"
End Class
End Namespace
