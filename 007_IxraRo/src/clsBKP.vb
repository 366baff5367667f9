Imports System.Xml.Serialization

''' <summary>
''' clsBKP holds one DokBKP document, fills it through the Setze_ methods and turns it into XML text
''' with Dok_as_String.
''' </summary>
Public Class clsBKP
  Public Dok As New DokBKP
  Public Sub New()
    ' Every new instance marks its document with type "BCC", which is written as the type
    ' attribute of the LANLAVIK root element.
    Me.Dok.type = "BCC"
  End Sub

  Public Sub Setze_Gliederung(ByVal Titel As String,
                              ByVal Abkürzung As String,
                              ByVal Sprache As String,
                              ByVal Versionsjahr As Integer,
                              ByVal Ausgabejahr As Integer)

    ' Each call overwrites all five classification attributes, so only the last call's values are
    ' serialized.
    With Me.Dok.Head.Gliederung
      .Titel = Titel
      .Abkürzung = Abkürzung
      .Sprache = Sprache
      .Versionsjahr = Versionsjahr.ToString
      .Ausgabejahr = Ausgabejahr.ToString
    End With
  End Sub

  Public Sub Setze_Position(ByVal Code As String,
                            ByVal Text As String,
                            ByVal Suchtitel As String,
                            ByVal HinweistextKosten As String)

    With Me.Dok.Body
      Dim i As Integer
      ' The array grows by exactly one slot per call, so positions keep their call order. For
      ' example, with two positions (Length 2), ReDim Preserve to upper bound 2 gives Length 3,
      ' and the new item goes at index 2.
      If .Position Is Nothing Then
        ReDim Preserve .Position(0)
        i = 0
      Else
        ReDim Preserve .Position(.Position.Length)
        i = .Position.Length - 1
      End If
      ' ReDim leaves the new slot as Nothing, so the object has to be created here before its
      ' fields can be set.
      .Position(i) = New DokBKP.E_Body.E_Pos

      With .Position(i)
        .Code = Code
        .Text = Text
        .Suchtitel = Suchtitel
        .HinweistextKosten = HinweistextKosten
      End With
    End With
  End Sub

  ''' <summary>
  ''' Returns an empty string when serialization fails. No exception reaches the caller.
  ''' </summary>
  Public Function Dok_as_String() As String
    Return Dok_Serialize(Me.Dok)
  End Function

  Private Function Dok_Serialize(ByVal X As DokBKP) As String
    ' The serializer is built for DokBKP explicitly, so the root name and attribute mappings
    ' declared on that class apply.
    Dim XBytes As Byte() = Dok_Serialize_Dok(X, GetType(DokBKP))
    If XBytes Is Nothing Then
      Return ""
    Else
      ' The serializer's bytes are decoded as UTF-8 to build the returned text.
      Return System.Text.Encoding.UTF8.GetString(XBytes)
    End If
  End Function

  ''' <summary>
  ''' Any serializer exception is swallowed and gives Nothing. The stream is released either way.
  ''' </summary>
  Private Function Dok_Serialize_Dok(ByVal X As Object, ByVal XType As Type) As Byte()
    Dim ms As System.IO.MemoryStream = Nothing
    Try
      Dim xs As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(XType)
      ms = New System.IO.MemoryStream
      xs.Serialize(ms, X)
      ' ToArray copies the bytes out before the Finally block closes the stream.
      Return ms.ToArray
    Catch ex As Exception
      Return Nothing
    Finally
      If ms IsNot Nothing Then
        ms.Close() : ms.Dispose()
      End If
    End Try
  End Function

    ''' <summary>
    ''' X is only assigned a document on success. On failure it is set to Nothing and False is
    ''' returned.
    ''' </summary>
    Private Function Dok_Deserialize(ByRef X As DokBKP, ByVal XString As String) As Boolean
        ' The text is encoded back to UTF-8 to match the decoding in Dok_Serialize.
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(XString)
        Dim _X As Object = Nothing
        If Dok_Deserialize_Dok(_X, GetType(DokBKP), bytes) Then
            X = CType(_X, DokBKP)
            Return True
        Else
            ' If deserialization fails, the caller's variable is cleared, so no earlier document
            ' survives the failed call.
            X = Nothing
            Return False
        End If
    End Function

    Private Function Dok_Deserialize_Dok(ByRef X As Object, ByVal XType As Type, ByVal Bytes As Byte()) As Boolean
        Dim ms As System.IO.MemoryStream = Nothing
        Try
            Dim xs As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(XType)
            ms = New System.IO.MemoryStream(Bytes)
            ' Malformed or mismatched XML makes Deserialize throw, and that exception is caught
            ' below and turned into False.
            X = xs.Deserialize(ms)
            Return True
        Catch ex As Exception
            Return False
        Finally
            If ms IsNot Nothing Then
                ms.Close() : ms.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The root element is LANLAVIK, with Head and Body as child elements in declaration order.
    ''' </summary>
    <XmlRoot("LANLAVIK")> Public Class DokBKP
        <XmlAttribute> Public type As String
        Public Head As New E_Head
        Public Body As New E_Body
        Public Class E_Head
            ''' <summary>
            ''' The classification is written as a Classification element that carries its data only
            ''' in attributes.
            ''' </summary>
            <System.Xml.Serialization.XmlElement("Classification")> Public Gliederung As New E_Gliederung
            Public Class E_Gliederung
                ''' <summary>
                ''' Fields left as Nothing are omitted as attributes, so a position without a search
                ''' title has no S attribute.
                ''' </summary>
                <XmlAttribute("Abbr")> Public Abkürzung As String
                <XmlAttribute("Title")> Public Titel As String
                <XmlAttribute("Language")> Public Sprache As String
                <XmlAttribute("Version")> Public Versionsjahr As String
                <XmlAttribute("Release")> Public Ausgabejahr As String
            End Class
        End Class
        Public Class E_Body
            <System.Xml.Serialization.XmlElement("I")> Public Position() As E_Pos
            Public Class E_Pos
                ''' <summary>
                ''' Each position's four values are written as the short attributes C, T, S and H.
                ''' </summary>
                <XmlAttribute("C")> Public Code As String
                <XmlAttribute("T")> Public Text As String
                <XmlAttribute("S")> Public Suchtitel As String
                <XmlAttribute("H")> Public HinweistextKosten As String
            End Class
        End Class
    End Class
End Class
