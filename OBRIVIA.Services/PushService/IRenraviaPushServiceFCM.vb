' Defines the WCF client contract for sending push notifications. It has one request-reply
' operation, offered both as a blocking call and as a Task-returning call, and each returns a
' returnClass result. Both methods share one action and one reply action, so they map to a single
' service operation.
Option Strict Off
Option Explicit On

Namespace PushService
    
    ''' <summary>
    ''' ConfigurationName is the key that endpoint configuration uses to bind this contract to a
    ''' client endpoint.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="PushService.IRenraviaPushServiceFCM")>  _
    Public Interface IRenraviaPushServiceFCM
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRenraviaPushServiceFCM/SendMessageFCM", ReplyAction:="http://tempuri.org/IRenraviaPushServiceFCM/SendMessageFCMResponse")>  _
        Function SendMessageFCM(ByVal sToken() As String, ByVal sPlatform As String, ByVal sNotId As String, ByVal sTitle As String, ByVal sMessage As String, ByVal sJavaFunction As String, ByVal sCausesSync As Boolean, ByVal sPushToken As String, ByVal sExpiryTime As Long, ByVal sAllUsers As Boolean) As returnClass
        
        ''' <summary>
        ''' This method has the same action as SendMessageFCM, so WCF treats it as the async form of
        ''' that one operation. The two must keep the same parameters and actions.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRenraviaPushServiceFCM/SendMessageFCM", ReplyAction:="http://tempuri.org/IRenraviaPushServiceFCM/SendMessageFCMResponse")>  _
        Function SendMessageFCMAsync(ByVal sToken() As String, ByVal sPlatform As String, ByVal sNotId As String, ByVal sTitle As String, ByVal sMessage As String, ByVal sJavaFunction As String, ByVal sCausesSync As Boolean, ByVal sPushToken As String, ByVal sExpiryTime As Long, ByVal sAllUsers As Boolean) As System.Threading.Tasks.Task(Of returnClass)
    End Interface
    
End Namespace
