Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
''' <summary>System processes that other processes run.</summary>
Public Class SysProcess
    ''' <summary>Drops the cached object settings so configuration changes take effect; reports success on Ret.</summary>
    Public Shared Sub ReloadCache(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper)
        Objects.Settings.ObjectSettings.ClearCache()
        Ret.Success = True
    End Sub
End Class
