' Converts one PBXF document between an in-memory object tree and its XML text, using
' XmlSerializer over the nested DokPBXF classes. Most numeric, boolean and date values exist twice
' in the tree. A zz_ string field is what XmlSerializer reads and writes, and an XmlIgnore typed
' partner holds the value the rest of the program works with. Dok_XMLString drives both
' directions. Reading it first copies each reachable typed field into its string partner and then
' serializes Dok; assigning it deserializes into a fresh tree and then fills the typed fields from
' the strings. The pbxf_ helpers fix the text format of those values, and LastError records
' whether the last assignment parsed.
Option Explicit On
Option Strict On

Imports System.Xml.Serialization
Imports System.IO

''' <summary>
''' Holds one document tree in Dok and converts it to and from XML text. Its only members reachable
''' from outside are Dok, LastError, the constructor, Dok_XMLString and the nested DokPBXF type.
''' </summary>
Public Class clsPBXF
    ''' <summary>
    ''' The whole document tree. A successful assignment to Dok_XMLString replaces this reference
    ''' with a newly deserialized tree, so objects a caller took from the previous Dok are no longer
    ''' part of it afterwards; a failed assignment keeps the old tree.
    ''' </summary>
    Public Dok As New DokPBXF
    ''' <summary>
    ''' Starts at 0 and is only set by the Dok_XMLString setter; reading the property never changes
    ''' it, so a serialization failure shows only as an empty returned string.
    ''' </summary>
    Friend LastError As Integer

    ''' <summary>
    ''' Presets the two root attributes for a document built in code. A tree loaded through
    ''' Dok_XMLString replaces Dok, so it carries whatever DocClass and DocDev the XML held, or
    ''' Nothing if those attributes were absent.
    ''' </summary>
    Sub New()
        Dok.DocClass = "1"
        Dok.DocDev = "pet"
    End Sub

