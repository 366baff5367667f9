' Builds an XML document in memory and turns it into a string. The constructor stamps the root's
' type attribute. Setze_Gliederung fills the classification header, Setze_Position appends body
' items, and Mengeneinheit and Bezugsgrösse register unit and reference codes in the header, each
' code only once. All of these write into the one shared Dok instance. Dok_as_String serializes
' whatever Dok holds at the moment it is called, so it belongs after the setters. A private
' deserialization pair mirrors the serialization pair, reading a UTF-8 string back into a DokEKG.
Option Strict On
Option Explicit On
Option Infer Off

Public Class clsEKG

#Region "Declarations"

    ''' <summary>
    ''' The field initializers create Head, Body and the Head's Gliederung, so the setters write
    ''' into them without null checks. The Units and References lists and the Position array start
    ''' as Nothing and are left out of the XML until they are filled.
    ''' </summary>
    Public Dok As New DokEKG

#End Region

#Region "Class Constructor"
    Public Sub New()

        ' Every new instance writes type="CCE" as an attribute on the LANLAVIK root element.
        Dok.type = "CCE"

    End Sub
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Overwrites the five Classification attributes on every call rather than adding an entry;
    ''' both years are stored as decimal text because the attributes are String fields, e.g. 12
    ''' becomes "12".
    ''' </summary>
    Public Sub Setze_Gliederung(ByVal Titel As String, ByVal Abkürzung As String, ByVal Sprache As String, ByVal Versionsjahr As Integer, ByVal Ausgabejahr As Integer)
        With Dok.Head.Gliederung
            .Titel = Titel
            .Abkürzung = Abkürzung
            .Sprache = Sprache
            .Versionsjahr = Versionsjahr.ToString
            .Ausgabejahr = Ausgabejahr.ToString
        End With
    End Sub

    ''' <summary>
    ''' Appends one body item and keeps earlier items in order; optional arguments left at Nothing
    ''' produce no attribute, because XmlSerializer skips null attribute values. Unit and reference
    ''' codes are stored as given and not checked against the header lists; the return values of
    ''' Mengeneinheit and Bezugsgrösse can be passed in here to register them in the same
    ''' expression.
    ''' </summary>
    Public Sub Setze_Position(ByVal Code As String, ByVal Text As String, Optional ByVal Suchtitel As String = Nothing, Optional ByVal HinweistextKosten As String = Nothing, Optional ByVal Mengeneinheit As String = Nothing, Optional ByVal HinweistextMenge As String = Nothing, Optional ByVal Bezugsgrösse As String = Nothing, Optional ByVal VerweisBKP As String = Nothing, Optional ByVal Mengeneinheit_B As String = Nothing, Optional ByVal Bezugsgrösse_B As String = Nothing)
        With Dok.Body
            Dim I As Integer
            ' On the first call the array does not exist yet, so it is created with a single slot
            ' at index 0.
            If .Position Is Nothing Then
                ReDim .Position(0)
                I = 0
            Else
                ' ReDim takes an upper bound, so using the old Length as the bound adds exactly
                ' one slot; e.g. with 2 items the array grows to 3 and the new item goes to index
                ' 2.
                ReDim Preserve .Position(.Position.Length)
                I = .Position.Length - 1
            End If
            .Position(I) = New DokEKG.E_Body.E_Pos
            With .Position(I)
                .Code = Code
                .Text = Text
                .Suchtitel = Suchtitel
                .HinweistextKosten = HinweistextKosten
                .Mengeneinheit = Mengeneinheit
                .HinweistextMenge = HinweistextMenge
                .Bezugsgrösse = Bezugsgrösse
                .VerweisBKP = VerweisBKP
                .Mengeneinheit_B = Mengeneinheit_B
                .Bezugsgrösse_B = Bezugsgrösse_B
            End With
        End With
    End Sub


    ''' <summary>
    ''' Adds a unit code to the header's Units list once and returns the code it was given on every
    ''' path. A code already present comes back without its stored Text or uneceCode being changed,
    ''' so the first registration wins.
    ''' </summary>
    Public Function Mengeneinheit(ByVal Code As String, Optional ByVal Text As String = Nothing, Optional ByVal uneceCode As String = Nothing) As String
        ' The percent sign passes straight through; it is not added to the list, and the list is
        ' not created for it.
        If Code = "%" Then
            Return Code
        End If

        With Dok.Head
            If .Mengeneinheiten Is Nothing Then .Mengeneinheiten = New DokEKG.E_Head.E_Mengeneinheiten
            With .Mengeneinheiten
                Dim iMax As Integer = 0
                If .Mengeneinheit IsNot Nothing Then
                    iMax = .Mengeneinheit.Length
                    For i As Integer = 0 To iMax - 1
                        If .Mengeneinheit(i).Code = Code Then
                            Return Code
                        End If
                    Next
                End If
                ' At this point iMax holds the old count, so the new unit lands at that index;
                ' e.g. 2 existing units give a bound of 2, an array of 3 and the new entry at
                ' index 2. With no list yet iMax is 0, and ReDim Preserve creates a one-slot
                ' array.
                iMax += 1
                ReDim Preserve .Mengeneinheit(iMax - 1)
                .Mengeneinheit(iMax - 1) = New DokEKG.E_Head.E_Mengeneinheiten.E_Mengeneinheit
                With .Mengeneinheit(iMax - 1)
                    .Code = Code
                    .Text = Text
                    .uneceCode = uneceCode
                End With
            End With
        End With

        Return Code
    End Function
    ''' <summary>
    ''' Uses the same register-once pattern as Mengeneinheit for the References list, with no
    ''' pass-through code; a repeated code keeps its first Text.
    ''' </summary>
    Public Function Bezugsgrösse(ByVal Code As String, ByVal Text As String) As String
        With Dok.Head
            If .Bezugsgrössen Is Nothing Then .Bezugsgrössen = New DokEKG.E_Head.E_Bezugsgrössen
            With .Bezugsgrössen
                Dim iMax As Integer = 0
                If .Bezugsgrösse IsNot Nothing Then
                    iMax = .Bezugsgrösse.Length
                    For i As Integer = 0 To iMax - 1
                        If .Bezugsgrösse(i).Code = Code Then
                            Return Code
                        End If
                    Next
                End If
                iMax += 1
                ReDim Preserve .Bezugsgrösse(iMax - 1)
                .Bezugsgrösse(iMax - 1) = New DokEKG.E_Head.E_Bezugsgrössen.E_Bezugsgrösse
                With .Bezugsgrösse(iMax - 1)
                    .Code = Code
                    .Text = Text
                End With
            End With
        End With

        Return Code
    End Function

    ''' <summary>
    ''' Returns "" instead of throwing when serialization fails, so an empty result means the
    ''' document could not be written.
    ''' </summary>
    Public Function Dok_as_String() As String

        Return Dok_Serialize(Dok)

    End Function

