Namespace Utilities.General
''' <summary>App-relative page links "~/Page/…"; callers drop the "~" and prefix the application URL.</summary>
Public Class URL
    ''' <summary>Default page kinds of an object (pages syspage-list-default, syspage-data-default, syspage-management-default).</summary>
    Public Enum PageType
        List
        Data
        Management
    End Enum

    ''' <summary>Link to the default page of kind type showing objectName filtered by where.</summary>
    Public Shared Function GeObjecttUrlByType(type As PageType, objectName As String, Optional where As String = "") As String
        Return GeObjecttUrlByName("syspage-" & type.ToString().ToLower() & "-default", objectName, where)
    End Function

    ''' <summary>"~/Page/pageName?object=…&amp;where=…" (empty parts left out), then query (more "k=v" pairs).</summary>
    Public Shared Function GeObjecttUrlByName(pageName As String, Optional objectName As String = "", Optional where As String = "", Optional query As String = "") As String
        Dim q As New List(Of String)
        If Not Util.IsBlank(objectName) Then q.Add("object=" & Uri.EscapeDataString(objectName))
        If Not Util.IsBlank(where) Then q.Add("where=" & Uri.EscapeDataString(where))
        If Not Util.IsBlank(query) Then q.Add(query)
        Return "~/Page/" & Uri.EscapeDataString(pageName) & If(q.Count = 0, "", "?" & String.Join("&", q))
    End Function
End Class
End Namespace
