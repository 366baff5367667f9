''' <summary>
''' Builds a directory of divisions and chapters and converts it to and from XML in the same way as
''' the chapter document. Setze_Gliederung treats numbers divisible by 100 as top-level divisions
''' and files every other number under the division added last, so the order of calls decides the
''' nesting. Setze_Kapitel adds chapter entries to a separate flat list that does not depend on the
''' divisions. Dok_as_String and Dok_set_String report failures as an empty string or False.
''' </summary>
Public Class clsNPKKV

    ''' <summary>
    ''' All Setze_ methods write here. Dok_set_String replaces it, or sets it to Nothing when
    ''' parsing fails.
    ''' </summary>
    Public Dok As New DokNPKKV
    Public Sub New()
        ' Uses the same root element LANLAVIK as the chapter document; this type value marks the
        ' directory.
        Dok.type = "CSD Divisions"
    End Sub

    ''' <summary>
    ''' Overwrites the four head attributes and stores the years as decimal text.
    ''' </summary>
    Public Sub Setze_Verzeichnis(ByVal Titel As String, ByVal Sprache As String, ByVal Versionsjahr As Integer, ByVal Ausgabejahr As Integer)
        With Dok.Head
            .Titel = Titel
            .Sprache = Sprache
            .Versionsjahr = Versionsjahr.ToString
            .Ausgabejahr = Ausgabejahr.ToString
        End With
    End Sub

    ''' <summary>
    ''' Example: the call sequence 100, 110, 120, 200 gives D 100 with SD 110 and SD 120, then D
    ''' 200. Zero also counts as top-level, because 0 Mod 100 = 0. The first call must use a
    ''' multiple of 100, or reading Length on the still-empty division array throws.
    ''' </summary>
    Public Sub Setze_Gliederung(ByVal Nummer As Integer, ByVal Text As String)
        If Dok.Body.Gliederungen Is Nothing Then Dok.Body.Gliederungen = New DokNPKKV.E_Body.E_G
        If Nummer Mod 100 = 0 Then
            With Dok.Body.Gliederungen
                Dim i As Integer
                If .Gliederung Is Nothing Then
                    ReDim Preserve .Gliederung(0)
                    i = 0
                Else
                    ' The array grows by one, and the new division takes the last index.
                    ReDim Preserve .Gliederung(.Gliederung.Length)
                    i = .Gliederung.Length - 1
                End If
                .Gliederung(i) = New DokNPKKV.E_Body.E_G.E_Gld
                With .Gliederung(i)
                    .Nummer = Nummer.ToString
                    .Text = Text
                End With
            End With
        Else
            ' The sub-division goes under the top-level division added most recently, no matter
            ' how its number relates to that division's number.
            With Dok.Body.Gliederungen.Gliederung(Dok.Body.Gliederungen.Gliederung.Length - 1)
                Dim i As Integer
                If .UnterGliederung Is Nothing Then
                    ReDim Preserve .UnterGliederung(0)
                    i = 0
                Else
                    ReDim Preserve .UnterGliederung(.UnterGliederung.Length)
                    i = .UnterGliederung.Length - 1
                End If
                .UnterGliederung(i) = New DokNPKKV.E_Body.E_G.E_Gld.E_UGld
                With .UnterGliederung(i)
                    .Nummer = Nummer.ToString
                    .Text = Text
                End With
            End With
        End If
    End Sub

    ''' <summary>
    ''' Appends one WS entry per call and creates the Worksections element on the first call. The
    ''' year is written as the R attribute.
    ''' </summary>
    Public Sub Setze_Kapitel(ByVal Nummer As Integer, ByVal Text As String, ByVal Ausgabejahr As Integer)
        If Dok.Body.KapitelListe Is Nothing Then Dok.Body.KapitelListe = New DokNPKKV.E_Body.E_WS
        With Dok.Body.KapitelListe
            Dim i As Integer
            If .Kapitel Is Nothing Then
                ReDim Preserve .Kapitel(0)
                i = 0
            Else
                ReDim Preserve .Kapitel(.Kapitel.Length)
                i = .Kapitel.Length - 1
            End If
            .Kapitel(i) = New DokNPKKV.E_Body.E_WS.E_Kapitel
            With .Kapitel(i)
                .Nummer = Nummer.ToString
                .Text = Text
                .Ausgabejahr = Ausgabejahr.ToString
            End With
        End With
    End Sub

#Region "Serialisieren"

    Public Function Dok_as_String() As String
        Return Dok_Serialize(Dok)
    End Function

    ''' <summary>
    ''' On failure this returns False, and Dok becomes Nothing.
    ''' </summary>
    Public Function Dok_set_String(ByVal xml As String) As Boolean
        Return Dok_Deserialize(Dok, xml)
    End Function

    Private Function Dok_Serialize(ByVal X As DokNPKKV) As String
        'Die Methode serialisiert ein Objekt zu xml.

        Dim Bytes As Byte() = Dok_Serialize_Dok(X, GetType(DokNPKKV))
        If Bytes Is Nothing Then
            Return ""
        Else
            Return System.Text.Encoding.UTF8.GetString(Bytes)
        End If

    End Function
    ''' <summary>
    ''' Each exception is swallowed and reported as Nothing. The bytes are copied out before the
    ''' stream is disposed.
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

    Private Function Dok_Deserialize(ByRef X As DokNPKKV, ByVal XString As String) As Boolean
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(XString)

        Dim XS As Object = Nothing
        If Dok_Deserialize_Dok(XS, GetType(DokNPKKV), bytes) Then
            X = XS
            Return True
        Else
            X = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' Parse errors and an unexpected root element come back as False, and X is left unassigned.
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
    ''' Arrays marked with XmlElement are written without a wrapper: D elements sit directly inside
    ''' Divisions, SD elements inside D, and WS elements inside Worksections.
    ''' </summary>
    <System.Xml.Serialization.XmlRoot("LANLAVIK")>
    Public Class DokNPKKV
        <System.Xml.Serialization.XmlAttribute()>
        Public type As String
        Public Head As New E_Head
        Public Body As New E_Body

        Public Class E_Head
            <System.Xml.Serialization.XmlAttribute("Title")>
            Public Titel As String
            <System.Xml.Serialization.XmlAttribute("Language")>
            Public Sprache As String
            <System.Xml.Serialization.XmlAttribute("Version")>
            Public Versionsjahr As String
            <System.Xml.Serialization.XmlAttribute("Release")>
            Public Ausgabejahr As String
        End Class

        Public Class E_Body
            ''' <summary>
            ''' Stays Nothing, and so is left out of the XML, until Setze_Gliederung is first
            ''' called.
            ''' </summary>
            <System.Xml.Serialization.XmlElement("Divisions")>
            Public Gliederungen As E_G
            ''' <summary>
            ''' Stays Nothing until Setze_Kapitel is first called.
            ''' </summary>
            <System.Xml.Serialization.XmlElement("Worksections")>
            Public KapitelListe As E_WS

            Public Class E_G
                <System.Xml.Serialization.XmlElement("D")>
                Public Gliederung() As E_Gld
                Public Class E_Gld
                    <System.Xml.Serialization.XmlAttribute("N")>
                    Public Nummer As String
                    <System.Xml.Serialization.XmlAttribute("T")>
                    Public Text As String
                    <System.Xml.Serialization.XmlElement("SD")>
                    Public UnterGliederung() As E_UGld
                    Public Class E_UGld
                        <System.Xml.Serialization.XmlAttribute("N")>
                        Public Nummer As String
                        <System.Xml.Serialization.XmlAttribute("T")>
                        Public Text As String
                    End Class
                End Class
            End Class

            Public Class E_WS
                <System.Xml.Serialization.XmlElement("WS")>
                Public Kapitel() As E_Kapitel
                Public Class E_Kapitel
                    <System.Xml.Serialization.XmlAttribute("N")>
                    Public Nummer As String
                    <System.Xml.Serialization.XmlAttribute("T")>
                    Public Text As String
                    <System.Xml.Serialization.XmlAttribute("R")>
                    Public Ausgabejahr As String
                End Class
            End Class

        End Class
    End Class

End Class
