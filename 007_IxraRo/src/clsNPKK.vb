''' <summary>
''' Builds one chapter document in memory and converts it to and from XML with XmlSerializer. The
''' Setze_ methods write into the shared Dok field. Each array grows by one element per call.
''' Setze_Variable always attaches to the position added last, so a Setze_Position call must come
''' before the variables that belong to it. Dok_as_String and Dok_set_String turn failures into an
''' empty string or False instead of throwing. A failed load also sets Dok to Nothing.
''' </summary>
Public Class clsNPKK

    ''' <summary>
    ''' Every Setze_ method writes into this object, and Dok_as_String reads from it. Dok_set_String
    ''' replaces it with the parsed document, or sets it to Nothing when parsing fails, so later
    ''' Setze_ calls would throw.
    ''' </summary>
    Public Dok As New DokNPKK
    Public Sub New()
        ' Marks the document kind. The division directory uses the same root element LANLAVIK with type
        ' "CSD Divisions", and loading does not check this value.
        Dok.type = "CSD"
    End Sub

    ''' <summary>
    ''' The integers are stored as their decimal text because the XML attributes are strings. A
    ''' second call overwrites all six values instead of adding a chapter.
    ''' </summary>
    Public Sub Setze_Kapitel(ByVal Nummer As Integer, ByVal Titel As String, ByVal Sprache As String, ByVal Versionsjahr As Integer, ByVal Ausgabejahr As Integer, ByVal Revision As Integer)
        With Dok.Head.Kapitel
            .Nummer = Nummer.ToString
            .Titel = Titel
            .Sprache = Sprache
            .Versionsjahr = Versionsjahr.ToString
            .Ausgabejahr = Ausgabejahr.ToString
            .Revision = Revision.ToString
        End With
    End Sub

    ''' <summary>
    ''' The Prices element is created only for a non-empty list, so an empty argument leaves
    ''' PriceInformations out of the XML. A later call overwrites the earlier text.
    ''' </summary>
    Public Sub Setze_Kapitel_Preisliste(ByVal Preisliste As String)
        If String.IsNullOrEmpty(Preisliste) Then Exit Sub
        If Dok.Head.Preisinformationen Is Nothing Then Dok.Head.Preisinformationen = New DokNPKK.E_Head.E_Prices
        Dok.Head.Preisinformationen.Preise = Preisliste
    End Sub

    ''' <summary>
    ''' Appends one R row per call and creates the Comment element on the first call. When
    ''' VertragsRelevant is False, the C attribute stays Nothing, so XmlSerializer omits it.
    ''' </summary>
    Public Sub Setze_NPKApplication_Text(ByVal Nummer As Integer, ByVal Text As String, ByVal VertragsRelevant As Boolean)
        If Dok.Head.NPKApplication Is Nothing Then Dok.Head.NPKApplication = New DokNPKK.E_Head.E_Comment
        With Dok.Head.NPKApplication
            Dim i As Integer
            If .Zeilen Is Nothing Then
                ReDim Preserve .Zeilen(0)
                i = 0
            Else
                ' ReDim to the current length grows the array by one. For example, a length of 2
                ' gives an upper bound of 2, so the array now has three slots and the new row goes
                ' into index 2.
                ReDim Preserve .Zeilen(.Zeilen.Length)
                i = .Zeilen.Length - 1
            End If
            .Zeilen(i) = New DokNPKK.E_Head.E_Comment.E_CommentRow
            With .Zeilen(i)
                .Nummer = Nummer.ToString
                .Text = Text
                If VertragsRelevant Then .VertragsRelevant = "1" Else .VertragsRelevant = Nothing
            End With
        End With
    End Sub

    ''' <summary>
    ''' Each list is joined into comma-separated numbers through Val. For example, {"3","07"}
    ''' becomes "3,7", and text that is not a number becomes 0. Variant 1 fills V1i and V1e. Variant
    ''' 2 fills V2i and V2e, but a list equal to the opposite variant-1 list is stored as a
    ''' reference marker. The marker is used only when variant 1 was set first.
    ''' </summary>
    Public Sub Setze_VBA(ByVal Variante As Integer, ByVal Required() As String, ByVal Disallowed() As String)

        Dim Erforderlich As String = ""
        If Not Required Is Nothing AndAlso Required.Length > 0 Then
            For i As Integer = 0 To Required.Length - 1
                If i > 0 Then Erforderlich = Erforderlich & ","
                ' Val turns "07" into 7 and "12a" into 12, so the joined string holds normalized
                ' numbers, not the original text.
                Erforderlich = Erforderlich & Val(Required(i))
            Next
        End If

        Dim Verboten As String = ""
        If Not Disallowed Is Nothing AndAlso Disallowed.Length > 0 Then
            For i As Integer = 0 To Disallowed.Length - 1
                If i > 0 Then Verboten = Verboten & ","
                Verboten = Verboten & Val(Disallowed(i))
            Next
        End If

        ' When both lists are empty or missing, the method leaves without creating a VAB element
        ' and keeps any earlier values.
        If String.IsNullOrEmpty(Erforderlich) And String.IsNullOrEmpty(Verboten) Then Exit Sub
        If Dok.Head.VAB Is Nothing Then Dok.Head.VAB = New DokNPKK.E_Head.E_VAB
        With Dok.Head.VAB
            If Variante = 1 Then
                ' An empty list does not clear a value set by an earlier call. It only skips the
                ' overwrite.
                If Not String.IsNullOrEmpty(Erforderlich) Then .Var1_inkl = Erforderlich
                If Not String.IsNullOrEmpty(Verboten) Then .Var1_exkl = Verboten
            ElseIf Variante = 2 Then
                If Not String.IsNullOrEmpty(Erforderlich) Then
                    Dim V1exkl As String = .Var1_exkl
                    ' Example: if V1e is "4,5" and the required list for variant 2 also gives
                    ' "4,5", then V2i becomes "=V1e" instead of repeating the list.
                    If Not String.IsNullOrEmpty(V1exkl) AndAlso Erforderlich = V1exkl Then
                        .Var2_inkl = "=V1e"
                    Else
                        .Var2_inkl = Erforderlich
                    End If
                End If
                If Not String.IsNullOrEmpty(Verboten) Then
                    Dim V1inkl As String = .Var1_inkl
                    ' This mirrors the required case. When the forbidden list for variant 2 equals
                    ' V1i, it is written as "=V1i".
                    If Not String.IsNullOrEmpty(V1inkl) AndAlso Verboten = V1inkl Then
                        .Var2_exkl = "=V1i"
                    Else
                        .Var2_exkl = Verboten
                    End If
                End If
            Else
                Stop
            End If
        End With
    End Sub

    Public Sub Setze_Position(ByVal Nummer As Integer, Optional ByVal Suchtitel As String = Nothing, Optional ByVal SuchtitelÄnderbar As Boolean = False, Optional ByVal Text As String = Nothing, Optional ByVal WPos As String = Nothing, Optional ByVal Mengeneinheit As String = Nothing, Optional ByVal Hinweistext As String = Nothing, Optional ByVal PubCode As String = Nothing, Optional ByVal PNInfo As String = Nothing, Optional ByVal BlickfangID As String = Nothing)
        With Dok.Body
            Dim i As Integer
            If .Position Is Nothing Then
                ReDim Preserve .Position(0)
                i = 0
            Else
                ' The array grows by one, in the same way as the comment rows, so the new position
                ' takes the last index.
                ReDim Preserve .Position(.Position.Length)
                i = .Position.Length - 1
            End If

            .Position(i) = New DokNPKK.E_Body.E_Pos
            With .Position(i)
                .Nummer = Nummer.ToString
                .Suchtitel = Suchtitel
                If SuchtitelÄnderbar Then .SuchtitelÄnderbar = "1"
                .Text = Text
                .WPos = WPos
                .Mengeneinheit = Mengeneinheit
                .Hinweistext = Hinweistext
                ' Any PubCode that Val reads as 1 is dropped, so P is absent; "1" and "1.0" are
                ' both dropped. Any other non-empty value is stored exactly as given.
                If Not String.IsNullOrEmpty(PubCode) AndAlso Val(PubCode) <> 1 Then .PubCode = PubCode
                .InfoCode = PNInfo
                .DrawingID = BlickfangID
            End With
        End With
    End Sub

    ''' <summary>
    ''' Adds a V element to the position created last. If Setze_Position has not been called yet,
    ''' Position is Nothing and reading its Length throws a NullReferenceException.
    ''' </summary>
    Public Sub Setze_Variable(ByVal Nummer As Integer, ByVal Text As String, ByVal Eintrag As Integer, ByVal Alternativgruppe As String, ByVal Hinweistext As String, ByVal PubCode As String)
        With Dok.Body
            Dim iPos As Integer = .Position.Length - 1
            With .Position(iPos)
                Dim i As Integer
                If .Variable Is Nothing Then
                    ReDim Preserve .Variable(0)
                    i = 0
                Else
                    ReDim Preserve .Variable(.Variable.Length)
                    i = .Variable.Length - 1
                End If

                .Variable(i) = New DokNPKK.E_Body.E_Pos.E_Var
                With .Variable(i)
                    .Nummer = Nummer.ToString
                    .Text = Text
                    ' An Eintrag of zero or less leaves the E attribute absent.
                    If Eintrag > 0 Then .Eintrag = Eintrag.ToString
                    .Alternativgruppe = Alternativgruppe
                    .Hinweistext = Hinweistext
                    ' This uses the same rule as the positions: a PubCode that Val reads as 1 is
                    ' not written.
                    If Not String.IsNullOrEmpty(PubCode) AndAlso Val(PubCode) <> 1 Then .PubCode = PubCode
                End With
            End With
        End With
    End Sub

