' Calls a SOAP web service over HTTP and maps its XML replies onto plain .NET objects. A caller
' creates PrdWebserviceService, whose constructor takes the endpoint address from application
' settings, and then calls getPRDRelatedNPKPositionsForChapter. That method hands its arguments to
' the inherited Invoke, which writes the SOAP request, sends it, and reads the reply back into an
' array of npkPosition. The other classes are data shapes that XmlSerializer fills by matching
' element names: prdDetail, prd, download, npkPosition and the entry types. Each delegate comes
' with a CompletedEventArgs class whose Result throws for a failed or cancelled call instead of
' returning a value.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ch.lanlavik.contextdataprd
    
    ''' <summary>
    ''' Client proxy for the PRD web service (products per NPK position).
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="PrdWebservicePortBinding", [Namespace]:="http://service/")>  _
    Public Class PrdWebserviceService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Every instance starts at the same configured endpoint, so moving the service needs only
        ''' a settings change. A caller can still overwrite Url on one instance before it calls a
        ''' web method.
        ''' </summary>
        Public Sub New()
            ' The base SoapHttpClientProtocol constructor has to run before any member of this
            ' instance is touched, and VB allows it only as the first statement.
            MyBase.New
            ' Reads the address from the Default settings instance each time a proxy is built, so
            ' a settings change made at run time affects only proxies created afterwards.
            Me.Url = My.MySettings.Default.BauCtxAct_ch_lanlavik_contextdataprd_PrdWebserviceService
        End Sub
        
        ''' <summary>
        ''' The positions of a chapter that have products, for example mainPos 112 and subPos 300.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://service/", ResponseNamespace:="http://service/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getPRDRelatedNPKPositionsForChapter(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal licence As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal customer As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal chapter As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal version As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal language As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)> npkPosition()
            ' Invoke finds this method's SOAP description by the name string, so the string must
            ' stay equal to the function's own name. The object array must list the arguments in
            ' the signature's order, because each position becomes the matching child element of
            ' the wrapped request. The call blocks until the reply arrives. A SOAP fault from the
            ' service surfaces as a SoapException and an HTTP failure as a WebException.
            Dim results() As Object = Me.Invoke("getPRDRelatedNPKPositionsForChapter", New Object() {licence, customer, chapter, version, language})
            ' Invoke returns the deserialized reply values with the return value at index 0. The
            ' cast only restores the static type of that already deserialized array.
            Return CType(results(0),npkPosition())
        End Function
    End Class
    
    
    ''' <summary>
    ''' Holds one detailed product record read from a reply: product text, the supplier's contact
    ''' fields, picture numbers, five lists of media entries and a list of text modules.
    ''' XmlSerializer fills it through the public properties, matching each unqualified child
    ''' element by property name. A field whose element is missing keeps its default, so strings
    ''' stay Nothing and the Integer fields stay 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://service/")>  _
    Public Class prdDetail
        
        Private descriptionField As String
        
        Private idField As String
        
        ''' <summary>
        ''' Backing store for the infoAddCADList entries. The four media lists below it use the same
        ''' element type and differ only in their element names.
        ''' </summary>
        Private infoAddCADListField() As mediaInfo
        
        Private infoAddCertListField() As mediaInfo
        
        Private infoAddDescriptionListField() As mediaInfo
        
        Private infoAddMLVListField() As mediaInfo
        
        Private infoAddMoreListField() As mediaInfo
        
        Private nameField As String
        
        ''' <summary>
        ''' Nullable entries let an element marked nil in the reply come back as a Nothing slot
        ''' instead of failing to parse as a number.
        ''' </summary>
        Private picturesField()  As System.Nullable(Of Integer)
        
        Private prevPicturesField()  As System.Nullable(Of Integer)
        
        Private supplierAddressline2Field As String
        
        Private supplierEmailField As String
        
        Private supplierFaxField As String
        
        Private supplierIdField As String
        
        Private supplierNameField As String
        
        ''' <summary>
        ''' Plain Integer, not nullable: a reply without this element leaves 0, so a caller cannot
        ''' tell 0 apart from an absent picture number.
        ''' </summary>
        Private supplierPictureIdField As Integer
        
        Private supplierPicturePreviewIdField As Integer
        
        Private supplierPostalcodeField As String
        
        Private supplierStreetField As String
        
        Private supplierTelefonField As String
        
        Private supplierTownField As String
        
        Private supplierWebsiteField As String
        
        ''' <summary>
        ''' Holds the textmodule entries, whose child content has no matching members in that class.
        ''' </summary>
        Private textmodulesField() As textmodule
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property description() As String
            Get
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        ''' <summary>
        ''' With XmlElement rather than XmlArray, each entry is its own repeated infoAddCADList
        ''' element directly under the record, with no wrapping element. IsNullable makes a Nothing
        ''' entry travel as an element marked xsi:nil rather than being dropped, so later entries
        ''' keep their positions.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("infoAddCADList", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property infoAddCADList() As mediaInfo()
            Get
                Return Me.infoAddCADListField
            End Get
            Set
                Me.infoAddCADListField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Certificate list with the same unwrapped, repeated-element layout, read from
        ''' infoAddCertList elements.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("infoAddCertList", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property infoAddCertList() As mediaInfo()
            Get
                Return Me.infoAddCertListField
            End Get
            Set
                Me.infoAddCertListField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute("infoAddDescriptionList", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property infoAddDescriptionList() As mediaInfo()
            Get
                Return Me.infoAddDescriptionListField
            End Get
            Set
                Me.infoAddDescriptionListField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Read from repeated infoAddMLVList elements. The list has no link to any flag in prd, so
        ''' a caller must check this array itself.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("infoAddMLVList", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property infoAddMLVList() As mediaInfo()
            Get
                Return Me.infoAddMLVListField
            End Get
            Set
                Me.infoAddMLVListField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute("infoAddMoreList", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property infoAddMoreList() As mediaInfo()
            Get
                Return Me.infoAddMoreListField
            End Get
            Set
                Me.infoAddMoreListField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each picture number is a separate repeated pictures element. A nil entry gives a Nothing
        ''' slot, so readers must check HasValue before using an element of the array.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("pictures", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property pictures() As System.Nullable(Of Integer)()
            Get
                Return Me.picturesField
            End Get
            Set
                Me.picturesField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Filled independently of pictures, and nothing in this class ties the two arrays' lengths
        ''' or order together. A matching index therefore does not prove a matching picture.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("prevPictures", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property prevPictures() As System.Nullable(Of Integer)()
            Get
                Return Me.prevPicturesField
            End Get
            Set
                Me.prevPicturesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierAddressline2() As String
            Get
                Return Me.supplierAddressline2Field
            End Get
            Set
                Me.supplierAddressline2Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierEmail() As String
            Get
                Return Me.supplierEmailField
            End Get
            Set
                Me.supplierEmailField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierFax() As String
            Get
                Return Me.supplierFaxField
            End Get
            Set
                Me.supplierFaxField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierId() As String
            Get
                Return Me.supplierIdField
            End Get
            Set
                Me.supplierIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierName() As String
            Get
                Return Me.supplierNameField
            End Get
            Set
                Me.supplierNameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' When the object is written back out, the serializer always emits this value-type
        ''' element, even if it was never set, as 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierPictureId() As Integer
            Get
                Return Me.supplierPictureIdField
            End Get
            Set
                Me.supplierPictureIdField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Behaves like supplierPictureId: a missing element reads as 0 and is written back out as
        ''' 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierPicturePreviewId() As Integer
            Get
                Return Me.supplierPicturePreviewIdField
            End Get
            Set
                Me.supplierPicturePreviewIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierPostalcode() As String
            Get
                Return Me.supplierPostalcodeField
            End Get
            Set
                Me.supplierPostalcodeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierStreet() As String
            Get
                Return Me.supplierStreetField
            End Get
            Set
                Me.supplierStreetField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierTelefon() As String
            Get
                Return Me.supplierTelefonField
            End Get
            Set
                Me.supplierTelefonField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierTown() As String
            Get
                Return Me.supplierTownField
            End Get
            Set
                Me.supplierTownField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierWebsite() As String
            Get
                Return Me.supplierWebsiteField
            End Get
            Set
                Me.supplierWebsiteField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each text module is its own repeated textmodules element. Content inside a textmodule
        ''' element has no member to land in and is skipped during deserialization.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("textmodules", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property textmodules() As textmodule()
            Get
                Return Me.textmodulesField
            End Get
            Set
                Me.textmodulesField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds one product summary: identity, names, picture numbers, the NPK positions the product
    ''' belongs to, and a Boolean for each of the eight infoAdd names. Because the Boolean and
    ''' Integer fields are value types, an element missing from the reply reads as False or 0 rather
    ''' than as unknown.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://service/")>  _
    Public Class prd
        
        Private idField As String
        
        ''' <summary>
        ''' Stays False when the reply omits the element, so callers see a missing flag and an
        ''' explicit false the same way. The same holds for each infoAdd flag below.
        ''' </summary>
        Private infoAddCADField As Boolean
        
        Private infoAddCatalogField As Boolean
        
        Private infoAddCertField As Boolean
        
        Private infoAddDescriptionField As Boolean
        
        Private infoAddEcobauField As Boolean
        
        Private infoAddMLVField As Boolean
        
        Private infoAddMoreField As Boolean
        
        Private infoAddTexturesField As Boolean
        
        Private nameField As String
        
        ''' <summary>
        ''' Positions are held here as plain strings, unlike the npkPosition objects the proxy
        ''' method returns. Nothing in this class converts between the two forms.
        ''' </summary>
        Private npkPosField() As String
        
        Private productDescriptionField As String
        
        ''' <summary>
        ''' An Integer that defaults to 0 when the element is absent, like the other picture numbers
        ''' in this class.
        ''' </summary>
        Private productPictureIdField As Integer
        
        Private productPicturePreviewIdField As Integer
        
        Private supplierIdField As String
        
        Private supplierNameField As String
        
        Private supplierPictureIdField As Integer
        
        Private supplierPicturePreviewIdField As Integer
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property infoAddCAD() As Boolean
            Get
                Return Me.infoAddCADField
            End Get
            Set
                Me.infoAddCADField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property infoAddCatalog() As Boolean
            Get
                Return Me.infoAddCatalogField
            End Get
            Set
                Me.infoAddCatalogField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property infoAddCert() As Boolean
            Get
                Return Me.infoAddCertField
            End Get
            Set
                Me.infoAddCertField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property infoAddDescription() As Boolean
            Get
                Return Me.infoAddDescriptionField
            End Get
            Set
                Me.infoAddDescriptionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property infoAddEcobau() As Boolean
            Get
                Return Me.infoAddEcobauField
            End Get
            Set
                Me.infoAddEcobauField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property infoAddMLV() As Boolean
            Get
                Return Me.infoAddMLVField
            End Get
            Set
                Me.infoAddMLVField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property infoAddMore() As Boolean
            Get
                Return Me.infoAddMoreField
            End Get
            Set
                Me.infoAddMoreField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property infoAddTextures() As Boolean
            Get
                Return Me.infoAddTexturesField
            End Get
            Set
                Me.infoAddTexturesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each position is a separate repeated npkPos element under the product. IsNullable lets a
        ''' nil entry come back as a Nothing string inside the array.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("npkPos", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property npkPos() As String()
            Get
                Return Me.npkPosField
            End Get
            Set
                Me.npkPosField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property productDescription() As String
            Get
                Return Me.productDescriptionField
            End Get
            Set
                Me.productDescriptionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A picture number read as a required integer, so a missing element yields 0 and writing
        ''' the object always emits a value.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property productPictureId() As Integer
            Get
                Return Me.productPictureIdField
            End Get
            Set
                Me.productPictureIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property productPicturePreviewId() As Integer
            Get
                Return Me.productPicturePreviewIdField
            End Get
            Set
                Me.productPicturePreviewIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierId() As String
            Get
                Return Me.supplierIdField
            End Get
            Set
                Me.supplierIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierName() As String
            Get
                Return Me.supplierNameField
            End Get
            Set
                Me.supplierNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierPictureId() As Integer
            Get
                Return Me.supplierPictureIdField
            End Get
            Set
                Me.supplierPictureIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property supplierPicturePreviewId() As Integer
            Get
                Return Me.supplierPicturePreviewIdField
            End Get
            Set
                Me.supplierPicturePreviewIdField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries a binary payload and the MIME type string sent with it. XmlSerializer handles the
    ''' Base64 conversion of the bytes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://service/")>  _
    Public Class download
        
        ''' <summary>
        ''' Holds the decoded bytes, not the Base64 text, so no decoding is needed before use.
        ''' </summary>
        Private contentField() As Byte
        
        Private mimetypeField As String
        
        ''' <summary>
        ''' DataType base64Binary makes the serializer decode the element text from Base64 into
        ''' bytes on reading and encode it the same way on writing. A missing element leaves this
        ''' property Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")>  _
        Public Property content() As Byte()
            Get
                Return Me.contentField
            End Get
            Set
                Me.contentField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Taken from the reply as plain text. Nothing here checks it against the content bytes.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property mimetype() As String
            Get
                Return Me.mimetypeField
            End Get
            Set
                Me.mimetypeField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One NPK position with products: main position and sub position, for example 112 and 300.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://service/")>  _
    Public Class npkPosition
        
        ''' <summary>
        ''' Kept as a string, so leading zeros and non-numeric text survive unchanged and
        ''' comparisons are textual. For example, "090" and "90" compare as different positions.
        ''' </summary>
        Private mainPosField As String
        
        Private subPosField As String
        
        ''' <summary>
        ''' Unqualified form means the mainPos child element carries no namespace, even though the
        ''' npkPosition type itself belongs to the service namespace.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property mainPos() As String
            Get
                Return Me.mainPosField
            End Get
            Set
                Me.mainPosField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Textual like mainPos, so sorting by this value gives string order: "1000" sorts before
        ''' "300" because '1' comes before '3'.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property subPos() As String
            Get
                Return Me.subPosField
            End Get
            Set
                Me.subPosField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' An entry of the prdDetail media lists; no member of it is read here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://service/")>  _
    Public Class mediaInfo
    End Class
    
    ''' <summary>
    ''' An entry of prdDetail.textmodules; no member of it is read here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://service/")>  _
    Public Class textmodule
    End Class
    
    ''' <summary>
    ''' An entry of the getStatus result; no member of it is read here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://service/")>  _
    Public Class pair
    End Class
    
    ''' <summary>
    ''' Signature a handler must have to receive the outcome of an asynchronous getStatus call,
    ''' whose details arrive in getStatusCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub getStatusCompletedEventHandler(ByVal sender As Object, ByVal e As getStatusCompletedEventArgs)
    
    ''' <summary>
    ''' Wraps the raw result array of one finished getStatus call. The base AsyncCompletedEventArgs
    ''' keeps the error, the cancellation flag and the caller's state object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Index 0 holds the call's return value. Only the array reference passed to the
        ''' constructor is stored.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend limits construction to this assembly. Passing the exception and the cancelled
        ''' flag to the base lets Result decide later whether to throw.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Re-checks the call's outcome on every read, so a handler that wants to avoid an
        ''' exception should test Error or Cancelled first.
        ''' </summary>
        Public ReadOnly Property Result() As pair()
            Get
                ' Throws InvalidOperationException when the call was cancelled, and
                ' TargetInvocationException wrapping Error when it failed. Only a successful call
                ' reaches the cast below.
                Me.RaiseExceptionIfNecessary
                ' Casts the return value to an array of pair, the type in which each status entry
                ' arrives.
                Return CType(Me.results(0),pair())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signature for a finished getPRDForNPKPos call. The prd array it produced is reached
    ''' through the event argument.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub getPRDForNPKPosCompletedEventHandler(ByVal sender As Object, ByVal e As getPRDForNPKPosCompletedEventArgs)
    
    ''' <summary>
    ''' Carries the outcome of one getPRDForNPKPos call. Its Result yields the prd summaries, each
    ''' with the npkPos strings it belongs to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getPRDForNPKPosCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Stores the raw results after handing the error, the cancelled flag and the caller's
        ''' state to the base class, which Result relies on.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As prd()
            Get
                ' Throws for a failed or cancelled call before the array is touched, so index 0 is
                ' read only after a successful call.
                Me.RaiseExceptionIfNecessary
                ' Returns the prd array found at index 0 of the results.
                Return CType(Me.results(0),prd())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signature for a finished getPRDDetail call. Unlike the list calls, its result is a
    ''' single record.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub getPRDDetailCompletedEventHandler(ByVal sender As Object, ByVal e As getPRDDetailCompletedEventArgs)
    
    ''' <summary>
    ''' Carries the outcome of one getPRDDetail call. Result gives back one prdDetail rather than an
    ''' array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getPRDDetailCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Guards the single detailed record the same way the list results are guarded: it throws
        ''' on failure or cancellation.
        ''' </summary>
        Public ReadOnly Property Result() As prdDetail
            Get
                Me.RaiseExceptionIfNecessary
                ' Casts index 0 to one prdDetail object, not an array.
                Return CType(Me.results(0),prdDetail)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signature for the asynchronous form of the chapter position query.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub getPRDRelatedNPKPositionsForChapterCompletedEventHandler(ByVal sender As Object, ByVal e As getPRDRelatedNPKPositionsForChapterCompletedEventArgs)
    
    ''' <summary>
    ''' Carries the outcome of one getPRDRelatedNPKPositionsForChapter call. Its Result has the same
    ''' element type as the synchronous proxy method returns.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getPRDRelatedNPKPositionsForChapterCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Yields the same npkPosition array shape that the synchronous method returns, but only
        ''' after the outcome check passes.
        ''' </summary>
        Public ReadOnly Property Result() As npkPosition()
            Get
                Me.RaiseExceptionIfNecessary
                ' Index 0 is the return value, as in the synchronous method's own cast of Invoke's
                ' results.
                Return CType(Me.results(0),npkPosition())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signature for a finished getDownload call, whose payload is a download object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub getDownloadCompletedEventHandler(ByVal sender As Object, ByVal e As getDownloadCompletedEventArgs)
    
    ''' <summary>
    ''' Carries the outcome of one getDownload call. Result gives the decoded bytes and their MIME
    ''' type in one download object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDownloadCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Checks the outcome before handing out the payload, so a failed download never yields a
        ''' partly filled object from this property.
        ''' </summary>
        Public ReadOnly Property Result() As download
            Get
                ' Throws the wrapped error or a cancellation error instead of returning anything
                ' when the call did not complete normally.
                Me.RaiseExceptionIfNecessary
                ' Casts index 0 to a single download object holding already decoded bytes.
                Return CType(Me.results(0),download)
            End Get
        End Property
    End Class
End Namespace
