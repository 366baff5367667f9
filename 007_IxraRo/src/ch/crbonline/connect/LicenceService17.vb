' Wraps a remote licence SOAP web service in a client proxy and defines the data classes its XML
' messages map onto. Each remote operation has a blocking method that calls Invoke and unpacks the
' returned object array, plus an async pair that calls InvokeAsync and turns the completion
' callback into a typed event whose args unpack that same array on demand. The Url and
' UseDefaultCredentials properties share one flag: default Windows credentials are switched on for
' a local development endpoint and dropped again when the URL moves away from it, unless a caller
' set them explicitly. The licence classes form a chain, LicenceInfoShort then LicenceInfoAbstract
' then LicenceInfo, that the XML serializer resolves through XmlInclude.
Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports VB = Microsoft.VisualBasic

Namespace ch.crbonline.connect
    
    ''' <summary>
    ''' Client proxy for the licence service. Every request goes through the base
    ''' SoapHttpClientProtocol, which serializes the argument array into a document/literal SOAP
    ''' body and deserializes the reply. The SoapAction and namespaces on each method must match the
    ''' service contract, or the server rejects the call or the reply fails to deserialize.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="LicenceService17Soap", [Namespace]:="http://www.crbnet.ch/licence17")>  _
    Public Class LicenceService17
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' One completion callback per operation, created on first async use and then reused for
        ''' later calls of that operation.
        ''' </summary>
        Private getLicenceUnlockInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getLicenceInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getLicenceIDsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getSubscribedWorkStationsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private unSubscribeWorkStationOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once a caller has chosen UseDefaultCredentials, or when the initial URL was not
        ''' local. While it is False, moving Url from a local endpoint to a remote one turns default
        ''' credentials back off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The URL comes from application settings. The credential default is decided once, here,
        ''' from whether that URL counts as local.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Assigning through Me.Url runs the shadowing setter below. The base URL is still
            ' unset at this point, so that setter's local check is False and credentials stay as
            ' they are.
            Me.Url = My.MySettings.Default.LANLAVIKOnline10_ch_crbonline_connect_LicenceService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Setting the shadowing property here also sets the explicit flag to True. The
                ' next line must follow it to clear the flag, so this value counts as an automatic
                ' default and not a caller's choice.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that switching endpoints can undo the automatic local-only
        ''' credential default.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that any caller assignment, True or False, counts as
        ''' explicit and survives later Url changes.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event getLicenceUnlockInfoCompleted As getLicenceUnlockInfoCompletedEventHandler
        
        Public Event getLicenceInfoCompleted As getLicenceInfoCompletedEventHandler
        
        Public Event getLicenceIDsCompleted As getLicenceIDsCompletedEventHandler
        
        Public Event getSubscribedWorkStationsCompleted As getSubscribedWorkStationsCompletedEventHandler
        
        Public Event unSubscribeWorkStationCompleted As unSubscribeWorkStationCompletedEventHandler
        
        ''' <summary>
        ''' Blocking call with three inputs and two ByRef outputs. Invoke returns the response parts
        ''' in order: the return value first, then the out parameters in declaration order. A SOAP
        ''' fault or transport error is thrown from Invoke before any ByRef argument is assigned.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/licence17/getLicenceUnlockInfo", RequestNamespace:="http://www.crbnet.ch/licence17", ResponseNamespace:="http://www.crbnet.ch/licence17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getLicenceUnlockInfo(ByVal customerID As String, ByVal licenseID As String, ByVal workStationID As String, ByRef lui As String, ByRef signature As String) As Integer
            Dim results() As Object = Me.Invoke("getLicenceUnlockInfo", New Object() {customerID, licenseID, workStationID})
            ' Index 1 is lui and index 2 is signature, following the order of the ByRef
            ' parameters. Reordering those parameters would mismatch these indexes.
            lui = CType(results(1),String)
            signature = CType(results(2),String)
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Starts the request without blocking. With no user state, only one call of this kind
        ''' without state may be pending at a time; the base class rejects a second concurrent call
        ''' with the same state.
        ''' </summary>
        Public Overloads Sub getLicenceUnlockInfoAsync(ByVal customerID As String, ByVal licenseID As String, ByVal workStationID As String)
            Me.getLicenceUnlockInfoAsync(customerID, licenseID, workStationID, Nothing)
        End Sub
        
        Public Overloads Sub getLicenceUnlockInfoAsync(ByVal customerID As String, ByVal licenseID As String, ByVal workStationID As String, ByVal userState As Object)
            ' Lazily binds the completion callback so that it is built once per proxy instance and
            ' not once per request.
            If (Me.getLicenceUnlockInfoOperationCompleted Is Nothing) Then
                Me.getLicenceUnlockInfoOperationCompleted = AddressOf Me.OngetLicenceUnlockInfoOperationCompleted
            End If
            ' The base class captures the current synchronization context here, so the callback,
            ' and with it the completed event, runs on the thread context that started the call,
            ' such as a UI thread.
            Me.InvokeAsync("getLicenceUnlockInfo", New Object() {customerID, licenseID, workStationID}, Me.getLicenceUnlockInfoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the base class's InvokeCompletedEventArgs and re-raises them as the operation's
        ''' typed event. The results array is passed through unread, so errors surface only when a
        ''' handler reads a result property.
        ''' </summary>
        Private Sub OngetLicenceUnlockInfoOperationCompleted(ByVal arg As Object)
            ' The implicit backing field of the event is Nothing when no handler is attached. In
            ' that case the event args object is not built and the completion is silently dropped.
            If (Not (Me.getLicenceUnlockInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getLicenceUnlockInfoCompleted(Me, New getLicenceUnlockInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking fetch of one full licence record for the given customer and licence IDs. The
        ''' only response part is the LicenceInfo at index 0, which can be Nothing if the reply
        ''' carries no element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/licence17/getLicenceInfo", RequestNamespace:="http://www.crbnet.ch/licence17", ResponseNamespace:="http://www.crbnet.ch/licence17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getLicenceInfo(ByVal customerID As String, ByVal licenseID As String) As LicenceInfo
            Dim results() As Object = Me.Invoke("getLicenceInfo", New Object() {customerID, licenseID})
            Return CType(results(0),LicenceInfo)
        End Function
        
        ''' <summary>
        ''' Convenience overload that starts the request with no user state.
        ''' </summary>
        Public Overloads Sub getLicenceInfoAsync(ByVal customerID As String, ByVal licenseID As String)
            Me.getLicenceInfoAsync(customerID, licenseID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy callback binding and InvokeAsync pattern as the unlock-info call, with two
        ''' input arguments.
        ''' </summary>
        Public Overloads Sub getLicenceInfoAsync(ByVal customerID As String, ByVal licenseID As String, ByVal userState As Object)
            If (Me.getLicenceInfoOperationCompleted Is Nothing) Then
                Me.getLicenceInfoOperationCompleted = AddressOf Me.OngetLicenceInfoOperationCompleted
            End If
            Me.InvokeAsync("getLicenceInfo", New Object() {customerID, licenseID}, Me.getLicenceInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OngetLicenceInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.getLicenceInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getLicenceInfoCompleted(Me, New getLicenceInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking fetch of the licence ID list. Elements are typed LicenceInfoShort, but through
        ''' XmlInclude any element may arrive as a LicenceInfo, so callers can test the runtime
        ''' type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/licence17/getLicenceIDs", RequestNamespace:="http://www.crbnet.ch/licence17", ResponseNamespace:="http://www.crbnet.ch/licence17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getLicenceIDs(ByVal customerID As String, ByVal licenseID As String) As LicenceInfoShort()
            Dim results() As Object = Me.Invoke("getLicenceIDs", New Object() {customerID, licenseID})
            Return CType(results(0),LicenceInfoShort())
        End Function
        
        Public Overloads Sub getLicenceIDsAsync(ByVal customerID As String, ByVal licenseID As String)
            Me.getLicenceIDsAsync(customerID, licenseID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Async form of the ID query. The result reaches subscribers through
        ''' getLicenceIDsCompletedEventArgs.Result.
        ''' </summary>
        Public Overloads Sub getLicenceIDsAsync(ByVal customerID As String, ByVal licenseID As String, ByVal userState As Object)
            If (Me.getLicenceIDsOperationCompleted Is Nothing) Then
                Me.getLicenceIDsOperationCompleted = AddressOf Me.OngetLicenceIDsOperationCompleted
            End If
            Me.InvokeAsync("getLicenceIDs", New Object() {customerID, licenseID}, Me.getLicenceIDsOperationCompleted, userState)
        End Sub
        
        Private Sub OngetLicenceIDsOperationCompleted(ByVal arg As Object)
            If (Not (Me.getLicenceIDsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getLicenceIDsCompleted(Me, New getLicenceIDsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking fetch of the workstations registered under a licence. The array is whatever the
        ''' reply deserializes to; an absent element gives Nothing instead of an empty array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/licence17/getSubscribedWorkStations", RequestNamespace:="http://www.crbnet.ch/licence17", ResponseNamespace:="http://www.crbnet.ch/licence17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getSubscribedWorkStations(ByVal customerID As String, ByVal licenseID As String) As WorkStation()
            Dim results() As Object = Me.Invoke("getSubscribedWorkStations", New Object() {customerID, licenseID})
            Return CType(results(0),WorkStation())
        End Function
        
        Public Overloads Sub getSubscribedWorkStationsAsync(ByVal customerID As String, ByVal licenseID As String)
            Me.getSubscribedWorkStationsAsync(customerID, licenseID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Async form of the workstation query, with the same single-pending-call rule per user
        ''' state.
        ''' </summary>
        Public Overloads Sub getSubscribedWorkStationsAsync(ByVal customerID As String, ByVal licenseID As String, ByVal userState As Object)
            If (Me.getSubscribedWorkStationsOperationCompleted Is Nothing) Then
                Me.getSubscribedWorkStationsOperationCompleted = AddressOf Me.OngetSubscribedWorkStationsOperationCompleted
            End If
            Me.InvokeAsync("getSubscribedWorkStations", New Object() {customerID, licenseID}, Me.getSubscribedWorkStationsOperationCompleted, userState)
        End Sub
        
        Private Sub OngetSubscribedWorkStationsOperationCompleted(ByVal arg As Object)
            If (Not (Me.getSubscribedWorkStationsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getSubscribedWorkStationsCompleted(Me, New getSubscribedWorkStationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' One-way in effect: the reply carries no data, so the Invoke result is discarded. Failure
        ''' is reported only by an exception from Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/licence17/unSubscribeWorkStation", RequestNamespace:="http://www.crbnet.ch/licence17", ResponseNamespace:="http://www.crbnet.ch/licence17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub unSubscribeWorkStation(ByVal customerID As String, ByVal licenseID As String, ByVal workStationID As String)
            Me.Invoke("unSubscribeWorkStation", New Object() {customerID, licenseID, workStationID})
        End Sub
        
        Public Overloads Sub unSubscribeWorkStationAsync(ByVal customerID As String, ByVal licenseID As String, ByVal workStationID As String)
            Me.unSubscribeWorkStationAsync(customerID, licenseID, workStationID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Async form of the unsubscribe call. Completion carries only the error, cancel and
        ''' user-state information.
        ''' </summary>
        Public Overloads Sub unSubscribeWorkStationAsync(ByVal customerID As String, ByVal licenseID As String, ByVal workStationID As String, ByVal userState As Object)
            If (Me.unSubscribeWorkStationOperationCompleted Is Nothing) Then
                Me.unSubscribeWorkStationOperationCompleted = AddressOf Me.OnunSubscribeWorkStationOperationCompleted
            End If
            Me.InvokeAsync("unSubscribeWorkStation", New Object() {customerID, licenseID, workStationID}, Me.unSubscribeWorkStationOperationCompleted, userState)
        End Sub
        
        Private Sub OnunSubscribeWorkStationOperationCompleted(ByVal arg As Object)
            If (Not (Me.unSubscribeWorkStationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' There are no results to expose, so the plain AsyncCompletedEventArgs is raised,
                ' and handlers must check Error themselves.
                RaiseEvent unSubscribeWorkStationCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending async call started with the same userState. Its completed event then
        ''' reports Cancelled, and reading a result property throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats a URL as a local development service only when its host is localhost, compared
        ''' case-insensitively, and its port is 1024 or above.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Null and String.Empty give False, so an unset URL never triggers the local
            ' credential default.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The URL must be absolute. A relative or malformed string makes the Uri constructor
            ' throw UriFormatException, which escapes from the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' The full licence record: everything inherited from LicenceInfoAbstract plus its delivery
    ''' list. It is the only concrete subclass in the chain, so a full record deserializes as this
    ''' type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1586.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/licence17")>  _
    Public Class LicenceInfo
        Inherits LicenceInfoAbstract
        
        ''' <summary>
        ''' Nothing when the reply has no deliveries element. The serializer fills this array only
        ''' from elements present in the message.
        ''' </summary>
        Private deliveriesField() As Delivery
        
        Public Property Deliveries() As Delivery()
            Get
                Return Me.deliveriesField
            End Get
            Set
                Me.deliveriesField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One delivery entry, pairing a date with an identifier string. Both map onto child elements
    ''' of the same names.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1586.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/licence17")>  _
    Public Class Delivery
        
        Private dateField As Date
        
        Private widField As String
        
        ''' <summary>
        ''' Brackets are needed because Date is a Visual Basic keyword. The XML element name stays
        ''' date. If the element is absent, the field keeps Date.MinValue.
        ''' </summary>
        Public Property [date]() As Date
            Get
                Return Me.dateField
            End Get
            Set
                Me.dateField = value
            End Set
        End Property
        
        Public Property wid() As String
            Get
                Return Me.widField
            End Get
            Set
                Me.widField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One registered workstation, reduced to its id string. That is the value to pass back as
    ''' workStationID to the unlock or unsubscribe calls.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1586.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/licence17")>  _
    Public Class WorkStation
        
        Private idField As String
        
        Public Property id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One right-of-use entry, holding product and chapter strings and an integer usage type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1586.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/licence17")>  _
    Public Class RightOfUse
        
        Private productField As String
        
        Private chapterField As String
        
        ''' <summary>
        ''' Kept as the raw integer from the reply; no mapping to named values is applied. It is 0
        ''' if the element is missing.
        ''' </summary>
        Private usageTypeField As Integer
        
        Public Property Product() As String
            Get
                Return Me.productField
            End Get
            Set
                Me.productField = value
            End Set
        End Property
        
        Public Property Chapter() As String
            Get
                Return Me.chapterField
            End Get
            Set
                Me.chapterField = value
            End Set
        End Property
        
        Public Property UsageType() As Integer
            Get
                Return Me.usageTypeField
            End Get
            Set
                Me.usageTypeField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One quantity entry: an integer value paired with a language string.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1586.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/licence17")>  _
    Public Class Quantity
        
        Private languageField As String
        
        Private valueField As Integer
        
        Public Property Language() As String
            Get
                Return Me.languageField
            End Get
            Set
                Me.languageField = value
            End Set
        End Property
        
        Public Property Value() As Integer
            Get
                Return Me.valueField
            End Get
            Set
                Me.valueField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Base of the licence chain, holding only the licence ID. The XmlInclude attributes let the
    ''' serializer accept and produce xsi:type-tagged subclasses wherever this type is declared,
    ''' such as in the getLicenceIDs array.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LicenceInfoAbstract)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LicenceInfo)),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1586.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/licence17")>  _
    Public Class LicenceInfoShort
        
        Private licenceIDField As String
        
        Public Property LicenceID() As String
            Get
                Return Me.licenceIDField
            End Get
            Set
                Me.licenceIDField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' MustInherit, so the serializer can never create it directly. An element typed this way must
    ''' name LicenceInfo through xsi:type, which the XmlInclude here registers.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LicenceInfo)),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1586.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/licence17")>  _
    Public MustInherit Class LicenceInfoAbstract
        Inherits LicenceInfoShort
        
        ''' <summary>
        ''' Customer identity and postal fields are plain strings, with no format checks on either
        ''' side.
        ''' </summary>
        Private customerIDField As String
        
        Private customerFirstNameField As String
        
        Private customerLastNameField As String
        
        Private customerAddressField As String
        
        Private customerCountryField As String
        
        Private customerZIPField As String
        
        Private customerCityField As String
        
        ''' <summary>
        ''' Value-type fields: a missing element leaves Date.MinValue here and 0 in the integer
        ''' fields, which cannot be told apart from a real value.
        ''' </summary>
        Private validFromField As Date
        
        Private validUntilField As Date
        
        Private licenceClassField As Integer
        
        ''' <summary>
        ''' Raw integer state from the service, passed through without interpretation.
        ''' </summary>
        Private stateField As Integer
        
        ''' <summary>
        ''' Both arrays stay Nothing when the reply omits them, so check for Nothing before
        ''' iterating.
        ''' </summary>
        Private quantitiesField() As Quantity
        
        Private rightsField() As RightOfUse
        
        Public Property CustomerID() As String
            Get
                Return Me.customerIDField
            End Get
            Set
                Me.customerIDField = value
            End Set
        End Property
        
        Public Property CustomerFirstName() As String
            Get
                Return Me.customerFirstNameField
            End Get
            Set
                Me.customerFirstNameField = value
            End Set
        End Property
        
        Public Property CustomerLastName() As String
            Get
                Return Me.customerLastNameField
            End Get
            Set
                Me.customerLastNameField = value
            End Set
        End Property
        
        Public Property CustomerAddress() As String
            Get
                Return Me.customerAddressField
            End Get
            Set
                Me.customerAddressField = value
            End Set
        End Property
        
        Public Property CustomerCountry() As String
            Get
                Return Me.customerCountryField
            End Get
            Set
                Me.customerCountryField = value
            End Set
        End Property
        
        Public Property CustomerZIP() As String
            Get
                Return Me.customerZIPField
            End Get
            Set
                Me.customerZIPField = value
            End Set
        End Property
        
        Public Property CustomerCity() As String
            Get
                Return Me.customerCityField
            End Get
            Set
                Me.customerCityField = value
            End Set
        End Property
        
        Public Property ValidFrom() As Date
            Get
                Return Me.validFromField
            End Get
            Set
                Me.validFromField = value
            End Set
        End Property
        
        Public Property ValidUntil() As Date
            Get
                Return Me.validUntilField
            End Get
            Set
                Me.validUntilField = value
            End Set
        End Property
        
        Public Property LicenceClass() As Integer
            Get
                Return Me.licenceClassField
            End Get
            Set
                Me.licenceClassField = value
            End Set
        End Property
        
        Public Property State() As Integer
            Get
                Return Me.stateField
            End Get
            Set
                Me.stateField = value
            End Set
        End Property
        
        Public Property Quantities() As Quantity()
            Get
                Return Me.quantitiesField
            End Get
            Set
                Me.quantitiesField = value
            End Set
        End Property
        
        Public Property Rights() As RightOfUse()
            Get
                Return Me.rightsField
            End Get
            Set
                Me.rightsField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Event args for the unlock-info call. They keep the raw response array and expose its three
    ''' parts as typed properties.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getLicenceUnlockInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same layout as the blocking call: index 0 is the integer result, 1 is lui, 2 is
        ''' signature.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                ' Throws before any read if the call failed, wrapping Error in a
                ' TargetInvocationException, or was cancelled, throwing InvalidOperationException.
                ' Check Error and Cancelled first to avoid the exception.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
        
        Public ReadOnly Property lui() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
        
        Public ReadOnly Property signature() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event args for the single-licence query. Result unpacks index 0 after the same error and
    ''' cancel check.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getLicenceInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As LicenceInfo
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),LicenceInfo)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event args for the licence ID query. Result gives the LicenceInfoShort array from index 0,
    ''' and its elements may be LicenceInfo at runtime.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getLicenceIDsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As LicenceInfoShort()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),LicenceInfoShort())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event args for the workstation query. Result gives the WorkStation array from index 0, or
    ''' throws if the call failed or was cancelled.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getSubscribedWorkStationsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As WorkStation()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),WorkStation())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signatures for the completed events. Each takes the proxy as sender and the matching
    ''' typed args.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub getLicenceUnlockInfoCompletedEventHandler(ByVal sender As Object, ByVal e As getLicenceUnlockInfoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub getLicenceInfoCompletedEventHandler(ByVal sender As Object, ByVal e As getLicenceInfoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub getLicenceIDsCompletedEventHandler(ByVal sender As Object, ByVal e As getLicenceIDsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub getSubscribedWorkStationsCompletedEventHandler(ByVal sender As Object, ByVal e As getSubscribedWorkStationsCompletedEventArgs)
    
    ''' <summary>
    ''' The unsubscribe handler takes the base AsyncCompletedEventArgs because that operation
    ''' returns no data.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub unSubscribeWorkStationCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
End Namespace