#Region "Serialisieren"

    ''' <summary>
    ''' Returns an empty string when serialization fails.
    ''' </summary>
    Public Function Dok_as_String() As String
        Return Dok_Serialize(Dok)
    End Function

    ''' <summary>
    ''' Returns False when the text cannot be parsed as this document type. In that case Dok becomes
    ''' Nothing through the ByRef parameter.
    ''' </summary>
    Public Function Dok_set_String(ByVal xml As String) As Boolean
        Return Dok_Deserialize(Dok, xml)
    End Function

    ''' <summary>
    ''' The serialized bytes are turned back into a string with UTF-8 decoding.
    ''' </summary>
    Private Function Dok_Serialize(ByVal X As DokNPKK) As String
        'Die Methode serialisiert ein Objekt zu xml.

        Dim Bytes As Byte() = Dok_Serialize_Dok(X, GetType(DokNPKK))
        If Bytes Is Nothing Then
            Return ""
        Else
            Return System.Text.Encoding.UTF8.GetString(Bytes)
        End If

    End Function
    ''' <summary>
    ''' A new XmlSerializer is built for the given type on each call. Any exception is swallowed and
    ''' reported as Nothing. The stream is disposed in Finally, after ToArray has already copied the
    ''' bytes out.
    ''' </summary>
    Private Function Dok_Serialize_Dok(ByVal X As Object, ByVal XType As Type) As Byte()
        'Die Methode serialisiert ein Objekt zu xml.
        'Bei Fehler ist das Resultat Nothing

        Dim s As System.IO.MemoryStream = Nothing
        Try
            Dim xmlSerializer As New System.Xml.Serialization.XmlSerializer(XType)
            s = New System.IO.MemoryStream

            xmlSerializer.Serialize(s, X)
            Return s.ToArray

        Catch ex As Exception
            Return Nothing
        Finally
            If Not s Is Nothing Then
                s.Close()
                s.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' The string is encoded as UTF-8 before it is parsed. On success the ByRef target gets the new
    ''' object, and on failure it gets Nothing.
    ''' </summary>
    Private Function Dok_Deserialize(ByRef X As DokNPKK, ByVal XString As String) As Boolean
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(XString)

        Dim XS As Object = Nothing
        If Dok_Deserialize_Dok(XS, GetType(DokNPKK), bytes) Then
            X = XS
            Return True
        Else
            X = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' Malformed XML or a root element other than LANLAVIK makes Deserialize throw, which comes
    ''' back as False. X is assigned only on success.
    ''' </summary>
    Private Function Dok_Deserialize_Dok(ByRef X As Object, ByVal XType As Type, ByVal Bytes As Byte()) As Boolean
        Dim S As System.IO.MemoryStream = Nothing
        Try
            Dim XS As New System.Xml.Serialization.XmlSerializer(XType)
            S = New System.IO.MemoryStream(Bytes)
            X = XS.Deserialize(S)
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not S Is Nothing Then
                S.Close()
                S.Dispose()
            End If
        End Try
    End Function
#End Region

    ''' <summary>
    ''' The root element is LANLAVIK. Arrays marked with XmlElement are written as repeated elements
    ''' without a wrapper; for example, each comment row becomes an R element directly inside
    ''' Comment.
    ''' </summary>
    <System.Xml.Serialization.XmlRoot("LANLAVIK")>
    Public Class DokNPKK
        ''' <summary>
        ''' Written as an attribute named "type" on the LANLAVIK root.
        ''' </summary>
        <System.Xml.Serialization.XmlAttribute()>
        Public type As String
        ''' <summary>
        ''' Head and Body are created with the object, so they always appear in the XML. Their
        ''' optional members stay Nothing until they are set, and XmlSerializer leaves them out.
        ''' </summary>
        Public Head As New E_Head
        Public Body As New E_Body

        Public Class E_Head
            <System.Xml.Serialization.XmlElement("Worksection")>
            Public Kapitel As New E_Chapter
            <System.Xml.Serialization.XmlElement("Comment")>
            Public NPKApplication As E_Comment
            ''' <summary>
            ''' No Setze_ method in this class fills Units. It gets a value only when Dok_set_String
            ''' loads a document that contains it.
            ''' </summary>
            <System.Xml.Serialization.XmlElement("Units")>
            Public Mengeneinheiten As E_Units
            <System.Xml.Serialization.XmlElement("VAB")>
            Public VAB As E_VAB
            <System.Xml.Serialization.XmlElement("PriceInformations")>
            Public Preisinformationen As E_Prices

            Public Class E_Chapter
                <System.Xml.Serialization.XmlAttribute("Number")>
                Public Nummer As String
                <System.Xml.Serialization.XmlAttribute("Title")>
                Public Titel As String
                <System.Xml.Serialization.XmlAttribute("Language")>
                Public Sprache As String
                <System.Xml.Serialization.XmlAttribute("Version")>
                Public Versionsjahr As String
                <System.Xml.Serialization.XmlAttribute("Release")>
                Public Ausgabejahr As String
                <System.Xml.Serialization.XmlAttribute("Revision")>
                Public Revision As String
            End Class

            Public Class E_Comment
                <System.Xml.Serialization.XmlElement("R")>
                Public Zeilen() As E_CommentRow
                Public Class E_CommentRow
                    <System.Xml.Serialization.XmlAttribute("N")>
                    Public Nummer As String
                    <System.Xml.Serialization.XmlAttribute("T")>
                    Public Text As String
                    <System.Xml.Serialization.XmlAttribute("C")>
                    Public VertragsRelevant As String
                End Class
            End Class

            Public Class E_Units
                <System.Xml.Serialization.XmlElement("U")>
                Public Einheiten() As E_Unit
                Public Class E_Unit
                    <System.Xml.Serialization.XmlAttribute("C")>
                    Public Code As String
                    <System.Xml.Serialization.XmlAttribute("T")>
                    Public Text As String
                End Class
            End Class

            Public Class E_VAB
                <System.Xml.Serialization.XmlAttribute("V1i")>
                Public Var1_inkl As String 'erforderlich
                <System.Xml.Serialization.XmlAttribute("V1e")>
                Public Var1_exkl As String 'verboten
                <System.Xml.Serialization.XmlAttribute("V2i")>
                Public Var2_inkl As String
                <System.Xml.Serialization.XmlAttribute("V2e")>
                Public Var2_exkl As String
            End Class

            Public Class E_Prices
                ''' <summary>
                ''' Serialized as a Prices child element whose text is the whole price list, inside
                ''' PriceInformations.
                ''' </summary>
                <System.Xml.Serialization.XmlElement("Prices")>
                Public Preise As String
            End Class
        End Class

        Public Class E_Body
            <System.Xml.Serialization.XmlElement("I")>
            Public Position() As E_Pos

            Public Class E_Pos
                <System.Xml.Serialization.XmlAttribute("N")>
                Public Nummer As String
                <System.Xml.Serialization.XmlAttribute("S")>
                Public Suchtitel As String
                ''' <summary>
                ''' Holds "1" when the search title may be changed, and is absent otherwise.
                ''' </summary>
                <System.Xml.Serialization.XmlAttribute("Sc")>
                Public SuchtitelÄnderbar As String
                <System.Xml.Serialization.XmlAttribute("T")>
                Public Text As String
                <System.Xml.Serialization.XmlAttribute("R")>
                Public WPos As String
                <System.Xml.Serialization.XmlAttribute("M")>
                Public Mengeneinheit As String
                <System.Xml.Serialization.XmlAttribute("H")>
                Public Hinweistext As String
                <System.Xml.Serialization.XmlAttribute("P")>
                Public PubCode As String
                <System.Xml.Serialization.XmlAttribute("I")>
                Public InfoCode As String
                <System.Xml.Serialization.XmlAttribute("D")>
                Public DrawingID As String
                <System.Xml.Serialization.XmlElement("V")>
                Public Variable() As E_Var

                Public Class E_Var
                    <System.Xml.Serialization.XmlAttribute("N")>
                    Public Nummer As String
                    <System.Xml.Serialization.XmlAttribute("T")>
                    Public Text As String
                    <System.Xml.Serialization.XmlAttribute("E")>
                    Public Eintrag As String
                    <System.Xml.Serialization.XmlAttribute("A")>
                    Public Alternativgruppe As String
                    <System.Xml.Serialization.XmlAttribute("H")>
                    Public Hinweistext As String
                    <System.Xml.Serialization.XmlAttribute("P")>
                    Public PubCode As String
                End Class
            End Class
        End Class
    End Class
End Class