#End Region

#Region "Private Methods"

    Private Function Dok_Serialize(ByVal X As DokEKG) As String

        Dim Bytes As Byte()
        Dim Dokument As String

        Bytes = Dok_Serialize_Dok(X, GetType(DokEKG))

        If Bytes Is Nothing Then
            Dokument = ""
        Else
            Dokument = System.Text.Encoding.UTF8.GetString(Bytes)
        End If

        Return Dokument

    End Function

    ''' <summary>
    ''' Every exception, including one raised while constructing the serializer, is swallowed and
    ''' reported as Nothing. The Finally block runs after ToArray has already produced the return
    ''' value, so closing the stream does not lose the bytes.
    ''' </summary>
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

    ''' <summary>
    ''' Passes the parsed DokEKG back through X; on failure X becomes Nothing and the result is
    ''' False. XString must not be Nothing, because GetBytes runs before any exception handling.
    ''' </summary>
    Private Function Dok_Deserialize(ByRef X As DokEKG, ByVal XString As String) As Boolean

        Dim DokBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(XString)
        Dim Dokument As Object = Nothing

        If Dok_Deserialize_Dok(Dokument, GetType(DokEKG), DokBytes) Then
            X = CType(Dokument, DokEKG)
            Return True
        Else
            X = Nothing
            Return False
        End If

    End Function

    ''' <summary>
    ''' Malformed XML, or a root element other than the one XType maps to, raises an exception
    ''' inside the Try. That exception becomes False, and X keeps its previous value.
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

    ''' <summary>
    ''' Head and Body carry no naming attribute, so they are written as elements named Head and
    ''' Body, and type becomes an attribute named type.
    ''' </summary>
    <System.Xml.Serialization.XmlRoot("LANLAVIK")>
    Public Class DokEKG

        <System.Xml.Serialization.XmlAttribute> Public type As String
        Public Head As E_Head = New E_Head
        Public Body As E_Body = New E_Body

