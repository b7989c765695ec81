' Namespaces that other projects import without using anything from them; each needs a public type (else warning BC40056).
Namespace CORE
''' <summary>Marks the namespace (imported by Confirm.aspx, AzureAuth.aspx).</summary>
Public NotInheritable Class NamespaceDoc
End Class
End Namespace
Namespace Entity
''' <summary>Marks the namespace (imported by BasicTests, UnitTest).</summary>
Public NotInheritable Class NamespaceDoc
End Class
End Namespace
Namespace Security.Websecurity
''' <summary>Marks the namespace (imported by seven tests).</summary>
Public NotInheritable Class NamespaceDoc
End Class
End Namespace
Namespace Utilities.SqlBuilder
''' <summary>Marks the namespace (imported by seven tests).</summary>
Public NotInheritable Class NamespaceDoc
End Class
End Namespace
Namespace Utilities.Json
''' <summary>Marks the namespace (imported by six tests).</summary>
Public NotInheritable Class NamespaceDoc
End Class
End Namespace
Namespace UI.Controls
''' <summary>Marks the namespace (imported by Emp_HHRRNotifications).</summary>
Public NotInheritable Class NamespaceDoc
End Class
End Namespace
Namespace Globals
''' <summary>Marks the namespace (imported by filterHelper).</summary>
Public NotInheritable Class NamespaceDoc
End Class
End Namespace
Namespace Globals.Enums
''' <summary>Marks the namespace (imported by filterHelper).</summary>
Public NotInheritable Class NamespaceDoc
End Class
End Namespace
Namespace Global.FLXUtilities
''' <summary>Marks the namespace (imported by filterHelper).</summary>
Public NotInheritable Class NamespaceDoc
End Class
End Namespace
Namespace Global.flxEncoder
''' <summary>Marks the namespace (imported by filterHelper).</summary>
Public NotInheritable Class NamespaceDoc
End Class
End Namespace
Namespace Global.DataEntity
''' <summary>Marks the namespace (imported by NewParts).</summary>
Public NotInheritable Class NamespaceDoc
End Class
End Namespace
