Namespace Exceptions
''' <summary>An error whose message is shown to the user, with a severity for how it is shown.</summary>
Public Class LocalizedException
    Inherits Exception

    ''' <summary>How serious the error is (Err and Error both mean an error).</summary>
    Public Enum SeverityTypes
        Err
        [Error]
        Warning
        Information
        Exclamation
        Exception
    End Enum

    ''' <summary>Severity given at construction (Err when none).</summary>
    Public ReadOnly Property Severity As SeverityTypes

    Public Sub New(message As String)
        Me.New(message, SeverityTypes.Err)
    End Sub

    Public Sub New(message As String, severity As SeverityTypes)
        Me.New(Nothing, message, severity, Nothing)
    End Sub

    ''' <summary>args, when given, fill the {0}… placeholders of message.</summary>
    Public Sub New(message As String, severity As SeverityTypes, args As Object())
        Me.New(Nothing, message, severity, args)
    End Sub

    Public Sub New(inner As Exception, message As String, severity As SeverityTypes, args As Object())
        MyBase.New(If(args Is Nothing, message, String.Format(message, args)), inner)
        Me.Severity = severity
    End Sub

    ''' <summary>The detail (e.g. a database error) follows the message.</summary>
    Public Sub New(message As String, detail As String)
        Me.New(message & detail, SeverityTypes.Err)
    End Sub
End Class
End Namespace