#Region "Head"
        Public Class E_Head
            <System.Xml.Serialization.XmlElement("Classification")> Public Gliederung As E_Gliederung = New E_Gliederung
            <System.Xml.Serialization.XmlElement("Units")> Public Mengeneinheiten As E_Mengeneinheiten
            <System.Xml.Serialization.XmlElement("References")> Public Bezugsgrössen As E_Bezugsgrössen

            Public Class E_Gliederung
                <System.Xml.Serialization.XmlAttribute("Abbr")> Public Abkürzung As String
                <System.Xml.Serialization.XmlAttribute("Title")> Public Titel As String
                <System.Xml.Serialization.XmlAttribute("Language")> Public Sprache As String
                <System.Xml.Serialization.XmlAttribute("Version")> Public Versionsjahr As String
                <System.Xml.Serialization.XmlAttribute("Release")> Public Ausgabejahr As String
            End Class

            Public Class E_Mengeneinheiten
                ''' <summary>
                ''' Because the array is marked with XmlElement, it is written flat: one Unit
                ''' element per entry directly inside Units, with no extra wrapper element.
                ''' </summary>
                <System.Xml.Serialization.XmlElement("Unit")> Public Mengeneinheit() As E_Mengeneinheit
                Public Class E_Mengeneinheit
                    <System.Xml.Serialization.XmlAttribute("C")> Public Code As String
                    <System.Xml.Serialization.XmlAttribute("T")> Public Text As String
                    <System.Xml.Serialization.XmlAttribute("U")> Public uneceCode As String
                End Class
            End Class

            Public Class E_Bezugsgrössen
                <System.Xml.Serialization.XmlElement("Reference")> Public Bezugsgrösse() As E_Bezugsgrösse
                Public Class E_Bezugsgrösse
                    <System.Xml.Serialization.XmlAttribute("C")> Public Code As String
                    <System.Xml.Serialization.XmlAttribute("T")> Public Text As String
                End Class
            End Class

        End Class
#End Region

#Region "Body"
        Public Class E_Body
            <System.Xml.Serialization.XmlElement("I")> Public Position() As E_Pos

            Public Class E_Pos
                <System.Xml.Serialization.XmlAttribute("C")> Public Code As String
                <System.Xml.Serialization.XmlAttribute("T")> Public Text As String
                <System.Xml.Serialization.XmlAttribute("S")> Public Suchtitel As String
                <System.Xml.Serialization.XmlAttribute("H")> Public HinweistextKosten As String
                <System.Xml.Serialization.XmlAttribute("U")> Public Mengeneinheit As String
                <System.Xml.Serialization.XmlAttribute("Q")> Public HinweistextMenge As String
                <System.Xml.Serialization.XmlAttribute("R")> Public Bezugsgrösse As String
                <System.Xml.Serialization.XmlAttribute("D")> Public VerweisBKP As String
                <System.Xml.Serialization.XmlAttribute("Ub")> Public Mengeneinheit_B As String
                <System.Xml.Serialization.XmlAttribute("Rb")> Public Bezugsgrösse_B As String
            End Class
        End Class

#End Region

    End Class

#End Region

End Class
