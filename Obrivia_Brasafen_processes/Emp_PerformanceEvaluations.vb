' Stores one answer string in an evaluation's result field and reports through Ret whether the
' save succeeded.
Imports OBRIVIA.Objects
Imports OBRIVIA.Security
Imports OBRIVIA.Processing
Imports OBRIVIA.Exceptions
Imports OBRIVIA.SysProcess
Imports OBRIVIA.Localization
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Data

Public Class Emp_PerformanceEvaluations

 Public Shared Function UpdateQuestionResult(ByVal Entity As EntityObject, ByVal result As String, ByVal Ret As ProcessManager.ProcessHelper)
  Entity("result") = result

  If Entity.Update(True) = True Then
   Ret.Success = True
   Return True
  Else
   ' On failure, Ret.LastException is not set here.
   Ret.Success = False
   Return False
  End If

 End Function

End Class
