''' <summary>Shared constants (written Constants.X, or bare inside namespace OBRIVIA); shadows Microsoft.VisualBasic.Constants there.</summary>
Public Module Constants
    Public Const cEmptyString As String = ""
    ''' <summary>Removed from file names in Content-Disposition headers.</summary>
    Public Const cCommaSpace As String = ", "
    Public Const cErrorInvalidSession As String = "Invalid session."
    ''' <summary>Source name of the process controller's error log entries.</summary>
    Public Const cParam_Process As String = "ProcessController"
End Module
