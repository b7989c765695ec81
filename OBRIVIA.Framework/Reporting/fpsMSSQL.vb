' Declares enumerations only: report output modes with explicit numeric values, and where-clause
' kinds and error-level categories numbered implicitly from zero.
Namespace Reporting
    Public Enum eReportModes
        CRYSTAL = 0
        WORD = 1
        EXCEL = 2
        EXCELR = 4
        EXCELW = 5
        ''' <summary>
        ''' Values are set explicitly, so PDF's value of 3 is out of step with its place in the
        ''' list.
        ''' </summary>
        PDF = 3
    End Enum
End Namespace

Namespace Utilities.SQL
    Public Enum eWhereType
        Normal
        Table
        Print
    End Enum

    Public Enum eErrorLevel
        SYSTEM
        APPLICATION
        DATABASE
        ENTITY
        PROCESS
        CONTROLLER
        INTERF
        SECURITY
    End Enum
End Namespace
