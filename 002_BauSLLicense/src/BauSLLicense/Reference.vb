' Declares a remote licence service contract with three string-returning operations, and a client
' proxy that implements the same contract. Callers build the proxy, call an operation, and the
' proxy passes the arguments through its base class's channel to the remote endpoint, returning
' the reply string unchanged. The contract's attributes fix the message action names and the
' configuration key that endpoint settings are looked up by. Failures in transport or
' configuration come back to the caller as exceptions.
Option Strict On
Option Explicit On


Namespace BauSLLicense

    ''' <summary>
    ''' Each operation is a one-line pass-through to MyBase.Channel, so the proxy adds no
    ''' validation, caching or retry of its own.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class BauUserLicenceServiceClient
        Inherits System.ServiceModel.ClientBase(Of Global.BauSLLicense.BauSLLicense.BauUserLicenceService)
        Implements Global.BauSLLicense.BauSLLicense.BauUserLicenceService
        
        ''' <summary>
        ''' Takes binding and address from the application configuration entry for this contract,
        ''' which must therefore exist there.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Keeps the binding of the named configuration entry but sends to the given address
        ''' instead of the configured one.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration entry, since both binding and address are supplied in code.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' User ID, password, name and application identifier travel as plain string parameters of
        ''' the message; the reply text is not interpreted here.
        ''' </summary>
        Public Function UserLicenceSubscribe(ByVal UserID As String, ByVal UserPassword As String, ByVal UserName As String, ByVal AppGUID As String) As String Implements Global.BauSLLicense.BauSLLicense.BauUserLicenceService.UserLicenceSubscribe
            Return MyBase.Channel.UserLicenceSubscribe(UserID, UserPassword, UserName, AppGUID)
        End Function
        
        Public Function UserLicenceUnsubscribe(ByVal UserID As String, ByVal UserPassword As String, ByVal UserName As String, ByVal AppGUID As String) As String Implements Global.BauSLLicense.BauSLLicense.BauUserLicenceService.UserLicenceUnsubscribe
            Return MyBase.Channel.UserLicenceUnsubscribe(UserID, UserPassword, UserName, AppGUID)
        End Function
        
        Public Function UserLicenceInfoLANLAVIK(ByVal UserID As String) As String Implements Global.BauSLLicense.BauSLLicense.BauUserLicenceService.UserLicenceInfoLANLAVIK
            Return MyBase.Channel.UserLicenceInfoLANLAVIK(UserID)
        End Function
    End Class
End Namespace

Namespace BauSLLicense
    
    ''' <summary>
    ''' ConfigurationName is the value a configuration endpoint's contract setting has to match for
    ''' the configuration-based constructors to find it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute([Namespace]:="", ConfigurationName:="BauSLLicense.BauUserLicenceService")>  _
    Public Interface BauUserLicenceService
        
        ''' <summary>
        ''' Action and ReplyAction set the message action headers, and these have to match what the
        ''' service expects for the call to be dispatched.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:BauUserLicenceService/UserLicenceSubscribe", ReplyAction:="urn:BauUserLicenceService/UserLicenceSubscribeResponse")>  _
        Function UserLicenceSubscribe(ByVal UserID As String, ByVal UserPassword As String, ByVal UserName As String, ByVal AppGUID As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="urn:BauUserLicenceService/UserLicenceUnsubscribe", ReplyAction:="urn:BauUserLicenceService/UserLicenceUnsubscribeResponse")>  _
        Function UserLicenceUnsubscribe(ByVal UserID As String, ByVal UserPassword As String, ByVal UserName As String, ByVal AppGUID As String) As String
        
        ''' <summary>
        ''' Sends only the user ID, unlike the two operations above.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:BauUserLicenceService/UserLicenceInfoLANLAVIK", ReplyAction:="urn:BauUserLicenceService/UserLicenceInfoLANLAVIKResponse")>  _
        Function UserLicenceInfoLANLAVIK(ByVal UserID As String) As String
    End Interface
End Namespace
