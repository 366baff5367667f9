''' <summary>
''' Parses an XML string whose root element is licenceunlockinfo into the nested DokLUI classes,
''' using XmlSerializer with the mapping set by their attributes. Dok_from_String passes the shared
''' Dok field by reference to Dok_Deserialize, which encodes the string as UTF-8 bytes and hands
''' them to Dok_Deserialize_Dok. On success Dok is replaced by the freshly parsed instance, and on
''' failure it becomes Nothing. A serialization pair mirrors this path in the other direction and
''' returns "" when writing fails.
''' </summary>
Public Class clsLUI

#Region "Declarations"

    ''' <summary>
    ''' Starts as an empty DokLUI whose child fields are all Nothing. After a successful
    ''' Dok_from_String it is a new instance built by the serializer, and after a failed one it is
    ''' Nothing, so callers check the result before reading it.
    ''' </summary>
    Public Dok As DokLUI = New DokLUI

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns True only when the whole string parsed. xmlLUI must not be Nothing, since it is
    ''' converted to bytes before any exception handling.
    ''' </summary>
    Public Function Dok_from_String(ByVal xmlLUI As String) As Boolean

        If Not Dok_Deserialize(Dok, xmlLUI) Then
            Dok = Nothing
            Return False
        End If
        Return True
    End Function

#End Region

#Region "Private Methods"

    Private Function Dok_Serialize(ByVal X As DokLUI) As String

        Dim Bytes As Byte()
        Dim Dokument As String

        Bytes = Dok_Serialize_Dok(X, GetType(DokLUI))

        If Bytes Is Nothing Then
            Dokument = ""
        Else
            Dokument = System.Text.Encoding.UTF8.GetString(Bytes)
        End If

        Return Dokument

    End Function


    Private Function Dok_Serialize_Dok(ByVal X As Object, ByVal XType As Type) As Byte()

        Dim Formatierer As System.Xml.Serialization.XmlSerializer
        Dim Stream As System.IO.MemoryStream = Nothing

        'Das serialisierte Dokument wird als Byte-Array im Memory zurückgegeben

        Try
            Formatierer = New System.Xml.Serialization.XmlSerializer(XType)
            Stream = New System.IO.MemoryStream
            Formatierer.Serialize(Stream, X)
            Return Stream.ToArray
        Catch ex As Exception
            Return Nothing
        Finally
            If Stream IsNot Nothing Then
                Stream.Close()
                Stream.Dispose()
            End If
        End Try

    End Function


    Private Function Dok_Deserialize(ByRef X As DokLUI, ByVal XString As String) As Boolean
        Dim DokBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(XString)
        Dim Dokument As Object = Nothing
        ' On failure X is set to Nothing explicitly, so the caller's previous document is never
        ' left in place.
        If Dok_Deserialize_Dok(Dokument, GetType(DokLUI), DokBytes) Then
            X = CType(Dokument, DokLUI)
            Return True
        Else
            X = Nothing
            Return False
        End If

    End Function

    ''' <summary>
    ''' A root element other than licenceunlockinfo, or malformed XML, throws inside the Try and
    ''' yields False.
    ''' </summary>
    Private Function Dok_Deserialize_Dok(ByRef X As Object, ByVal XType As Type, ByVal Bytes As Byte()) As Boolean

        Dim Formatierer As System.Xml.Serialization.XmlSerializer
        Dim Stream As System.IO.MemoryStream = Nothing

        Try
            Formatierer = New System.Xml.Serialization.XmlSerializer(XType)
            Stream = New System.IO.MemoryStream(Bytes)
            X = Formatierer.Deserialize(Stream)
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Stream IsNot Nothing Then
                Stream.Close()
                Stream.Dispose()
            End If
        End Try

    End Function

#End Region

#Region "Document class"

    <System.Xml.Serialization.XmlRoot("licenceunlockinfo")>
    Public Class DokLUI

        <System.Xml.Serialization.XmlAttribute> Public version As String
        ''' <summary>
        ''' Elements missing from the input leave these fields Nothing, and each repeated rightofuse
        ''' element becomes one Lizenzrechte entry, in document order.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("licence")> Public Lizenz As E_Lizenz
        <System.Xml.Serialization.XmlElement("customer")> Public Anwender As E_Anwender
        <System.Xml.Serialization.XmlElement("rightofuse")> Public Lizenzrechte() As E_Lizenzrechte

        Public Class E_Lizenz
            ''' <summary>
            ''' For each quantity element, the language attribute goes to Sprache and the text
            ''' content goes to Anzahl, kept as a string and not parsed as a number.
            ''' </summary>
            Public Class E_Arbeitsplätze
                <System.Xml.Serialization.XmlAttribute("language")> Public Sprache As String
                <System.Xml.Serialization.XmlText> Public Anzahl As String
            End Class
            ''' <summary>
            ''' Every value here, including validfrom and validuntil, is kept as raw text, and its
            ''' format is not checked during parsing.
            ''' </summary>
            <System.Xml.Serialization.XmlAttribute("nr")> Public Nummer As String
            <System.Xml.Serialization.XmlElement("workstation")> Public WorkstationID As String
            <System.Xml.Serialization.XmlElement("validfrom")> Public GültigVon As String
            <System.Xml.Serialization.XmlElement("validuntil")> Public GültigBis As String
            <System.Xml.Serialization.XmlElement("state")> Public Lizenz_Status As String
            <System.Xml.Serialization.XmlElement("class")> Public Lizenz_Klasse As String
            <System.Xml.Serialization.XmlElement("quantity")> Public Arbeitsplätze() As E_Arbeitsplätze
        End Class

        Public Class E_Anwender
            <System.Xml.Serialization.XmlAttribute("nr")> Public Nummer As String
            <System.Xml.Serialization.XmlElement("firstname")> Public Vorname As String
            <System.Xml.Serialization.XmlElement("lastname")> Public Nachname As String
            <System.Xml.Serialization.XmlElement("address")> Public Adresse As String
            <System.Xml.Serialization.XmlElement("country")> Public CodeLand As String
            <System.Xml.Serialization.XmlElement("postalcode")> Public PLZ As String
            <System.Xml.Serialization.XmlElement("city")> Public Ortschaft As String
        End Class

        Public Class E_Lizenzrechte
            <System.Xml.Serialization.XmlElement("product")> Public Produkt As String
            <System.Xml.Serialization.XmlElement("chapter")> Public Kapitelnummer As String
            <System.Xml.Serialization.XmlElement("usagetype")> Public Benutzungsrecht As String
        End Class

    End Class

#End Region

End Class
