' Client proxy for the data service PartnerService17 (SOAP 1.1, document/literal, wrapped) and the
' types it exchanges, namespace http://www.crbnet.ch/partner17. Only the operations that 005 and 007 call.
' Linked into 005 (IxraRoRefresh) as well: the Url comes from that project's own My.Settings.

Namespace ch.crbonline.crbpartner

    ''' <summary>
    ''' WebServiceBinding names the binding whose operations the methods below map to, and
    ''' DebuggerStepThrough makes the debugger step over these members. Each public method is a thin
    ''' synchronous wrapper. It packs its arguments into an Object array, passes that to the
    ''' inherited Invoke, and casts the first element of the returned array to its own return type.
    ''' So every call blocks until the HTTP response has been read, or until an exception reaches
    ''' the caller: a SoapException for a SOAP Fault response, or a WebException for transport
    ''' errors.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="PartnerService17Soap", [Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class PartnerService17
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' The endpoint is read from the settings once, when the instance is built, so changing the
        ''' setting later does not move an existing instance, although Url can still be reassigned
        ''' on it. No CookieContainer is assigned here, so this proxy on its own keeps no cookies
        ''' the server returns from one call to the next.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.LANLAVIKOnline10_ch_crbonline_crbpartner_PartnerService
        End Sub


        ''' <summary>
        ''' The SOAPAction is the service namespace plus the operation name. RequestNamespace and
        ''' ResponseNamespace put the wrapper elements in that namespace. Wrapped style sends one
        ''' element named after the operation, with one child per parameter. If any of these strings
        ''' drifts from the service description, the server no longer matches the message.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/loginWithLicenceUnlockInfo", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function loginWithLicenceUnlockInfo(ByVal lui As String, ByVal signature As String) As Integer
            ' Invoke finds this method's SOAP metadata by the name string, so the string must
            ' equal the VB method name. The values are serialized by position against the declared
            ' parameters, so they must stay in the order lui, then signature. The meaning of the
            ' returned Integer is defined by the server and is passed through unchanged.
            Dim results() As Object = Me.Invoke("loginWithLicenceUnlockInfo", New Object() {lui, signature})
            Return CType(results(0),Integer)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/logout", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub logout()
            ' New Object(-1) {} is an empty array, so the request carries an empty logout element.
            ' As a Sub, it returns nothing from the response body, but a SOAP Fault response still
            ' raises an exception.
            Me.Invoke("logout", New Object(-1) {})
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/getNPKVersionYears", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getNPKVersionYears() As Integer()
            ' The array is returned exactly as deserialized. If the response holds no result
            ' element, results(0) is Nothing and so is the returned array, so callers check for
            ' Nothing before iterating.
            Dim results() As Object = Me.Invoke("getNPKVersionYears", New Object(-1) {})
            Return CType(results(0),Integer())
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/getNPKVersions", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getNPKVersions(ByVal chapter As String, ByVal language As TLanguage) As NPKVersion()
            ' The chapter string is sent exactly as given. The language goes out as the enum
            ' member name, not its number: TLanguage.Francais becomes the text Francais.
            Dim results() As Object = Me.Invoke("getNPKVersions", New Object() {chapter, language})
            Return CType(results(0),NPKVersion())
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/getBKPVersions", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getBKPVersions(ByVal language As TLanguage) As Integer()
            ' The BKP, SKP, MKP, EKG and EA version queries share one shape, a language in and an
            ' Integer array out, and differ only in the operation name. A copy of one for a new
            ' operation needs the attribute URI, the Invoke string and the method name changed
            ' together.
            Dim results() As Object = Me.Invoke("getBKPVersions", New Object() {language})
            Return CType(results(0),Integer())
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/getSKPVersions", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getSKPVersions(ByVal language As TLanguage) As Integer()
            Dim results() As Object = Me.Invoke("getSKPVersions", New Object() {language})
            Return CType(results(0),Integer())
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/getMKPVersions", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getMKPVersions(ByVal language As TLanguage) As Integer()
            Dim results() As Object = Me.Invoke("getMKPVersions", New Object() {language})
            Return CType(results(0),Integer())
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/getEKGVersions", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getEKGVersions(ByVal language As TLanguage) As Integer()
            Dim results() As Object = Me.Invoke("getEKGVersions", New Object() {language})
            Return CType(results(0),Integer())
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/getEAVersions", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getEAVersions(ByVal language As TLanguage) As Integer()
            Dim results() As Object = Me.Invoke("getEAVersions", New Object() {language})
            Return CType(results(0),Integer())
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/getEBKPVersions", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getEBKPVersions(ByVal product As Integer, ByVal language As TLanguage) As Integer()
            ' The product comes first in the array to match the signature. The values are written
            ' by position against the declared parameter types, so the order of the array entries
            ' matters.
            Dim results() As Object = Me.Invoke("getEBKPVersions", New Object() {product, language})
            Return CType(results(0),Integer())
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/downloadNPKGliederung", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function downloadNPKGliederung(ByVal language As TLanguage, ByVal year As Integer) As NPKGliederungStructure
            ' The result is the root of a tree: NPKGliederungStructure holds NPKGliederung nodes,
            ' and each of those can hold more. The whole tree is built in memory before the call
            ' returns.
            Dim results() As Object = Me.Invoke("downloadNPKGliederung", New Object() {language, year})
            Return CType(results(0),NPKGliederungStructure)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/downloadNPK", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function downloadNPK(ByVal chapter As String, ByVal language As TLanguage, ByVal year As Integer) As NPKChapter
            ' One chapter comes back with two separate trees, application titles and nodes. The
            ' nodes arrive as NPKNode or as one of the subclasses listed on NPKNode, so callers
            ' need TypeOf checks to reach subclass fields such as variables or price1.
            Dim results() As Object = Me.Invoke("downloadNPK", New Object() {chapter, language, year})
            Return CType(results(0),NPKChapter)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/downloadBKP", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function downloadBKP(ByVal language As TLanguage, ByVal year As Integer) As BKPStructure
            ' downloadBKP, downloadSKP and downloadMKP all return BKPStructure. Because the same
            ' classes hold all three results, code reading a result cannot tell from its type
            ' which operation produced it.
            Dim results() As Object = Me.Invoke("downloadBKP", New Object() {language, year})
            Return CType(results(0),BKPStructure)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/downloadSKP", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function downloadSKP(ByVal language As TLanguage, ByVal year As Integer) As BKPStructure
            Dim results() As Object = Me.Invoke("downloadSKP", New Object() {language, year})
            Return CType(results(0),BKPStructure)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/downloadMKP", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function downloadMKP(ByVal language As TLanguage, ByVal year As Integer) As BKPStructure
            Dim results() As Object = Me.Invoke("downloadMKP", New Object() {language, year})
            Return CType(results(0),BKPStructure)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/downloadEKG", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function downloadEKG(ByVal language As TLanguage, ByVal year As Integer) As EKGStructure
            ' EKG results use their own node type, which has no description field, unlike BKPNode.
            Dim results() As Object = Me.Invoke("downloadEKG", New Object() {language, year})
            Return CType(results(0),EKGStructure)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/downloadEBKP", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function downloadEBKP(ByVal product As Integer, ByVal language As TLanguage, ByVal year As Integer) As eBKP_Structure
            ' Unlike the other download operations, this one takes a product as well as a language
            ' and year, and its nodes carry referenceQuantities alongside subNodes.
            Dim results() As Object = Me.Invoke("downloadEBKP", New Object() {product, language, year})
            Return CType(results(0),eBKP_Structure)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/downloadFile", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function downloadFile(ByVal name As String, ByVal language As TLanguage, ByVal year As Integer) As Byte()
            ' The file arrives base64-encoded inside the XML and is decoded into one Byte array
            ' held wholly in memory; nothing is streamed to the caller.
            Dim results() As Object = Me.Invoke("downloadFile", New Object() {name, language, year})
            Return CType(results(0),Byte())
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/downloadAllFiles", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function downloadAllFiles(ByVal language As TLanguage, ByVal year As Integer) As LANLAVIKFile()
            ' Each entry carries a name and the full contents. All files for that language and
            ' year are decoded before any of them is returned, so memory use grows with the total
            ' size.
            Dim results() As Object = Me.Invoke("downloadAllFiles", New Object() {language, year})
            Return CType(results(0),LANLAVIKFile())
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/downloadDrawing", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function downloadDrawing(ByVal ids As String()) As Drawing()
            ' The ids go out as one array element with a string child per entry. The proxy does
            ' not reorder or pair the results, so matching a Drawing to a requested id relies on
            ' Drawing.number.
            Dim results() As Object = Me.Invoke("downloadDrawing", New Object() {ids})
            Return CType(results(0),Drawing())
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.crbnet.ch/partner17/getUnitsOfMeasure", RequestNamespace:="http://www.crbnet.ch/partner17", ResponseNamespace:="http://www.crbnet.ch/partner17", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getUnitsOfMeasure(ByVal language As TLanguage, ByVal year As Integer) As UnitOfMeasure()
            ' Like the download operations, this one is keyed by language and year; the units come
            ' back as a flat array rather than a tree.
            Dim results() As Object = Me.Invoke("getUnitsOfMeasure", New Object() {language, year})
            Return CType(results(0),UnitOfMeasure())
        End Function
    End Class

    ''' <summary>
    ''' XmlSerializer writes and reads these members by name, so the spellings must match the
    ''' service schema exactly. Renaming a member changes the wire value, and a name sent by the
    ''' server that is missing here makes deserialization throw.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Enum TLanguage
        ''' <summary>
        ''' Deutsch has the underlying value 0, so it is what an unset TLanguage property holds. The
        ''' numbers 0 to 3 matter only inside VB code, never on the wire.
        ''' </summary>
        Deutsch
        Francais
        Italiano
        English
    End Enum

    ''' <summary>
    ''' Serializable concerns only .NET runtime serialization; the SOAP mapping comes from XmlType
    ''' and the property names. Each property becomes a child element with the same name and case,
    ''' so renaming a property breaks the mapping.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class NPKVersion

        ''' <summary>
        ''' A missing element leaves its default, so version, releaseYear and stand read as 0 and
        ''' language as Deutsch. A zero therefore cannot be told apart from an absent value.
        ''' </summary>
        Public Property version() As Integer
        Public Property releaseYear() As Integer
        Public Property stand() As Integer
        Public Property language() As TLanguage
    End Class

    ''' <summary>
    ''' An array property such as subNodes appears on the wire as a subNodes element that wraps one
    ''' NPKGliederung element per item.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class NPKGliederungStructure

        Public Property title() As String
        Public Property version() As Integer
        Public Property releaseYear() As Integer
        Public Property subNodes() As NPKGliederung()
    End Class

    ''' <summary>
    ''' The type refers to itself through subNodes, so the depth is whatever the server sends.
    ''' Walking it needs recursion or an explicit stack, and a leaf may have subNodes set to Nothing
    ''' as well as to an empty array.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class NPKGliederung

        Public Property number() As String
        Public Property title() As String
        Public Property releaseYear() As Integer
        Public Property subNodes() As NPKGliederung()
    End Class

    ''' <summary>
    ''' Unlike NPKVersion and NPKGliederungStructure, a chapter carries both version and stand,
    ''' along with the two trees.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class NPKChapter

        Public Property title() As String
        Public Property version() As Integer
        Public Property releaseYear() As Integer
        Public Property stand() As Integer
        ''' <summary>
        ''' The application and subNodes trees are independent of each other, and neither links to
        ''' the other by reference.
        ''' </summary>
        Public Property application() As NPKApplicationTitle()
        Public Property subNodes() As NPKNode()
    End Class

    ''' <summary>
    ''' Application titles nest through their own subNodes, separately from the NPKNode tree. When
    ''' contractRelevant is absent it reads as False.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class NPKApplicationTitle

        Public Property number() As String
        Public Property description() As String
        Public Property contractRelevant() As Boolean
        Public Property subNodes() As NPKApplicationTitle()
    End Class

    ''' <summary>
    ''' The nodes of a chapter: on the wire each one is an NPKNode element with its xsi:type.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NPKSection)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NPKSubSection)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NPKPosition)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NPKSubPositionGroup)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NPKSubPositionSubGroup)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NPKSubposition)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NPKRepeatPosition)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class NPKNode

        ''' <summary>
        ''' The XmlInclude list on this class is what lets the serializer turn an xsi:type into a
        ''' subclass. A new node kind needs both a subclass and an XmlInclude entry here, or a
        ''' message carrying it is rejected.
        ''' </summary>
        Public Property number() As String
        Public Property title() As String
        ''' <summary>
        ''' titleReadOnly is typed Integer, so the proxy passes through whatever number the server
        ''' sends without interpreting it.
        ''' </summary>
        Public Property titleReadOnly() As Integer
        Public Property description() As String
        Public Property hint() As String
        Public Property publicationCode() As String
        Public Property prodNormCode() As String
        Public Property drawingID() As String
        ''' <summary>
        ''' subNodes is typed as the base class, so each child can itself be any of the included
        ''' subclasses, and type checks apply at every level.
        ''' </summary>
        Public Property subNodes() As NPKNode()
    End Class

    ''' <summary>
    ''' NPKSection adds no fields; its type alone tells callers what kind of node it is.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class NPKSection
        Inherits NPKNode
    End Class

    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class NPKSubSection
        Inherits NPKNode
    End Class

    ''' <summary>
    ''' NPKPosition likewise adds nothing beyond the type itself.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class NPKPosition
        Inherits NPKNode
    End Class

    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class NPKSubPositionGroup
        Inherits NPKNode

        ''' <summary>
        ''' Each of the three subposition types declares its own variables property instead of
        ''' sharing one in a common base class, so code handling variables must check each type
        ''' separately.
        ''' </summary>
        Public Property variables() As NPKVariable()
    End Class

    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class NPKSubPositionSubGroup
        Inherits NPKNode

        Public Property variables() As NPKVariable()
    End Class

    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class NPKSubposition
        Inherits NPKNode

        ''' <summary>
        ''' The prices are Double, and a missing element reads as 0.0, indistinguishable from a real
        ''' price of zero. unit stays Nothing when absent.
        ''' </summary>
        Public Property variables() As NPKVariable()
        Public Property unit() As String
        Public Property price1() As Double
        Public Property price2() As Double
        Public Property price3() As Double
    End Class

    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class NPKRepeatPosition
        Inherits NPKNode

        ''' <summary>
        ''' untilPosition and template are kept as plain strings; this class only holds them and
        ''' does no processing.
        ''' </summary>
        Public Property untilPosition() As String
        Public Property template() As String
    End Class

    ''' <summary>
    ''' NPKVariable has no subNodes, so variables form a flat list under their owning node.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class NPKVariable

        Public Property number() As String
        Public Property description() As String
        Public Property entryStart() As Integer
        Public Property group() As String
        Public Property hint() As String
        Public Property publicationCode() As String
        ''' <summary>
        ''' Each string array serializes as a wrapper element with one string child per entry, and
        ''' is Nothing when the element is absent.
        ''' </summary>
        Public Property requiredNodes() As String()
        Public Property disallowedNodes() As String()
    End Class

    ''' <summary>
    ''' This one class holds the results of three download operations, so changing it affects all
    ''' three at once.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class BKPStructure

        Public Property title() As String
        Public Property description() As String
        Public Property version() As Integer
        Public Property subNodes() As BKPNode()
    End Class

    ''' <summary>
    ''' BKPNode nests through subNodes like the other node types, and it is the only one with both
    ''' description and hint.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class BKPNode

        Public Property number() As String
        Public Property title() As String
        Public Property description() As String
        Public Property hint() As String
        Public Property subNodes() As BKPNode()
    End Class

    ''' <summary>
    ''' EKGStructure has no description, unlike BKPStructure.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class EKGStructure

        Public Property title() As String
        Public Property version() As Integer
        Public Property subNodes() As EKGNode()
    End Class

    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class EKGNode

        Public Property number() As String
        Public Property title() As String
        Public Property hint() As String
        Public Property subNodes() As EKGNode()
    End Class

    ''' <summary>
    ''' eBKP_Structure adds abbreviatedTitle next to title. Its nodes use levelCode where the other
    ''' node types use number.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class eBKP_Structure

        Public Property title() As String
        Public Property abbreviatedTitle() As String
        Public Property version() As Integer
        Public Property subNodes() As eBKP_Node()
    End Class

    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class eBKP_Node

        Public Property levelCode() As String
        Public Property title() As String
        Public Property costDefinition() As String
        Public Property costExamples() As String
        Public Property hint() As String
        ''' <summary>
        ''' A node can carry several reference quantities, and the value is Nothing or empty when
        ''' the server sends none.
        ''' </summary>
        Public Property referenceQuantities() As ReferenceQuantity()
        Public Property subNodes() As eBKP_Node()
    End Class

    ''' <summary>
    ''' Every field is a string, so the proxy does not check or convert unit codes.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class ReferenceQuantity

        Public Property unit() As String
        Public Property uneceCode() As String
        Public Property unitReference() As String
        Public Property unitReferenceShort() As String
    End Class

    ''' <summary>
    ''' imgData is decoded from base64 into bytes, and mimeType is passed through as sent. The proxy
    ''' does not check that the two agree.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class Drawing

        Public Property number() As String
        Public Property mimeType() As String
        Public Property imgData() As Byte()
    End Class

    ''' <summary>
    ''' Only a name and the raw bytes are carried; any interpretation of contents is left to
    ''' callers.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class LANLAVIKFile

        Public Property name() As String
        Public Property contents() As Byte()
    End Class

    ''' <summary>
    ''' symbol and symbolNPK are two independent strings, and the proxy does not relate one to the
    ''' other.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.crbnet.ch/partner17")>  _
    Public Class UnitOfMeasure

        Public Property symbol() As String
        Public Property symbolNPK() As String
        Public Property title() As String
    End Class

End Namespace
