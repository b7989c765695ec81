Namespace PushService
''' <summary>Answer of the push service's SendMessageFCM (WCF data contract); nothing reads a member.</summary>
<System.Runtime.Serialization.DataContract>
Public Class returnClass
End Class
End Namespace