#Region "XMLString"
    ''' <summary>
    ''' Reading returns the XML text of Dok; writing parses XML text into Dok. Both directions go
    ''' through p_Arbeitsvariablen, so the typed working fields and their zz_ string partners agree
    ''' with the XML.
    ''' </summary>
    Public Property Dok_XMLString As String
        Get
            ' Must run before serializing, because XmlSerializer only sees the zz_ strings;
            ' without it, edits made to the typed fields would be missing from the output. As a
            ' side effect the getter overwrites each zz_ field the walk reaches, so values written
            ' directly into those strings do not survive a read of this property.
            p_Arbeitsvariablen(False)
            ' Gives an empty string when XmlSerializer throws, since Dok_Serialize turns a missing
            ' byte array into "".
            Return Dok_Serialize(Dok)
        End Get
        Set(value As String)
            ' On failure Dok_Deserialize leaves Dok as it was. After a failed load, LastError
            ' is 1.
            If Dok_Deserialize(Dok, value) Then
                ' Reset on success so that an earlier failure does not linger.
                LastError = 0
                ' Runs only after Dok points at the new tree and fills its typed fields from the
                ' just-read zz_ strings. Before this call the typed fields of the new tree still
                ' hold their defaults (0, False or DateTime.MinValue).
                p_Arbeitsvariablen(True)
            Else
                ' Dok still holds the previous tree, including its typed values, because
                ' Dok_Deserialize assigns only after a successful parse.
                LastError = 1
            End If
        End Set
    End Property

#Region "Arbeitsvariablen"
    ''' <summary>
    ''' Arbeitsvariablen ans Serialisierungsobjekt übergeben oder von dort einlesen
    ''' </summary>
    ''' <param name="NachEinlesen"></param>
    Private Sub p_Arbeitsvariablen(NachEinlesen As Boolean)

        'Head
        With Dok.Head.Dokument
            ' Each block below follows the same pattern. With NachEinlesen True the zz_ strings
            ' read from XML are parsed into the typed fields; with False the typed fields are
            ' formatted back into the strings. Members that field initializers create are entered
            ' without a Nothing check, while optional children are checked first.
            If NachEinlesen Then
                ' An empty or missing attribute and unparsable text both give 0; for example
                ' Spr="" and Spr="x" both yield LANLAVIKSpr = 0.
                .LANLAVIKSpr = pbxf_CInt(.zz_LANLAVIKSpr)
                ' Flags accept whatever CBool accepts, such as "1", "True" or "-1"; anything else,
                ' or no attribute at all, gives False.
                .NPK = pbxf_CBool(.zz_NPK)
                .IstWerkvertrag = pbxf_CBool(.zz_IstWerkvertrag)
                .WerkvertragUntAdrNr = pbxf_CInt(.zz_WerkvertragUntAdrNr)
                ' Parsed with CDate under the current culture. The sortable pattern that pbxf_CStr
                ' writes is read back, and empty or unparsable text gives DateTime.MinValue.
                .LetzteÄnderung = pbxf_CDate(.zz_LetzteÄnderung)
                .Schreibgeschützt = pbxf_CBool(.zz_Schreibgeschützt)
                .ExportUntAdrNr = pbxf_CInt(.zz_ExportUntAdrNr)
            Else
                ' A value of 0 becomes Nothing, and XmlSerializer writes no attribute for a
                ' Nothing string. So 0 and absent look the same in the file, and both read back as
                ' 0.
                .zz_LANLAVIKSpr = pbxf_CStr(.LANLAVIKSpr)
                ' True is written as "1"; False becomes Nothing and the attribute is left out.
                .zz_NPK = pbxf_CStr(.NPK)
                .zz_IstWerkvertrag = pbxf_CStr(.IstWerkvertrag)
                .zz_WerkvertragUntAdrNr = pbxf_CStr(.WerkvertragUntAdrNr)
                ' Goes through pbxf_CStr(DateTime), which picks the output shape from the date
                ' part and the time-of-day part separately; DateTime.MinValue leaves the attribute
                ' out.
                .zz_LetzteÄnderung = pbxf_CStr(.LetzteÄnderung)
                .zz_Schreibgeschützt = pbxf_CStr(.Schreibgeschützt)
                .zz_ExportUntAdrNr = pbxf_CStr(.ExportUntAdrNr)
            End If
        End With

        ' The options carry only flags, so a set option ends up as T30Z="1" or VD="1" in the XML.
        With Dok.Head.Optionen
            If NachEinlesen Then
                .Text30Zeichen = pbxf_CBool(.zz_Text30Zeichen)
                .VariablenDrucken = pbxf_CBool(.zz_VariablenDrucken)
            Else
                .zz_Text30Zeichen = pbxf_CStr(.Text30Zeichen)
                .zz_VariablenDrucken = pbxf_CStr(.VariablenDrucken)
            End If
        End With

        ' Of the members of Gliederungen only OGL, KAG and EGL hold typed working fields. NGL,
        ' RGL, AV and ET contain plain strings and need no conversion. Each member is Nothing
        ' unless the XML or the caller supplied it.
        With Dok.Head.Gliederungen
            If .OGL IsNot Nothing Then
                With .OGL
                    If .Objekt IsNot Nothing Then
                        For i1 As Integer = 0 To .Objekt.Length - 1
                            With .Objekt(i1)
                                If NachEinlesen Then
                                    .Inaktiv = pbxf_CBool(.zz_Inaktiv)
                                Else
                                    .zz_Inaktiv = pbxf_CStr(.Inaktiv)
                                End If
                            End With
                        Next
                    End If
                End With
            End If

            ' KAG and EGL have identical typed fields and are converted the same way, each only
            ' when present.
            If .KAG IsNot Nothing Then
                With .KAG
                    If NachEinlesen Then
                        ' Standardgliederung, Ausgabejahr and CodeFormat follow the integer rules,
                        ' so missing or non-numeric text becomes 0.
                        .Standardgliederung = pbxf_CInt(.zz_Standardgliederung)
                        .Ausgabejahr = pbxf_CInt(.zz_Ausgabejahr)
                        .CodeFormat = pbxf_CInt(.zz_CodeFormat)
                    Else
                        .zz_Standardgliederung = pbxf_CStr(.Standardgliederung)
                        .zz_Ausgabejahr = pbxf_CStr(.Ausgabejahr)
                        .zz_CodeFormat = pbxf_CStr(.CodeFormat)
                    End If
                End With
            End If

            ' E_G_EGL uses the same attribute names SG, SGA and CF as E_G_KAG, so this block
            ' mirrors the one above.
            If .EGL IsNot Nothing Then
                With .EGL
                    If NachEinlesen Then
                        .Standardgliederung = pbxf_CInt(.zz_Standardgliederung)
                        .Ausgabejahr = pbxf_CInt(.zz_Ausgabejahr)
                        .CodeFormat = pbxf_CInt(.zz_CodeFormat)
                    Else
                        .zz_Standardgliederung = pbxf_CStr(.Standardgliederung)
                        .zz_Ausgabejahr = pbxf_CStr(.Ausgabejahr)
                        .zz_CodeFormat = pbxf_CStr(.CodeFormat)
                    End If
                End With
            End If

        End With

        ' Etappe is skipped when Nothing; otherwise the loop converts each entry.
        With Dok.Head.Ausmassetappen
            If .Etappe IsNot Nothing Then

                For i As Integer = 0 To .Etappe.Length - 1
                    With .Etappe(i)
                        If NachEinlesen Then
                            .Nummer = pbxf_CInt(.zz_Nummer)
                            .Datum = pbxf_CDate(.zz_Datum)
                            .Abgerechnet = pbxf_CBool(.zz_Abgerechnet)
                            .AbrDatum = pbxf_CDate(.zz_AbrDatum)
                            ' VAFaktor and VARundung use Val, so only a dot works as decimal
                            ' separator. F="1.5" gives 1.5, while F="1,5" gives 1 because Val
                            ' stops at the comma.
                            .VAFaktor = pbxf_CDbl(.zz_VAFaktor)
                            .VARundung = pbxf_CDbl(.zz_VARundung)
                        Else
                            .zz_Nummer = pbxf_CStr(.Nummer)
                            ' Datum and AbrDatum both go through the date formatter, so a date at
                            ' midnight is written in the sortable pattern with a T00:00:00 time
                            ' part.
                            .zz_Datum = pbxf_CStr(.Datum)
                            .zz_Abgerechnet = pbxf_CStr(.Abgerechnet)
                            .zz_AbrDatum = pbxf_CStr(.AbrDatum)
                            .zz_VAFaktor = pbxf_CStr(.VAFaktor)
                            ' A Double of 0 leaves the R attribute out. Any other value is written
                            ' with a dot as decimal separator, so Val reads it back unchanged.
                            .zz_VARundung = pbxf_CStr(.VARundung)
                        End If
                    End With
                Next
            End If
        End With

        ' Each G entry of Detailmengegruppen carries only a number and a date, converted under the
        ' same integer and date rules as the Etappe entries.
        With Dok.Head.Detailmengegruppen
            If .Gruppe IsNot Nothing Then
                For i As Integer = 0 To .Gruppe.Length - 1
                    With .Gruppe(i)
                        If NachEinlesen Then
                            .Nummer = pbxf_CInt(.zz_Nummer)
                            .Datum = pbxf_CDate(.zz_Datum)
                        Else
                            .zz_Nummer = pbxf_CStr(.Nummer)
                            .zz_Datum = pbxf_CStr(.Datum)
                        End If
                    End With
                Next
            End If
        End With

        'Body
        With Dok.Body
            ' The body walk descends Kapitel, Position, Variable, Leistungsposition and Teilmenge
            ' in that nesting, checking each array and optional child object for Nothing before
            ' entering it.
            If .Kapitel IsNot Nothing Then
                For i1 As Integer = 0 To .Kapitel.Length - 1
                    With .Kapitel(i1)
                        If NachEinlesen Then
                            ' KapNr, Version and Ausgabe are integers; Titel stays a plain string
                            ' and is not touched here.
                            .KapNr = pbxf_CInt(.zz_KapNr)
                            .Version = pbxf_CInt(.zz_Version)
                            .Ausgabe = pbxf_CInt(.zz_Ausgabe)
                            .Inaktiv = pbxf_CBool(.zz_Inaktiv)
                        Else
                            .zz_KapNr = pbxf_CStr(.KapNr)
                            .zz_Version = pbxf_CStr(.Version)
                            .zz_Ausgabe = pbxf_CStr(.Ausgabe)
                            .zz_Inaktiv = pbxf_CStr(.Inaktiv)
                        End If
                        ' Positions are converted inside their Kapitel entry, so this With block
                        ' also covers each position's variables and Leistungsposition.
                        If .Position IsNot Nothing Then
                            For i2 As Integer = 0 To .Position.Length - 1
                                With .Position(i2)
                                    If NachEinlesen Then
                                        .PosNr = pbxf_CInt(.zz_PosNr)
                                        .Inaktiv = pbxf_CBool(.zz_Inaktiv)
                                    Else
                                        .zz_PosNr = pbxf_CStr(.PosNr)
                                        .zz_Inaktiv = pbxf_CStr(.Inaktiv)
                                    End If
                                    If .Variable IsNot Nothing Then
                                        For i3 As Integer = 0 To .Variable.Length - 1
                                            With .Variable(i3)
                                                If NachEinlesen Then
                                                    .VarNr = pbxf_CInt(.zz_VarNr)
                                                    .EPktUnternehmer = pbxf_CInt(.zz_EPktUnternehmer)
                                                    .Alternativgruppe = pbxf_CInt(.zz_Alternativgruppe)
                                                    .Old_AltVarAuswahlUnt = pbxf_CBool(.zz_Old_AltVarAuswahlUnt)
                                                    .Inaktiv = pbxf_CBool(.zz_Inaktiv)
                                                Else
                                                    .zz_VarNr = pbxf_CStr(.VarNr)
                                                    .zz_EPktUnternehmer = pbxf_CStr(.EPktUnternehmer)
                                                    .zz_Alternativgruppe = pbxf_CStr(.Alternativgruppe)
                                                    .zz_Old_AltVarAuswahlUnt = pbxf_CStr(.Old_AltVarAuswahlUnt)
                                                    .zz_Inaktiv = pbxf_CStr(.Inaktiv)
                                                End If
                                            End With
                                        Next
                                    End If
                                    ' Leistungsposition is optional for each position. Its two
                                    ' flags are converted before the Teilmenge array below.
                                    If .Leistungsposition IsNot Nothing Then
                                        With .Leistungsposition
                                            If NachEinlesen Then
                                                .PosHatTeilmengen = pbxf_CBool(.zz_PosHatTeilmengen)
                                                .PreisBeiTeilmengen = pbxf_CBool(.zz_PreisBeiTeilmengen)
                                            Else
                                                .zz_PosHatTeilmengen = pbxf_CStr(.PosHatTeilmengen)
                                                .zz_PreisBeiTeilmengen = pbxf_CStr(.PreisBeiTeilmengen)
                                            End If

                                            ' Menge, Preis, Gliederung and Info are created by
                                            ' field initializers of each E_LP_Teilmenge. Each is
                                            ' still checked, so one that was set to Nothing is
                                            ' simply skipped.
                                            If .Teilmenge IsNot Nothing Then
                                                For i4 As Integer = 0 To .Teilmenge.Length - 1

                                                    With .Teilmenge(i4)
                                                        If .Menge IsNot Nothing Then
                                                            With .Menge
                                                                If NachEinlesen Then
                                                                    ' Menge uses the Double rules, so a quantity of 2.5
                                                                    ' is written as M="2.5" and 0 leaves the attribute
                                                                    ' out.
                                                                    .Menge = pbxf_CDbl(.zz_Menge)
                                                                Else
                                                                    .zz_Menge = pbxf_CStr(.Menge)
                                                                End If
                                                                ' Ausmass and its etappe entries are optional. The
                                                                ' two i5 loops below are separate scopes, so the
                                                                ' name can be reused.
                                                                If .Ausmass IsNot Nothing Then
                                                                    With .Ausmass
                                                                        If NachEinlesen Then
                                                                            .VAFaktor = pbxf_CDbl(.zz_VAFaktor)
                                                                            .VARundung = pbxf_CDbl(.zz_VARundung)
                                                                        Else
                                                                            .zz_VAFaktor = pbxf_CStr(.VAFaktor)
                                                                            .zz_VARundung = pbxf_CStr(.VARundung)
                                                                        End If

                                                                        If .Ausmassetappe IsNot Nothing Then
                                                                            For i5 As Integer = 0 To .Ausmassetappe.Length - 1
                                                                                With .Ausmassetappe(i5)
                                                                                    If NachEinlesen Then
                                                                                        ' EtNr is an integer and EtTotal a Double; the
                                                                                        ' Zeilen text of each entry is left as it is.
                                                                                        .EtNr = pbxf_CInt(.zz_EtNr)
                                                                                        .EtTotal = pbxf_CDbl(.zz_EtTotal)
                                                                                    Else
                                                                                        .zz_EtNr = pbxf_CStr(.EtNr)
                                                                                        .zz_EtTotal = pbxf_CStr(.EtTotal)
                                                                                    End If
                                                                                End With
                                                                            Next
                                                                        End If
                                                                    End With

                                                                End If

                                                                ' Detailmenge is optional, and only its groups carry
                                                                ' values that need converting.
                                                                If Not .Detailmenge Is Nothing Then
                                                                    With .Detailmenge
                                                                        If Not .Detailmengengruppen Is Nothing Then
                                                                            For i5 As Integer = 0 To .Detailmengengruppen.Length - 1
                                                                                With .Detailmengengruppen(i5)
                                                                                    If NachEinlesen Then
                                                                                        .GrNr = pbxf_CInt(.zz_GrNr)
                                                                                        .GrTotal = pbxf_CDbl(.zz_GrTotal)
                                                                                    Else
                                                                                        .zz_GrNr = pbxf_CStr(.GrNr)
                                                                                        .zz_GrTotal = pbxf_CStr(.GrTotal)
                                                                                    End If
                                                                                End With
                                                                            Next
                                                                        End If
                                                                    End With
                                                                End If

                                                            End With
                                                        End If
                                                        If .Preis IsNot Nothing Then
                                                            With .Preis
                                                                If NachEinlesen Then
                                                                    ' Preis follows the Double rules, so P="12.5" reads
                                                                    ' as 12.5; Preisart and Preisbemerkung stay strings.
                                                                    .Preis = pbxf_CDbl(.zz_Preis)
                                                                Else
                                                                    .zz_Preis = pbxf_CStr(.Preis)
                                                                End If
                                                            End With
                                                        End If
                                                        If .Gliederung IsNot Nothing Then
                                                            With .Gliederung
                                                                If NachEinlesen Then
                                                                    ' E_LP_Gliederung.IstLeer tests the typed
                                                                    ' PreisrelevanteVorbemerkung rather than the PV
                                                                    ' string, so for loaded data IstLeer only gives a
                                                                    ' meaningful result after this conversion.
                                                                    .PreisrelevanteVorbemerkung = pbxf_CInt(.zz_PreisrelevanteVorbemerkung)
                                                                Else
                                                                    .zz_PreisrelevanteVorbemerkung = pbxf_CStr(.PreisrelevanteVorbemerkung)
                                                                End If
                                                            End With
                                                        End If

                                                        If .Info IsNot Nothing Then
                                                            With .Info
                                                                If NachEinlesen Then
                                                                    ' Laufnummer is the only converted value in Info;
                                                                    ' Verbandskalkulation stays a string.
                                                                    .Laufnummer = pbxf_CInt(.zz_Laufnummer)
                                                                Else
                                                                    .zz_Laufnummer = pbxf_CStr(.Laufnummer)
                                                                End If
                                                            End With
                                                        End If

                                                    End With
                                                Next
                                            End If
                                        End With
                                    End If
                                End With
                            Next
                        End If
                    End With
                Next
            End If
        End With

        ' The document-level conditions use the same helper as each Unternehmer entry's UntKond
        ' further down, since both are E_Konditionen.
        p_Arbeitsvariablen_Konditionen(Dok.Body.Konditionen, NachEinlesen)

        ' Body.Unternehmer is created by a field initializer; only the Unternehmer array inside it
        ' is checked for Nothing.
        With Dok.Body.Unternehmer
            If .Unternehmer IsNot Nothing Then
                For i1 As Integer = 0 To .Unternehmer.Length - 1
                    With .Unternehmer(i1)
                        ' UntAdresse is entered without a Nothing check. It relies on the field
                        ' initializer of E_Unternehmer, which also runs when the serializer
                        ' creates an entry.
                        With .UntAdresse
                            If NachEinlesen Then
                                .AdrNr = pbxf_CInt(.zz_AdrNr)
                                .AdrGr = pbxf_CInt(.zz_AdrGr)
                            Else
                                .zz_AdrNr = pbxf_CStr(.AdrNr)
                                .zz_AdrGr = pbxf_CStr(.AdrGr)
                            End If
                        End With

                        ' Each UntPreis carries KPosNr as an integer and Preis and Menge as
                        ' Doubles. Its optional Gliederung has its PV value converted as well.
                        If .UntPreis IsNot Nothing Then
                            For i2 As Integer = 0 To .UntPreis.Length - 1
                                With .UntPreis(i2)
                                    If NachEinlesen Then
                                        .KPosNr = pbxf_CInt(.zz_KPosNr)
                                        .Preis = pbxf_CDbl(.zz_Preis)
                                        .Menge = pbxf_CDbl(.zz_Menge)
                                    Else
                                        .zz_KPosNr = pbxf_CStr(.KPosNr)
                                        .zz_Preis = pbxf_CStr(.Preis)
                                        .zz_Menge = pbxf_CStr(.Menge)
                                    End If

                                    If Not .Gliederung Is Nothing Then
                                        With .Gliederung
                                            If NachEinlesen Then
                                                ' As with PreisrelevanteVorbemerkung,
                                                ' E_UntPosGLD.IstLeer tests the typed PrVB, so it
                                                ' depends on this conversion for loaded data.
                                                .PrVB = pbxf_CInt(.zz_PrVB)
                                            Else
                                                .zz_PrVB = pbxf_CStr(.PrVB)
                                            End If

                                        End With
                                    End If

                                End With
                            Next
                        End If

                        ' UntText entries convert KPosNr and VarNr; their text is XmlText and
                        ' stays as read.
                        If .UntText IsNot Nothing Then
                            For i2 As Integer = 0 To .UntText.Length - 1
                                With .UntText(i2)
                                    If NachEinlesen Then
                                        .KPosNr = pbxf_CInt(.zz_KPosNr)
                                        .VarNr = pbxf_CInt(.zz_VarNr)
                                    Else
                                        .zz_KPosNr = pbxf_CStr(.KPosNr)
                                        .zz_VarNr = pbxf_CStr(.VarNr)
                                    End If
                                End With
                            Next
                        End If

                        ' A Nothing UntKond is handled inside the helper, so no check is needed
                        ' here.
                        p_Arbeitsvariablen_Konditionen(.UntKond, NachEinlesen)
                    End With
                Next
            End If
        End With

    End Sub

    ''' <summary>
    ''' Converts one E_Konditionen block and its Kondition entries in the direction given by
    ''' NachEinlesen. It is called once for Body.Konditionen and once for each Unternehmer entry. A
    ''' Nothing block is skipped, so callers need not check.
    ''' </summary>
    Private Sub p_Arbeitsvariablen_Konditionen(ByRef Konditionen As DokPBXF.E_Body.E_Konditionen, NachEinlesen As Boolean)

        If Konditionen IsNot Nothing Then
            With Konditionen
                If NachEinlesen Then
                    ' Totalbetrag and Auszahlungsbetrag use the Double rules, so T="1500.75" reads
                    ' as 1500.75.
                    .Totalbetrag = pbxf_CDbl(.zz_Totalbetrag)
                    .Auszahlungsbetrag = pbxf_CDbl(.zz_Auszahlungsbetrag)
                Else
                    .zz_Totalbetrag = pbxf_CStr(.Totalbetrag)
                    .zz_Auszahlungsbetrag = pbxf_CStr(.Auszahlungsbetrag)
                End If

                If .Kondition IsNot Nothing Then
                    For i1 As Integer = 0 To .Kondition.Length - 1
                        With .Kondition(i1)
                            If NachEinlesen Then
                                ' KonditionsID, BezugsKonditionsID and Konditionsart follow the
                                ' integer rules, so a missing BID attribute reads as 0.
                                .KonditionsID = pbxf_CInt(.zz_KonditionsID)
                                .BezugsKonditionsID = pbxf_CInt(.zz_BezugsKonditionsID)
                                .Konditionsart = pbxf_CInt(.zz_Konditionsart)
                                ' Konditionswert is a Double, ZahlungsfristTage an integer and
                                ' ZahlungsfristDatum a date. Each is optional on its own, and any
                                ' missing one falls back to its type's default.
                                .Konditionswert = pbxf_CDbl(.zz_Konditionswert)
                                .ZahlungsfristTage = pbxf_CInt(.zz_ZahlungsfristTage)
                                .ZahlungsfristDatum = pbxf_CDate(.zz_ZahlungsfristDatum)
                                .NichtBerücksichtigen = pbxf_CBool(.zz_NichtBerücksichtigen)
                            Else
                                .zz_KonditionsID = pbxf_CStr(.KonditionsID)
                                .zz_BezugsKonditionsID = pbxf_CStr(.BezugsKonditionsID)
                                .zz_Konditionsart = pbxf_CStr(.Konditionsart)
                                .zz_Konditionswert = pbxf_CStr(.Konditionswert)
                                .zz_ZahlungsfristTage = pbxf_CStr(.ZahlungsfristTage)
                                .zz_ZahlungsfristDatum = pbxf_CStr(.ZahlungsfristDatum)
                                .zz_NichtBerücksichtigen = pbxf_CStr(.NichtBerücksichtigen)
                            End If
                        End With
                    Next
                End If
            End With
        End If

    End Sub
