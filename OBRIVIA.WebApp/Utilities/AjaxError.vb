Imports System.Web
Imports OBRIVIA.Exceptions

Namespace Utilities
    ''' <summary>JSON error answers of the controllers: {Success=False, Message, ErrorMessage[, Severity]}; the HTTP status goes on the response.</summary>
    Public Class AjaxError
        ''' <summary>An unexpected failure: status 500.</summary>
        Public Shared Function AjaxException(message As String, ex As Exception, response As HttpResponseBase) As Object
            response.StatusCode = 500
            Return New With {.Success = False, .Message = message, .ErrorMessage = ex?.Message}
        End Function

        ''' <summary>A failure explained to the user: status 400.</summary>
        Public Shared Function AjaxGenericException(message As String, ex As LocalizedException, response As HttpResponseBase) As Object
            response.StatusCode = 400
            Return New With {.Success = False, .Message = message, .ErrorMessage = ex?.Message, .Severity = ex?.Severity.ToString()}
        End Function
    End Class
End Namespace
