' Read-only contract for an object's settings: its name, table and schema, a connection string
' identifier, a Where string, and collection and view flags.
Namespace OBRIVIA.Objects.Settings
    Public Interface IObjectSettings
        ReadOnly Property ObjectName As String
        ReadOnly Property IsCollection As Boolean
        ReadOnly Property Where As String
        ReadOnly Property TableName As String
        ReadOnly Property Schema As String
        ReadOnly Property ConnStringId As String
        ReadOnly Property CanView As Boolean
    End Interface


End Namespace
