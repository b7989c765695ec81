Namespace User.[Interface].UserNavigateNodes
    ''' <summary>Kinds of navigation node an entity or collection offers (IEntity.NavigationNode).</summary>
    Public Enum eNodeType
        NewMaintForm
        EditMaintForm
        DeleteMaintForm
        FlxObject
    End Enum

    ''' <summary>One navigation entry: a maintenance form or the object itself.</summary>
    Public Class NavigationNode
        Public Property NodeType As eNodeType
        Public Property Title As String
        Public Property ObjectName As String
        Public Property ObjectWhere As String
        Public Property Enabled As Boolean
    End Class

    ''' <summary>The nodes answered to the client.</summary>
    Public Class NavigationNodes
        Inherits List(Of NavigationNode)
    End Class
End Namespace