#End Region

#Region "Konvertierungsfunktionen"
    ''' <summary>
    ''' Parses attribute text with CInt. Empty or Nothing returns 0 without trying. Any conversion
    ''' exception, such as from non-numeric text or a value beyond Integer range, is swallowed and
    ''' also gives 0, so the caller cannot tell a bad value from a missing one.
    ''' </summary>
    Private Function pbxf_CInt(x As String) As Integer
        Try
            If Not String.IsNullOrEmpty(x) Then Return CInt(x)
        Catch ex As Exception

        End Try
        ' Nothing converts to the Integer default, 0.
        Return Nothing
    End Function
    ''' <summary>
    ''' Formats an Integer for an attribute. 0 returns Nothing, so the attribute is left out of the
    ''' XML. Any other value, negative ones included, goes through CStr; for example 42 gives "42"
    ''' and -3 gives "-3".
    ''' </summary>
    Private Function pbxf_CStr(x As Integer) As String
        If Not x = Nothing Then
            Return CStr(x)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Parses with Val, which ignores the current culture. Val reads a leading number with a dot as
    ''' decimal separator and stops at the first character it cannot use, so "3.25" gives 3.25 and
    ''' "3.25 m" also gives 3.25.
    ''' </summary>
    Private Function pbxf_CDbl(x As String) As Double
        Try
            ' Text with no leading number, such as "abc", makes Val return 0. Any exception is
            ' caught and also ends in 0.
            If Not String.IsNullOrEmpty(x) Then Return Val(x)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Formats a Double for an attribute so that Val in pbxf_CDbl can read it back. A value of 0
    ''' returns Nothing, and the attribute is left out.
    ''' </summary>
    Private Function pbxf_CStr(x As Double) As String
        If Not x = Nothing Then
            'Str behandelt Dezimaltrennzeichen länderabhängig, deshalb:
            Dim ss As String = Str(x).TrimStart
            ' If the trimmed text starts with a dot, a "0" is prepended, so ".25" becomes "0.25".
            If ss.StartsWith(".") Then ss = "0" & ss
            Return ss
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Parses a flag with CBool. "1" and "True" give True, and "0" and "False" give False. Empty,
    ''' missing or unparsable text gives False.
    ''' </summary>
    Private Function pbxf_CBool(x As String) As Boolean
        Try
            If Not String.IsNullOrEmpty(x) Then Return CBool(x)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Writes True as "1" and False as Nothing, so a flag written by this class appears as "1" or
    ''' not at all.
    ''' </summary>
    Private Function pbxf_CStr(x As Boolean) As String
        If x Then
            Return "1"
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Parses a date/time with CDate under the current culture. Empty, missing or unparsable text
    ''' gives DateTime.MinValue, which is the value of Nothing for Date.
    ''' </summary>
    Private Function pbxf_CDate(x As String) As DateTime
        Try
            If Not String.IsNullOrEmpty(x) Then Return CDate(x)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Formats a DateTime by looking at its date part and its time-of-day part separately.
    ''' DateTime.MinValue returns Nothing and leaves the attribute out.
    ''' </summary>
    Private Function pbxf_CStr(x As DateTime) As String
        If Not x = Nothing Then
            Dim datum As Date = x.Date
            Dim zeit As TimeSpan = x.TimeOfDay
            ' Not binds more loosely than = but more tightly than And. The test therefore reads as
            ' (date part is not the minimum) And (time is zero), which matches a pure date at
            ' midnight.
            If Not datum = Nothing And zeit = Nothing Then
                ' The "s" pattern always includes a time, so a pure date is written as
                ' yyyy-MM-ddT00:00:00, the same shape as the final branch produces.
                Return datum.ToString("s")
            ElseIf Not zeit = Nothing And datum = Nothing Then
                ' A time without a date is written as hh:mm:ss.
                Return zeit.ToString("hh\:mm\:ss")
            Else
                ' A value with both a non-minimum date and a nonzero time also uses the sortable
                ' pattern, giving date and time to the second; fractions of a second are dropped.
                Return x.ToString("s")
            End If
        Else
            Return Nothing
        End If
    End Function
#End Region

#Region "Serialisieren"
    ''' <summary>
    ''' Turns a DokPBXF into text by decoding the bytes from Dok_Serialize_Dok as UTF-8. A failed
    ''' serialization gives an empty string instead of an exception.
    ''' </summary>
    Private Function Dok_Serialize(X As DokPBXF) As String
        Dim bytes = Dok_Serialize_Dok(X, GetType(DokPBXF))
        If bytes Is Nothing Then
            Return ""
        Else
            Return Text.Encoding.UTF8.GetString(bytes)
        End If
    End Function

    ''' <summary>
    ''' Runs XmlSerializer for the given type into a MemoryStream and returns the written bytes.
    ''' Returns Nothing when building the serializer or serializing throws.
    ''' </summary>
    Private Function Dok_Serialize_Dok(X As Object, XType As Type) As Byte()
        Dim serializer As XmlSerializer
        Dim stream As MemoryStream = Nothing
        Try
            ' A new XmlSerializer is built on every call. The XML mapping comes from the
            ' attributes on DokPBXF and its nested classes.
            serializer = New XmlSerializer(XType)
            stream = New MemoryStream()
            serializer.Serialize(stream, X)
            ' ToArray copies the buffer before the Finally block closes the stream.
            Return stream.ToArray()
        Catch ex As Exception
            ' The exception is discarded; callers only see the Nothing result.
            Return Nothing
        Finally
            ' stream is still Nothing when the XmlSerializer constructor threw first, hence the
            ' check.
            If stream IsNot Nothing Then
                stream.Close()
                stream.Dispose()
            End If
        End Try
    End Function
#End Region

#Region "Deserialisieren"
    ''' <summary>
    ''' Parses XString into a new DokPBXF and stores it in X. On failure X is left as it was.
    ''' </summary>
    Private Function Dok_Deserialize(ByRef X As DokPBXF, XString As String) As Boolean
        ' Encoding.UTF8.GetBytes throws ArgumentNullException for a Nothing string. This call sits
        ' outside any Try, so such input leaves as an exception rather than a False result.
        Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(XString)
        Dim myX As Object = Nothing
        ' Parses into a local, so X is only replaced once the whole document has been read.
        If Dok_Deserialize_Dok(myX, GetType(DokPBXF), bytes) Then
            ' The cast matches the parse, because the serializer was built for GetType(DokPBXF).
            X = CType(myX, DokPBXF)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds an XmlSerializer for XType and reads the bytes through a MemoryStream. Returns True
    ''' and sets X when Deserialize succeeds. Any exception, for example from malformed XML or a
    ''' root element other than the expected one, returns False.
    ''' </summary>
    Private Function Dok_Deserialize_Dok(ByRef X As Object, XType As Type, Bytes() As Byte) As Boolean
        Dim serializer As XmlSerializer
        Dim stream As MemoryStream = Nothing

        Try
            serializer = New XmlSerializer(XType)
            stream = New MemoryStream(Bytes)
            ' X is assigned only if Deserialize returns, so a parse that throws leaves the
            ' caller's variable as it was.
            X = serializer.Deserialize(stream)
            Return True
        Catch myException As Exception
            Return False
        Finally
            ' Covers the case where the serializer constructor threw before the stream existed.
            If stream IsNot Nothing Then
                stream.Close()
                stream.Dispose()
            End If
        End Try

    End Function
#End Region

#End Region

#Region "Dok"
    ''' <summary>
    ''' Root of the document tree, written as element PBXF. The string in each XmlElement or
    ''' XmlAttribute attribute is what appears in the file. Renaming a field therefore keeps
    ''' existing files readable, while changing one of those strings changes the file format.
    ''' </summary>
    <XmlRootAttribute("PBXF")> Public Class DokPBXF
        <XmlAttributeAttribute("DocClass")> Public DocClass As String   '1=normal (defaultWert)
        <XmlAttributeAttribute("DocDev")> Public DocDev As String       'immer "pet"
        ''' <summary>
        ''' App, Head and Body are created by field initializers, so a new tree can be filled
        ''' without creating them first. The serializer also runs these initializers when it reads a
        ''' document.
        ''' </summary>
        <XmlElement("App")> Public App As New E_App
        <XmlElement("Head")> Public Head As New E_Head
        <XmlElement("Body")> Public Body As New E_Body

        ''' <summary>
        ''' Kept verbatim as two string attributes; nothing here is converted.
        ''' </summary>
        Public Class E_App
            <XmlAttributeAttribute("AppInfo")> Public AppInfo As String         'wie PC3/4
            <XmlAttributeAttribute("AppVersion")> Public AppVersion As String   'wie PC3/4
        End Class

        ''' <summary>
        ''' Groups six sub-elements under short XML names. All six are created by initializers, and
        ''' p_Arbeitsvariablen relies on that when it enters Dokument, Optionen, Gliederungen,
        ''' Ausmassetappen and Detailmengegruppen without checking for Nothing.
        ''' </summary>
        Public Class E_Head
            <XmlElement("P")> Public Projekt As New E_Projekt
            <XmlElement("D")> Public Dokument As New E_Dokument
            <XmlElement("O")> Public Optionen As New E_Optionen
            <XmlElement("G")> Public Gliederungen As New E_Gliederungen
            <XmlElement("AE")> Public Ausmassetappen As New E_Ausmassetappen
            <XmlElement("DG")> Public Detailmengegruppen As New E_Detailmengegruppen

            ''' <summary>
            ''' All project attributes are plain strings and are never converted by
            ''' p_Arbeitsvariablen.
            ''' </summary>
            Public Class E_Projekt
                <XmlAttributeAttribute("GUID")> Public GUID As String
                <XmlAttributeAttribute("Sb")> Public Suchbegriff As String
                <XmlAttributeAttribute("Id")> Public Identifikation As String
                <XmlAttributeAttribute("Bez")> Public Bezeichnung As String
                <XmlAttributeAttribute("B")> Public Beschreibung As String
                <XmlAttributeAttribute("A")> Public Adresse As String
                <XmlAttributeAttribute("Bh")> Public BauherrschaftID As String
                <XmlAttributeAttribute("WE")> Public Währungseinheit As String
            End Class

            ''' <summary>
            ''' Mixes plain strings with zz_ string fields. Each zz_ field has a typed partner among
            ''' the XmlIgnore fields below, and p_Arbeitsvariablen keeps each pair in step.
            ''' </summary>
            Public Class E_Dokument
                <XmlAttributeAttribute("GUID")> Public GUID As String
                <XmlAttributeAttribute("Id")> Public Identifikation As String
                <XmlAttributeAttribute("Bez")> Public Bezeichnung As String
                <XmlAttributeAttribute("B")> Public Beschreibung As String
                <XmlAttributeAttribute("Spr")> Public zz_LANLAVIKSpr As String                       'Sprache (für LANLAVIK)
                <XmlAttributeAttribute("NPK")> Public zz_NPK As String                          'Nur Pauschalpreis kalkulieren
                <XmlAttributeAttribute("AG")> Public Arbeitsgattung As String
                <XmlAttributeAttribute("WV")> Public zz_IstWerkvertrag As String
                <XmlAttributeAttribute("WVU")> Public zz_WerkvertragUntAdrNr As String
                ''' <summary>
                ''' The attribute name contains a non-ASCII letter. XML allows this, but other
                ''' readers of the file must match it exactly.
                ''' </summary>
                <XmlAttributeAttribute("LÄ")> Public zz_LetzteÄnderung As String
                <XmlAttributeAttribute("RO")> Public zz_Schreibgeschützt As String
                <XmlAttributeAttribute("DT")> Public Dokumententyp As String
                <XmlAttributeAttribute("PUA")> Public zz_ExportUntAdrNr As String               'Preisspiegel: Adressnr des Exportunternehmers
                ''' <summary>
                ''' Notizen through Selektion are written as child elements with text content, not
                ''' as attributes.
                ''' </summary>
                <XmlElement("N")> Public Notizen As String
                <XmlElement("Bi")> Public Bilder As String
                <XmlElement("ZDok")> Public Zusatzdokumente As String
                <XmlElement("PRD")> Public PRDProdukte As String
                <XmlElement("Sel")> Public Selektion As String

                ''' <summary>
                ''' XmlIgnore keeps these typed fields out of the XML. They only receive values
                ''' through p_Arbeitsvariablen(True) after a load, and only reach the file through
                ''' p_Arbeitsvariablen(False).
                ''' </summary>
                <XmlIgnore> Public LANLAVIKSpr, WerkvertragUntAdrNr, ExportUntAdrNr As Integer
                <XmlIgnore> Public NPK, IstWerkvertrag, Schreibgeschützt As Boolean
                <XmlIgnore> Public LetzteÄnderung As DateTime

                ''' <summary>
                ''' Infos is created by its initializer and holds only strings, so it is stored
                ''' exactly as read.
                ''' </summary>
                <XmlElement("Infos")> Public Infos As New E_DokumentInfos

                Public Class E_DokumentInfos
                    <XmlAttributeAttribute("T_Eing")> Public TB_Eingabetermin As String     'Eingabetermin (für Dokumente, die als Vorlagen für TB verwendet werden)
                    <XmlAttributeAttribute("T_Ausf")> Public TB_Ausführungstermin As String '... Ausführungs ...
                    <XmlAttributeAttribute("T_PBis")> Public TB_PreisBis As String          '... Preise bis ...
                    <XmlAttributeAttribute("T_OO")> Public TB_OfOrt As String               '... Offertöffnung: Ort ...
                    <XmlAttributeAttribute("T_OD")> Public TB_OfDatum As String             '... Offertöffnung: Datum ...
                    <XmlAttributeAttribute("T_OZ")> Public TB_OfZeit As String             '... Offertöffnung: Zeit ...
                    <XmlAttributeAttribute("T_KV")> Public TB_KVBetrag As String            '... Kostenvoranschlag-Betrag ...

                    <XmlAttributeAttribute("S_Dat")> Public S451_Datum As String            'Schnittstelle 451: Datum
                    <XmlAttributeAttribute("S_Änd")> Public S451_DatumSp As String          '... Datum des letzten Sendens
                    <XmlAttributeAttribute("S_St")> Public S451_Status As String            '... Status
                    <XmlAttributeAttribute("S_Ver")> Public S451_Version As String          '... 451-Version
                    <XmlAttributeAttribute("S_HNr")> Public S451_HilfsNr As String          '... Hilfsnummer
                    <XmlAttributeAttribute("S_Urh")> Public S451_Urheber As String          '... Urheber
                    <XmlAttributeAttribute("S_VV")> Public S451_Vorversion As String        '... Vorversion
                    <XmlAttributeAttribute("S_VE")> Public S451_VECode As String            '... VE-Code (Leistungsbeschreibung)

                    <XmlAttributeAttribute("S_AI")> Public S451_A_ID As String              '... Autor: ID
                    <XmlAttributeAttribute("S_AN")> Public S451_A_Name As String            '... Autor: Name
                    <XmlAttributeAttribute("S_AT")> Public S451_A_Tel As String             '... Autor: Telefon
                    <XmlAttributeAttribute("S_AS")> Public S451_A_Sachb As String           '... Autor: Sachbearbeiter
                    <XmlAttributeAttribute("S_AE")> Public S451_A_Email As String           '... Autor: E-mail

                    <XmlAttributeAttribute("B_Id")> Public BD_ID As String                  'BUILDrop: Id des Ablageobjekts
                    <XmlAttributeAttribute("B_Bez")> Public BD_Bez As String                '... Bezeichnung des Ablageobjekts (Datei)
                    <XmlAttributeAttribute("B_Dat")> Public BD_Dat As String                '... Datum der Vorversion
                    <XmlAttributeAttribute("B_Ver")> Public BD_Ver As String                '... Version des Ablageobjekts
                    <XmlAttributeAttribute("B_Urh")> Public BD_Urh As String                '... Urheber
                    <XmlAttributeAttribute("B_PId")> Public BD_PID As String                '... Id des BUILDrop-Projekts
                    <XmlAttributeAttribute("B_PBez")> Public BD_PBez As String              '... Bezeichnung des BUILDrop-Projekts

                    <XmlAttributeAttribute("M_G")> Public MLV_EKG As String                 'MLV-Import: Elementkategorie-Gruppe
                    <XmlAttributeAttribute("M_AT")> Public MLV_Ausf As String               '... Ausschreibungstext
                    <XmlAttributeAttribute("M_B1")> Public MLV_Bez1 As String               '... Bezeichnung 1
                    <XmlAttributeAttribute("M_B2")> Public MLV_Bez2 As String               '... Bezeichnung 2
                    <XmlAttributeAttribute("M_A")> Public MLV_Autor As String               '... Autor

                End Class
            End Class

            ''' <summary>
            ''' T30Z and VD are the only converted options; FT and the VP element stay strings.
            ''' </summary>
            Public Class E_Optionen
                <XmlAttributeAttribute("T30Z")> Public zz_Text30Zeichen As String
                <XmlAttributeAttribute("VD")> Public zz_VariablenDrucken As String
                <XmlAttributeAttribute("FT")> Public Firmentext As String
                <XmlElement("VP")> Public Optionen_VorhandenePreise As String

                <XmlIgnore> Public Text30Zeichen, VariablenDrucken As Boolean
            End Class

            ''' <summary>
            ''' None of these members has an initializer, so each is Nothing until set.
            ''' p_Arbeitsvariablen checks OGL, KAG and EGL before use and does not visit the others.
            ''' </summary>
            Public Class E_Gliederungen
                <XmlElement("O")> Public OGL As E_G_OGL
                <XmlElement("N")> Public NGL As E_G_NGL
                <XmlElement("R")> Public RGL As E_G_RGL
                <XmlElement("K")> Public KAG As E_G_KAG
                <XmlElement("E")> Public EGL As E_G_EGL
                <XmlElement("AV")> Public AV As E_G_AV
                <XmlElement("ET")> Public ET As E_G_ET
                <XmlElement("AutoG")> Public AutoGliederung As String
                <XmlElement("Rf")> Public ReihenfolgeGliederungen As String

                Public Class E_G_OGL
                    <XmlAttributeAttribute("GV")> Public Gliederungsverwalter As String
                    ''' <summary>
                    ''' XmlElement on an array writes each entry as a repeated O element directly
                    ''' inside the parent, with no wrapper element. Every array in this file is
                    ''' mapped the same way.
                    ''' </summary>
                    <XmlElement("O")> Public Objekt() As E_G_Objekte

                    ''' <summary>
                    ''' Each entry has a code, a text and an Inaktiv flag; only the flag has a typed
                    ''' partner.
                    ''' </summary>
                    Public Class E_G_Objekte
                        <XmlAttributeAttribute("C")> Public Code As String
                        <XmlAttributeAttribute("T")> Public Text As String
                        <XmlAttributeAttribute("I")> Public zz_Inaktiv As String
                        ''' <summary>
                        ''' Positionslage entries nest inside their O entry and hold only strings.
                        ''' </summary>
                        <XmlElement("P")> Public Positionslage() As E_G_Positionslage

                        <XmlIgnore> Public Inaktiv As Boolean

                        Public Class E_G_Positionslage
                            <XmlAttributeAttribute("C")> Public Code As String
                            <XmlAttributeAttribute("T")> Public Text As String
                        End Class
                    End Class

                End Class

                ''' <summary>
                ''' Like RGL, AV and ET below, NGL holds only strings and is not visited by
                ''' p_Arbeitsvariablen.
                ''' </summary>
                Public Class E_G_NGL
                    <XmlAttributeAttribute("GV")> Public Gliederungsverwalter As String
                    <XmlElement("N")> Public Nutzung() As E_G_Nutzung

                    Public Class E_G_Nutzung
                        <XmlAttributeAttribute("C")> Public Code As String
                        <XmlAttributeAttribute("T")> Public Text As String
                    End Class
                End Class

                Public Class E_G_RGL
                    <XmlAttributeAttribute("GV")> Public Gliederungsverwalter As String
                    <XmlElement("R")> Public Raum() As E_G_Raum

                    Public Class E_G_Raum
                        <XmlAttributeAttribute("C")> Public Code As String
                        <XmlAttributeAttribute("T")> Public Text As String
                    End Class
                End Class

                ''' <summary>
                ''' SG, SGA and CF are parsed into the three XmlIgnore integers; Kostenart entries
                ''' stay strings.
                ''' </summary>
                Public Class E_G_KAG
                    <XmlAttributeAttribute("GV")> Public Gliederungsverwalter As String
                    <XmlAttributeAttribute("SG")> Public zz_Standardgliederung As String
                    <XmlAttributeAttribute("SGA")> Public zz_Ausgabejahr As String
                    <XmlAttributeAttribute("CF")> Public zz_CodeFormat As String
                    <XmlElement("K")> Public Kostenart() As E_G_Kostenart

                    <XmlIgnore> Public Standardgliederung, Ausgabejahr, CodeFormat As Integer

                    Public Class E_G_Kostenart
                        <XmlAttributeAttribute("C")> Public Code As String
                        <XmlAttributeAttribute("T")> Public Text As String
                    End Class
                End Class

                ''' <summary>
                ''' Same SG, SGA and CF handling as E_G_KAG; its entries add an M attribute.
                ''' </summary>
                Public Class E_G_EGL
                    <XmlAttributeAttribute("GV")> Public Gliederungsverwalter As String
                    <XmlAttributeAttribute("SG")> Public zz_Standardgliederung As String
                    <XmlAttributeAttribute("SGA")> Public zz_Ausgabejahr As String
                    <XmlAttributeAttribute("CF")> Public zz_CodeFormat As String
                    <XmlElement("E")> Public Element() As E_G_Element

                    <XmlIgnore> Public Standardgliederung, Ausgabejahr, CodeFormat As Integer

                    Public Class E_G_Element
                        <XmlAttributeAttribute("C")> Public Code As String
                        <XmlAttributeAttribute("T")> Public Text As String
                        <XmlAttributeAttribute("M")> Public Mengeneinheit As String
                    End Class

                End Class

                ''' <summary>
                ''' Two levels: each G entry has a Primärvariante string and nested V entries, and
                ''' nothing here is converted.
                ''' </summary>
                Public Class E_G_AV
                    <XmlAttributeAttribute("GV")> Public Gliederungsverwalter As String
                    <XmlElement("G")> Public Gruppe() As E_G_AVGr

                    Public Class E_G_AVGr
                        <XmlAttributeAttribute("C")> Public Code As String
                        <XmlAttributeAttribute("T")> Public Text As String
                        <XmlAttributeAttribute("P")> Public Primärvariante As String

                        <XmlElement("V")> Public Variante() As E_G_AVar

                        Public Class E_G_AVar
                            <XmlAttributeAttribute("C")> Public Code As String
                            <XmlAttributeAttribute("T")> Public Text As String
                        End Class

                    End Class
                End Class

                Public Class E_G_ET
                    <XmlAttributeAttribute("GV")> Public Gliederungsverwalter As String
                    <XmlElement("E")> Public Einrichtungstyp() As E_G_ETyp

                    Public Class E_G_ETyp
                        <XmlAttributeAttribute("C")> Public Code As String
                        <XmlAttributeAttribute("T")> Public Text As String
                    End Class
                End Class
            End Class

            ''' <summary>
            ''' Etappe entries are read and written as repeated E elements inside AE.
            ''' </summary>
            Public Class E_Ausmassetappen
                <XmlElement("E")> Public Etappe() As E_AusmEtappe

                ''' <summary>
                ''' Each entry has a number, two dates, an Abgerechnet flag and two Doubles;
                ''' Bezeichnung stays a string.
                ''' </summary>
                Public Class E_AusmEtappe
                    <XmlAttributeAttribute("N")> Public zz_Nummer As String
                    <XmlAttributeAttribute("B")> Public Bezeichnung As String
                    <XmlAttributeAttribute("D")> Public zz_Datum As String
                    <XmlAttributeAttribute("A")> Public zz_Abgerechnet As String
                    <XmlAttributeAttribute("AD")> Public zz_AbrDatum As String
                    <XmlAttributeAttribute("F")> Public zz_VAFaktor As String
                    <XmlAttributeAttribute("R")> Public zz_VARundung As String

                    <XmlIgnore> Public Nummer As Integer
                    <XmlIgnore> Public Datum As DateTime
                    <XmlIgnore> Public Abgerechnet As Boolean
                    <XmlIgnore> Public AbrDatum As DateTime
                    <XmlIgnore> Public VAFaktor, VARundung As Double
                End Class
            End Class

            Public Class E_Detailmengegruppen
                <XmlElement("G")> Public Gruppe() As E_DmGruppe

                ''' <summary>
                ''' Uses the same N, B and D attributes as E_AusmEtappe, with only Nummer and Datum
                ''' typed.
                ''' </summary>
                Public Class E_DmGruppe
                    <XmlAttributeAttribute("N")> Public zz_Nummer As String
                    <XmlAttributeAttribute("B")> Public Bezeichnung As String
                    <XmlAttributeAttribute("D")> Public zz_Datum As String

                    <XmlIgnore> Public Nummer As Integer
                    <XmlIgnore> Public Datum As DateTime
                End Class
            End Class

        End Class

        ''' <summary>
        ''' Kapitel and Konditionen start as Nothing, while Unternehmer is created by its
        ''' initializer. p_Arbeitsvariablen checks the first two, and the array inside the third.
        ''' </summary>
        Public Class E_Body
            <XmlElement("K")> Public Kapitel() As E_Kapitel
            <XmlElement("C")> Public Konditionen As E_Konditionen
            <XmlElement("U")> Public Unternehmer As New E_Unternehmerliste

            Public Class E_Kapitel
                <XmlAttributeAttribute("N")> Public zz_KapNr As String
                <XmlAttributeAttribute("V")> Public zz_Version As String
                <XmlAttributeAttribute("A")> Public zz_Ausgabe As String
                <XmlAttributeAttribute("T")> Public Titel As String
                <XmlAttributeAttribute("I")> Public zz_Inaktiv As String
                <XmlElement("P")> Public Position() As E_Position

                <XmlIgnore> Public KapNr, Version, Ausgabe As Integer
                <XmlIgnore> Public Inaktiv As Boolean

                ''' <summary>
                ''' A position's own number and Inaktiv flag are typed; Suchtitel and ECO stay
                ''' strings.
                ''' </summary>
                Public Class E_Position
                    <XmlAttributeAttribute("N")> Public zz_PosNr As String
                    <XmlAttributeAttribute("S")> Public Suchtitel As String
                    <XmlAttributeAttribute("ECO")> Public ECO As String
                    <XmlAttributeAttribute("I")> Public zz_Inaktiv As String
                    <XmlElement("V")> Public Variable() As E_Variable
                    ''' <summary>
                    ''' These Gliederung entries hold only strings and are not visited by
                    ''' p_Arbeitsvariablen, so their IstLeer works on loaded data right away.
                    ''' </summary>
                    <XmlElement("G")> Public Gliederung() As E_VB_Gliederung
                    ''' <summary>
                    ''' Has no initializer, so a position read without an L element keeps it as
                    ''' Nothing.
                    ''' </summary>
                    <XmlElement("L")> Public Leistungsposition As E_LP

                    <XmlIgnore> Public PosNr As Integer
                    <XmlIgnore> Public Inaktiv As Boolean

                    Public Class E_Variable
                        <XmlAttributeAttribute("N")> Public zz_VarNr As String
                        <XmlAttributeAttribute("U")> Public zz_EPktUnternehmer As String
                        <XmlAttributeAttribute("G")> Public zz_Alternativgruppe As String
                        <XmlAttributeAttribute("AVA")> Public zz_Old_AltVarAuswahlUnt As String

                        'diese Attribute sollten künftig nicht mehr weitergegeben werden:
                        <XmlAttributeAttribute("ECO")> Public ECO As String
                        <XmlAttributeAttribute("I")> Public zz_Inaktiv As String

                        ''' <summary>
                        ''' XmlText makes Text the element's character content rather than an
                        ''' attribute.
                        ''' </summary>
                        <XmlText()> Public Text As String

                        <XmlIgnore> Public VarNr, EPktUnternehmer, Alternativgruppe As Integer
                        <XmlIgnore> Public Old_AltVarAuswahlUnt, Inaktiv As Boolean
                    End Class

                    ''' <summary>
                    ''' Holds one string per code, with attribute and field names matching the
                    ''' members of E_Gliederungen; nothing here is converted.
                    ''' </summary>
                    Public Class E_VB_Gliederung
                        <XmlAttributeAttribute("O")> Public OGL As String
                        <XmlAttributeAttribute("P")> Public PSL As String
                        <XmlAttributeAttribute("N")> Public NGL As String
                        <XmlAttributeAttribute("R")> Public RGL As String
                        <XmlAttributeAttribute("K")> Public KAG As String
                        <XmlAttributeAttribute("E")> Public EGL As String
                        <XmlAttributeAttribute("T")> Public ET As String
                        <XmlAttributeAttribute("G")> Public AVGR As String
                        <XmlAttributeAttribute("V")> Public AVAR As String

                        ''' <summary>
                        ''' True when all nine strings are Nothing, empty or whitespace. As a
                        ''' read-only property it is not written to the XML by XmlSerializer.
                        ''' </summary>
                        ReadOnly Property IstLeer As Boolean
                            Get
                                Return String.IsNullOrWhiteSpace(OGL) _
                                AndAlso String.IsNullOrWhiteSpace(PSL) _
                                AndAlso String.IsNullOrWhiteSpace(KAG) _
                                AndAlso String.IsNullOrWhiteSpace(EGL) _
                                AndAlso String.IsNullOrWhiteSpace(ET) _
                                AndAlso String.IsNullOrWhiteSpace(NGL) _
                            AndAlso String.IsNullOrWhiteSpace(RGL) _
                                AndAlso String.IsNullOrWhiteSpace(AVGR) _
                                AndAlso String.IsNullOrWhiteSpace(AVAR)
                            End Get
                        End Property
                    End Class

                    ''' <summary>
                    ''' Mengeneinheit stays a string, G and P are flags, and the Teilmenge entries
                    ''' follow as T elements.
                    ''' </summary>
                    Public Class E_LP
                        <XmlAttributeAttribute("M")> Public Mengeneinheit As String
                        <XmlAttributeAttribute("G")> Public zz_PosHatTeilmengen As String
                        <XmlAttributeAttribute("P")> Public zz_PreisBeiTeilmengen As String
                        <XmlElement("T")> Public Teilmenge() As E_LP_Teilmenge

                        <XmlIgnore> Public PosHatTeilmengen, PreisBeiTeilmengen As Boolean

                        ''' <summary>
                        ''' Each Teilmenge gets new Menge, Preis, Gliederung and Info objects from
                        ''' its initializers. Serializing a Teilmenge therefore writes these four
                        ''' child elements even when they carry no attributes.
                        ''' </summary>
                        Public Class E_LP_Teilmenge
                            <XmlElement("M")> Public Menge As New E_LP_Menge
                            <XmlElement("P")> Public Preis As New E_LP_Preis
                            <XmlElement("G")> Public Gliederung As New E_LP_Gliederung
                            <XmlElement("I")> Public Info As New E_LP_Info

                            ''' <summary>
                            ''' M is the quantity as text and A the Mengenart string. Ausmass and
                            ''' Detailmenge are optional children without initializers.
                            ''' </summary>
                            Public Class E_LP_Menge
                                <XmlAttributeAttribute("M")> Public zz_Menge As String
                                <XmlAttributeAttribute("A")> Public Mengenart As String
                                <XmlElement("A")> Public Ausmass As E_LP_Ausmass
                                <XmlElement("D")> Public Detailmenge As E_LP_Detailmenge

                                <XmlIgnore> Public Menge As Double

                                ''' <summary>
                                ''' VAFaktor and VARundung use the Double rules; the etappe entries
                                ''' follow as E elements.
                                ''' </summary>
                                Public Class E_LP_Ausmass
                                    <XmlAttributeAttribute("F")> Public zz_VAFaktor As String
                                    <XmlAttributeAttribute("R")> Public zz_VARundung As String
                                    <XmlElement("E")> Public Ausmassetappe() As E_LP_AusmassE

                                    <XmlIgnore> Public VAFaktor, VARundung As Double

                                    ''' <summary>
                                    ''' N and T are typed, while Zeilen keeps the element text
                                    ''' verbatim.
                                    ''' </summary>
                                    Public Class E_LP_AusmassE
                                        <XmlAttributeAttribute("N")> Public zz_EtNr As String
                                        <XmlAttributeAttribute("T")> Public zz_EtTotal As String
                                        <XmlText()> Public Zeilen As String
                                        <XmlIgnore> Public EtNr As Integer
                                        <XmlIgnore> Public EtTotal As Double
                                    End Class
                                End Class

                                Public Class E_LP_Detailmenge
                                    <XmlElement("G")> Public Detailmengengruppen() As E_LP_DetailmengeG
                                    ''' <summary>
                                    ''' Same shape as E_LP_AusmassE: N and T are typed and the text
                                    ''' goes to Zeilen.
                                    ''' </summary>
                                    Public Class E_LP_DetailmengeG
                                        <XmlAttributeAttribute("N")> Public zz_GrNr As String
                                        <XmlAttributeAttribute("T")> Public zz_GrTotal As String
                                        <XmlText()> Public Zeilen As String
                                        <XmlIgnore> Public GrNr As Integer
                                        <XmlIgnore> Public GrTotal As Double
                                    End Class
                                End Class
                            End Class

                            ''' <summary>
                            ''' Only P is numeric; Preisart and Preisbemerkung stay strings.
                            ''' </summary>
                            Public Class E_LP_Preis
                                <XmlAttributeAttribute("P")> Public zz_Preis As String
                                <XmlAttributeAttribute("A")> Public Preisart As String
                                <XmlAttributeAttribute("B")> Public Preisbemerkung As String

                                <XmlIgnore> Public Preis As Double
                            End Class

                            ''' <summary>
                            ''' Holds the same string codes as E_VB_Gliederung plus the numeric PV
                            ''' attribute.
                            ''' </summary>
                            Public Class E_LP_Gliederung
                                <XmlAttributeAttribute("O")> Public OGL As String
                                <XmlAttributeAttribute("P")> Public PSL As String
                                <XmlAttributeAttribute("K")> Public KAG As String
                                <XmlAttributeAttribute("E")> Public EGL As String
                                <XmlAttributeAttribute("T")> Public ET As String
                                <XmlAttributeAttribute("N")> Public NGL As String
                                <XmlAttributeAttribute("R")> Public RGL As String
                                <XmlAttributeAttribute("G")> Public AVGR As String
                                <XmlAttributeAttribute("V")> Public AVAR As String
                                <XmlAttributeAttribute("PV")> Public zz_PreisrelevanteVorbemerkung As String

                                <XmlIgnore> Public PreisrelevanteVorbemerkung As Integer

                                ''' <summary>
                                ''' Adds PreisrelevanteVorbemerkung = 0 to the nine string tests.
                                ''' Because that is the typed field, a loaded entry only gives the
                                ''' right answer after p_Arbeitsvariablen(True) has run.
                                ''' </summary>
                                ReadOnly Property IstLeer As Boolean
                                    Get
                                        Return String.IsNullOrWhiteSpace(OGL) _
                                                    AndAlso String.IsNullOrWhiteSpace(PSL) _
                                                    AndAlso String.IsNullOrWhiteSpace(KAG) _
                                                    AndAlso String.IsNullOrWhiteSpace(EGL) _
                                                    AndAlso String.IsNullOrWhiteSpace(ET) _
                                                    AndAlso String.IsNullOrWhiteSpace(NGL) _
                                                    AndAlso String.IsNullOrWhiteSpace(RGL) _
                                                    AndAlso String.IsNullOrWhiteSpace(AVGR) _
                                                    AndAlso String.IsNullOrWhiteSpace(AVAR) _
                                                    AndAlso PreisrelevanteVorbemerkung = Nothing
                                    End Get
                                End Property
                            End Class

                            ''' <summary>
                            ''' Verbandskalkulation stays a string; Laufnummer is typed.
                            ''' </summary>
                            Public Class E_LP_Info
                                <XmlAttributeAttribute("K")> Public Verbandskalkulation As String
                                <XmlAttributeAttribute("L")> Public zz_Laufnummer As String

                                <XmlIgnore> Public Laufnummer As Integer
                            End Class

                        End Class
                    End Class

                End Class
            End Class

            ''' <summary>
            ''' Used both for Body.Konditionen and for each Unternehmer entry's UntKond. The T and A
            ''' amounts are Doubles, and the Kondition entries follow as K elements.
            ''' </summary>
            Public Class E_Konditionen
                <XmlAttributeAttribute("T")> Public zz_Totalbetrag As String
                <XmlAttributeAttribute("A")> Public zz_Auszahlungsbetrag As String
                <XmlElement("K")> Public Kondition() As E_Kondition
                <XmlIgnore> Public Totalbetrag, Auszahlungsbetrag As Double

                ''' <summary>
                ''' Each entry has integer IDs and Konditionsart, a Double Konditionswert,
                ''' ZahlungsfristTage and ZahlungsfristDatum, a flag and free text; BA stays a
                ''' string.
                ''' </summary>
                Public Class E_Kondition
                    <XmlAttributeAttribute("ID")> Public zz_KonditionsID As String
                    <XmlAttributeAttribute("BID")> Public zz_BezugsKonditionsID As String
                    <XmlAttributeAttribute("KA")> Public zz_Konditionsart As String
                    <XmlAttributeAttribute("BA")> Public Berechnungsart As String               '(derzeit keine Funktion dafür verfügbar)
                    <XmlAttributeAttribute("W")> Public zz_Konditionswert As String
                    <XmlAttributeAttribute("F")> Public zz_ZahlungsfristTage As String
                    <XmlAttributeAttribute("FD")> Public zz_ZahlungsfristDatum As String
                    <XmlAttributeAttribute("NB")> Public zz_NichtBerücksichtigen As String
                    <XmlText()> Public Text As String
                    ''' <summary>
                    ''' Konditionszuordnung entries hold only strings and are not visited by
                    ''' p_Arbeitsvariablen.
                    ''' </summary>
                    <XmlElement("G")> Public Konditionszuordnung() As E_K_Gliederung

                    <XmlIgnore> Public KonditionsID, BezugsKonditionsID, Konditionsart As Integer
                    <XmlIgnore> Public Konditionswert As Double
                    <XmlIgnore> Public ZahlungsfristTage As Integer
                    <XmlIgnore> Public ZahlungsfristDatum As DateTime
                    <XmlIgnore> Public NichtBerücksichtigen As Boolean

                    Public Class E_K_Gliederung
                        'Gliederung ist generell durch OGL oder KAG bestimmt
                        'Der "Rest" gibt die (inaktive) Gliederung an, die noch in der Kond vor deren Deaktivierung vorhanden ist
                        'Das Attribut Kapitel ist nur bei GültigAb=0 enthalten, bei anderen Konstellationen aber unbeachtlich
                        <XmlAttributeAttribute("O")> Public OGL As String
                        <XmlAttributeAttribute("K")> Public KAG As String
                        <XmlAttributeAttribute("P")> Public PSL As String
                        <XmlAttributeAttribute("E")> Public EGL As String
                        <XmlAttributeAttribute("T")> Public ET As String
                        <XmlAttributeAttribute("G")> Public AVGR As String
                        <XmlAttributeAttribute("V")> Public AVAR As String
                        <XmlAttributeAttribute("KN")> Public Kapitel As String

                        ''' <summary>
                        ''' Tests only OGL and KAG. An entry with other codes set but both of these
                        ''' empty still counts as empty.
                        ''' </summary>
                        ReadOnly Property IstLeer As Boolean
                            Get
                                Return String.IsNullOrWhiteSpace(OGL) AndAlso
                                        String.IsNullOrWhiteSpace(KAG)
                            End Get
                        End Property
                    End Class
                End Class
            End Class

            ''' <summary>
            ''' Holds the repeated U entries inside Body's U element.
            ''' </summary>
            Public Class E_Unternehmerliste
                ''' <summary>
                ''' XmlElementAttribute is the same attribute as XmlElement, written out in full.
                ''' </summary>
                <XmlElementAttribute("U")> Public Unternehmer() As E_Unternehmer
                ''' <summary>
                ''' One Unternehmer entry with its address, prices, texts and its own conditions
                ''' block.
                ''' </summary>
                Public Class E_Unternehmer
                    ''' <summary>
                    ''' Created by the initializer, which lets p_Arbeitsvariablen enter UntAdresse
                    ''' without a Nothing check.
                    ''' </summary>
                    <XmlElement("A")> Public UntAdresse As New E_UntAdresse
                    <XmlElement("P")> Public UntPreis() As E_UntPreis
                    <XmlElement("T")> Public UntText() As E_UntText
                    ''' <summary>
                    ''' Same type as Body.Konditionen. It has no initializer and may be Nothing,
                    ''' which p_Arbeitsvariablen_Konditionen handles.
                    ''' </summary>
                    <XmlElement("C")> Public UntKond As E_Konditionen

                    ''' <summary>
                    ''' All address data stays as strings except Nr and Gr, which are parsed into
                    ''' AdrNr and AdrGr.
                    ''' </summary>
                    Public Class E_UntAdresse
                        <XmlAttributeAttribute("GUID")> Public GUID As String
                        <XmlAttributeAttribute("Sb")> Public Suchbegriff As String
                        <XmlAttributeAttribute("Nr")> Public zz_AdrNr As String
                        <XmlAttributeAttribute("Gr")> Public zz_AdrGr As String
                        <XmlAttributeAttribute("N")> Public Name As String
                        <XmlAttributeAttribute("N2")> Public Name2 As String
                        <XmlAttributeAttribute("S")> Public Strasse As String
                        <XmlAttributeAttribute("P")> Public PLZ As String
                        <XmlAttributeAttribute("O")> Public Ort As String
                        <XmlAttributeAttribute("T")> Public Telefon As String
                        <XmlAttributeAttribute("M")> Public Mobile As String
                        <XmlAttributeAttribute("F")> Public Telefax As String
                        <XmlAttributeAttribute("E")> Public Email As String
                        <XmlAttributeAttribute("I")> Public Internet As String
                        <XmlAttributeAttribute("B")> Public Bemerkung As String

                        <XmlAttributeAttribute("SN")> Public Sachb_Name As String
                        <XmlAttributeAttribute("ST")> Public Sachb_Telefon As String
                        ''' <summary>
                        ''' XML names are case-sensitive, so SB here and Sb on Suchbegriff are two
                        ''' separate attributes.
                        ''' </summary>
                        <XmlAttributeAttribute("SB")> Public Sachb_Bemerkung As String
                        <XmlAttributeAttribute("SE")> Public Sachb_Email As String

                        <XmlIgnore> Public AdrNr, AdrGr As Integer
                    End Class

                    ''' <summary>
                    ''' N is an integer, P and M are Doubles, and A stays a string. The optional G
                    ''' child holds the codes for this price.
                    ''' </summary>
                    Public Class E_UntPreis
                        <XmlAttributeAttribute("N")> Public zz_KPosNr As String
                        <XmlAttributeAttribute("P")> Public zz_Preis As String
                        <XmlAttributeAttribute("A")> Public Preisart As String
                        <XmlAttributeAttribute("M")> Public zz_Menge As String
                        <XmlElement("G")> Public Gliederung As E_UntPosGLD

                        <XmlIgnore> Public KPosNr As Integer
                        <XmlIgnore> Public Preis, Menge As Double

                        ''' <summary>
                        ''' Holds the same string codes as E_LP_Gliederung, with PV parsed into
                        ''' PrVB.
                        ''' </summary>
                        Public Class E_UntPosGLD
                            <XmlAttributeAttribute("O")> Public OGL As String
                            <XmlAttributeAttribute("P")> Public PSL As String
                            <XmlAttributeAttribute("K")> Public KAG As String
                            <XmlAttributeAttribute("E")> Public EGL As String
                            <XmlAttributeAttribute("T")> Public ET As String
                            <XmlAttributeAttribute("N")> Public NGL As String
                            <XmlAttributeAttribute("R")> Public RGL As String
                            <XmlAttributeAttribute("G")> Public AVGR As String
                            <XmlAttributeAttribute("V")> Public AVAR As String
                            <XmlAttributeAttribute("PV")> Public zz_PrVB As String

                            <XmlIgnore> Public PrVB As Integer

                            ''' <summary>
                            ''' Also tests the typed PrVB, so for loaded data it depends on
                            ''' p_Arbeitsvariablen having run.
                            ''' </summary>
                            ReadOnly Property IstLeer As Boolean
                                Get
                                    Return String.IsNullOrWhiteSpace(OGL) _
                                        AndAlso String.IsNullOrWhiteSpace(PSL) _
                                        AndAlso String.IsNullOrWhiteSpace(KAG) _
                                        AndAlso String.IsNullOrWhiteSpace(EGL) _
                                        AndAlso String.IsNullOrWhiteSpace(ET) _
                                        AndAlso String.IsNullOrWhiteSpace(NGL) _
                                        AndAlso String.IsNullOrWhiteSpace(RGL) _
                                        AndAlso String.IsNullOrWhiteSpace(AVGR) _
                                        AndAlso String.IsNullOrWhiteSpace(AVAR) _
                                        AndAlso PrVB = Nothing
                                End Get
                            End Property

                        End Class
                    End Class

                    ''' <summary>
                    ''' Text entries keyed by KPosNr and VarNr, both of which are typed.
                    ''' </summary>
                    Public Class E_UntText
                        <XmlAttributeAttribute("N")> Public zz_KPosNr As String
                        <XmlAttributeAttribute("V")> Public zz_VarNr As String

                        ''' <summary>
                        ''' Element content, mapped the same way as E_Variable.Text.
                        ''' </summary>
                        <XmlText> Public Text As String
                        <XmlIgnore> Public KPosNr, VarNr As Integer

                    End Class
                End Class
            End Class
        End Class
    End Class
#End Region

End Class
