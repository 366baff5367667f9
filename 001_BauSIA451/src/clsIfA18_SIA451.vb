''' <summary>
''' Die Daten müssen nach dem Export als "Spezifikationsdatei" mit der Endung ".E1S" gepackt und gezippt werden. Siehe Methode Export_SIA451String().
''' </summary>
Public Class clsIfA18_SIA451

    '---------------------------------------------------------------------------
    Private mSME As clsIfA18_SME
    ''' <summary>
    ''' The row store shared by export and import. Export appends one 256-column row per call
    ''' through p_SIA451ZeileHinzufügen. Import_Initialize replaces it with the CRLF-split file
    ''' text. Both sides reorder it in place with Array.Sort, so a row index taken before a sort no
    ''' longer points to the same row afterwards.
    ''' </summary>
    Private SIA451Zeilen() As String
    ''' <summary>
    ''' During export this count equals the array length, because both grow together.
    ''' Import_Initialize sets it from the split result, so it includes the header and trailer rows.
    ''' </summary>
    Private SIA451ZeilenAnz As Integer
    ''' <summary>
    ''' Parallel to SIA451Zeilen and resized with it. A positive entry is appended to the row's sort
    ''' key as an eight-digit suffix. Export stores the caller's list Index plus one, with 0 meaning
    ''' no suffix; import stores the file row number plus one. Rows with equal keys therefore keep
    ''' the caller's order or the file order.
    ''' </summary>
    Private SIA451GldIndex() As Integer
    ''' <summary>
    ''' The von/bis pairs are set by p_ImportSIA451String_SortierenBereich right after the global
    ''' sort. Both stay 0 when no row starts with the block letter. The import readers scan between
    ''' them, which only works because the sort has made each letter's rows contiguous.
    ''' </summary>
    Private SIA451zi_Bvon As Integer ' Erste Zeile des Gliederungsbereichs
    Private SIA451zi_Bbis As Integer ' Letzte Zeile des Gliederungsbereichs
    Private SIA451zi_Cvon As Integer ' Erste Zeile des Konditionenbereichs
    Private SIA451zi_Cbis As Integer ' Letzte Zeile des Konditionenbereichs
    Private SIA451zi_Dvon As Integer ' Erste Zeile des Bildlegendenbereichs
    Private SIA451zi_Dbis As Integer ' Letzte Zeile des Bildlegendenbereichs
    Private SIA451zi_Evon As Integer ' Erste Zeile des Zusatzdokumentenlegendenbereichs
    Private SIA451zi_Ebis As Integer ' Letzte Zeile des Zusatzdokumentenlegendenbereichs
    Private SIA451zi_Gvon As Integer ' Erste Zeile des Positionsbereichs
    Private SIA451zi_Gbis As Integer ' Letzte Zeile des Positionsbereichs
    Private SIA451zi_Pvon As Integer ' Erste Zeile des PRD-Bereichs (Produktangaben)
    Private SIA451zi_Pbis As Integer ' Letzte Zeile des PRD-Bereichs
    Private SIA451zi_Uvon As Integer ' Erste Zeile des Universalschlüsselbereichs
    Private SIA451zi_Ubis As Integer ' Letzte Zeile des Universalschlüsselbereichs
    Private SIA451zi_Xvon As Integer ' Erste Zeile des Bilderbereichs
    Private SIA451zi_Xbis As Integer ' Letzte Zeile des Bilderbereichs
    ''' <summary>
    ''' Row of the G1 record found by the last successful Import_Kapitel; Import_Position starts
    ''' scanning right after it.
    ''' </summary>
    Private SIA451zi_Kap As Integer
    ''' <summary>
    ''' Last row whose letter is G and whose chapter digits (columns 2 to 4) match the current
    ''' chapter. It bounds Import_Position and is the restart point for the next Import_Kapitel.
    ''' </summary>
    Private SIA451zi_KapBis As Integer
    ''' <summary>
    ''' Row of the G2 record of the current position. Import_Variable, Import_VBGliederung,
    ''' Import_Leistungsposition and Import_Teilmenge scan from the row after it.
    ''' </summary>
    Private SIA451zi_Pos As Integer
    ''' <summary>
    ''' Last row of the current position, found by comparing columns 8 to 13; every per-position
    ''' scan stops here.
    ''' </summary>
    Private SIA451zi_PosBis As Integer
    ''' <summary>
    ''' Shared read cursor. Most Import_ methods leave it on the row they returned or just past it,
    ''' and the next call continues from there. Interleaving calls from different groups, for
    ''' example the Bild and PRD readers, therefore changes what each returns.
    ''' </summary>
    Private SIA451zi As Integer
    ''' <summary>
    ''' Set to 0 by most calls. Import_Initialize sets it to 1 together with a message and clears
    ''' both only after the file passes its checks.
    ''' </summary>
    Private mLetzterFehler As Integer
    Private mLetzterFehlertext As String
    '---------------------------------------------------------------------------
    Private KapNrAktuell As Integer
    ''' <summary>
    ''' Together with KapNrAktuell above, these hold the current hierarchy in both directions.
    ''' Export methods store the numbers they were given so the private row writers can reuse them.
    ''' On import, -1 marks a level whose first record has not been read yet, which makes the next
    ''' Import_ call of that level start at its parent's first row.
    ''' </summary>
    Private KapVersAktuell As Integer
    Private KapSprAktuell As Integer
    ''' <summary>
    ''' Reset to -1 by Import_Kapitel so that Import_Position starts just after the chapter row.
    ''' </summary>
    Private PosNrAktuell As Integer
    ''' <summary>
    ''' On import, Import_Variable accepts a G3 row only when its variable number is larger than
    ''' this value. That skips the continuation rows of the variable just read.
    ''' </summary>
    Private VarNrAktuell As Integer
    ''' <summary>
    ''' Shared by Import_VBGliederung and Import_Teilmenge. -1 restarts the scan at the position's
    ''' first row; otherwise the value only counts up.
    ''' </summary>
    Private GldNrAktuell As Integer
    ''' <summary>
    ''' -1, as set by Import_Initialize and Import_Total, makes Import_Kondition start at row 1.
    ''' Afterwards it holds the level of the last condition read.
    ''' </summary>
    Private KondStufeAktuell As Integer

    ' Vorhandene Gliederungen (beim Einlesen ermittelt)
    Private Vorh_OGL As Boolean
    ''' <summary>
    ''' Import_Initialize sets these flags from the G4, C5 and G6 rows. A flag turns True once any
    ''' such row carries a non-blank code in the matching columns; in G4 and C5 rows a lone "*" does
    ''' not count.
    ''' </summary>
    Private Vorh_NGL As Boolean
    Private Vorh_RGL As Boolean
    Private Vorh_KAG As Boolean
    Private Vorh_EGL As Boolean
    Private Vorh_AV As Boolean
    Private Vorh_ET As Boolean

    ' eCode-Tabellen der KAG- und EGL-Positionen
    Private KAGeCodeVorh As Boolean
    ''' <summary>
    ''' Parallel arrays filled by Import_Initialize_KAG_und_EGL. Entry n holds the long eCode and
    ''' the short code of the n-th B1 row. They are built only when at least one B1 row carries an
    ''' eCode, which KAGeCodeVorh records.
    ''' </summary>
    Private KAGeCodeLang() As String
    Private KAGeCodeKurz() As String
    ''' <summary>
    ''' Number of B1 rows counted in the B range, and so the length of both KAG arrays when they are
    ''' built.
    ''' </summary>
    Private KAGeCodeAnz As Integer
    Private EGLeCodeVorh As Boolean
    ''' <summary>
    ''' Same tables for the B3 rows, with the short code taken from columns 87 to 92.
    ''' </summary>
    Private EGLeCodeLang() As String
    Private EGLeCodeKurz() As String
    Private EGLeCodeAnz As Integer

    '---------------------------------------------------------------------------

    ' Konstanten mit den Positionen, an denen die Werte in der SIA 451-Zeile stehen
    Private Const Schnittstellenversion As String = "CRBX17"
    ''' <summary>
    ''' Export writes the version into columns 8 to 13 and the revision into columns 14 and 15 of
    ''' the A header row. Import_Initialize rejects a file whose header version differs and does not
    ''' read the revision.
    ''' </summary>
    Private Const Schnittstellenrevision As String = "21"

    ''' <summary>
    ''' Each FPn/FLn pair gives the 1-based start column and width used with Mid, so a field spans
    ''' FP to FP+FL-1, as in the column comments. Several methods reuse a pair with another width or
    ''' store other data in a field's columns, so the meaning of a column depends on the row letter
    ''' and the row type.
    ''' </summary>
    Private Const FP1 As Integer = 1      '   1 bis   1      Zeilenart
    Private Const FL1 As Integer = 1
    ''' <summary>
    ''' FP2 with FL2 spans the sub-fields 2a to 2c. The header rows use all six columns for a date;
    ''' other rows use the pieces: three digits of chapter, structure code or ID, one kind column
    ''' and two level or year columns.
    ''' </summary>
    Private Const FP2 As Integer = 2      '   2 bis   7 x1-5 KodP
    Private Const FL2 As Integer = 6
    Private Const FP2a As Integer = 2     '   2 bis   4 x2   ProjB
    Private Const FL2a As Integer = 3
    Private Const FP2b As Integer = 5     '   5 bis   5 x3   DokTyp
    Private Const FL2b As Integer = 1
    Private Const FP2c As Integer = 6     '   6 bis   7 x4-5 DokVer
    Private Const FL2c As Integer = 2
    Private Const FP3 As Integer = 8      '   8 bis  13 x1-5 HNr/HPos
    Private Const FL3 As Integer = 6
    Private Const FP4 As Integer = 14     '  14 bis  15 x4    VarNr
    Private Const FL4 As Integer = 2
    Private Const FP5 As Integer = 16     '  16 bis  17 x6    ZeiNr
    Private Const FL5 As Integer = 2
    Private Const FP6 As Integer = 18     '  18 bis  23 x1-6 OGLC
    Private Const FL6 As Integer = 6
    Private Const FP7 As Integer = 24     '  24 bis  29 x2-6 PSLC
    Private Const FL7 As Integer = 6
    Private Const FP8 As Integer = 30     '  30 bis  32 x3-6 AVGrC
    Private Const FL8 As Integer = 3
    Private Const FP9 As Integer = 33     '  33 bis  35 x3-6 AVarC
    Private Const FL9 As Integer = 3
    Private Const FP10 As Integer = 36    '  36 bis  41 x4-6 VKN
    Private Const FL10 As Integer = 6
    Private Const FP11 As Integer = 42    '  42 bis  42 x1-4 SBA
    Private Const FL11 As Integer = 1
    Private Const FP12 As Integer = 43    '  43 bis  43   x4 Primv
    Private Const FL12 As Integer = 1
    Private Const FP13 As Integer = 44    '  44 bis  44 x3-6 MgArt
    Private Const FL13 As Integer = 1
    Private Const FP14 As Integer = 45    '  45 bis  45 x3-6 MgVZ
    Private Const FL14 As Integer = 1
    Private Const FP15 As Integer = 46    '  46 bis  58 x3-6 MgBetr BetrFeld
    Private Const FL15 As Integer = 13
    Private Const FP16 As Integer = 59    '  59 bis  60 x0-6 NoME
    Private Const FL16 As Integer = 2
    Private Const FP17 As Integer = 61    '  61 bis  61 x4-6 NP Art
    Private Const FL17 As Integer = 1
    Private Const FP18 As Integer = 62    '  62 bis  62 x4-6 NP VZ
    Private Const FL18 As Integer = 1
    Private Const FP19 As Integer = 63    '  63 bis  74 x0-6 NP Betr BetrFeld
    Private Const FL19 As Integer = 12
    Private Const FP20 As Integer = 75    '  75 bis  81 x1-6 ExOutL
    Private Const FL20 As Integer = 7
    Private Const FP21 As Integer = 82    '  82 bis  86 x2-6 KAGC
    Private Const FL21 As Integer = 5
    Private Const FP22 As Integer = 87    '  87 bis  92 x2-6 EGLC
    Private Const FL22 As Integer = 6
    Private Const FP23 As Integer = 93    '  93 bis 122 x0-6 Suchtxt Text1
    Private Const FL23 As Integer = 30
    Private Const FP24a As Integer = 123  ' 123 bis 128 x4    PrVB  ProduktID
    Private Const FL24a As Integer = 6
    Private Const FP24b As Integer = 129  ' 129 bis 134   x6 ETypC ProduktID
    Private Const FL24b As Integer = 6
    Private Const FP24c As Integer = 135  ' 135 bis 135 x0-6 AlvFlg Primv
    Private Const FL24c As Integer = 1
    Private Const FP24d As Integer = 136  ' 136 bis 137   x1 EinfPkt Produktname
    Private Const FL24d As Integer = 2
    Private Const FP24e As Integer = 138  ' 138 bis 167 x0-6 Text2
    Private Const FL24e As Integer = 30
    Private Const FP24f As Integer = 168  ' 168 bis 187 x0   NoPrj
    Private Const FL24f As Integer = 20
    ''' <summary>
    ''' The _16 widths are used where a code rather than a text is stored, so only the first 16 of
    ''' the 20 or 30 columns are written or read.
    ''' </summary>
    Private Const FL24f_16 As Integer = 16
    Private Const FP24g As Integer = 188  ' 188 bis 207 x0   TelePrj
    Private Const FL24g As Integer = 20
    Private Const FL24g_16 As Integer = 16
    Private Const FP24h As Integer = 208  ' 208 bis 237 x0   PrjExtTxt  NoNP eCode
    Private Const FL24h As Integer = 30
    Private Const FL24h_16 As Integer = 16
    Private Const FP24i As Integer = 238  ' 238 bis 256   x5 LinkDok
    Private Const FL24i As Integer = 19

    ''' <summary>
    ''' Spans from the first text field to the last column, 93 + 164 - 1 = 256. Image, document and
    ''' product rows keep file names and texts here.
    ''' </summary>
    Private Const FP23_24i As Integer = 93    '  93 bis 256: Dateinamen und Produktangaben
    Private Const FL23_24i As Integer = 164

    '=======================================================================================================================
    '= Sprache und Suchtitel der eingelesenen SIA451-Datei                                                                 =
    '=======================================================================================================================

    Private mLANLAVIKSpr As Integer      ' Sprachcode der eingelesenen Datei (1 bis 3)
    ''' <summary>
    ''' Language-specific search titles chosen in Import_Initialize from mLANLAVIKSpr.
    ''' Import_Position compares the title that mSME returns against them.
    ''' </summary>
    Private mSuchtitelSpezifikation As String
    Private mSuchtitelUebrige As String
    ''' <summary>
    ''' Set by Export_Initialize. When False, prices, the total and reference amounts are left
    ''' blank, but the "+" sign of a position price is still written.
    ''' </summary>
    Private mExport_MitPreisen As Boolean

    ''' <summary>
    ''' Shared document metadata. Export_Kapitel reads its Sprachcode, and Export_SIA451String
    ''' writes its fields into the header and trailer rows. Import_Initialize overwrites the fields
    ''' from those rows.
    ''' </summary>
    Public Info As New ProjektDokumentenInfos

    '=======================================================================================================================
    '= Public-Eigenschaften auslesen/schreiben                                                                             =
    '=======================================================================================================================
    Public ReadOnly Property LetzterFehler As Integer
        Get
            Return mLetzterFehler
        End Get
    End Property

    ''' <summary>
    ''' Because this is the Default property, callers can read it as obj(code). It returns the
    ''' message stored by Import_Initialize, which is empty after a successful load.
    ''' </summary>
    Default Public ReadOnly Property LetzterFehlertext(ByVal Sprachcode As Integer) As String
        Get
            Return mLetzterFehlertext
        End Get
    End Property

    ''' <summary>
    ''' Must be set before importing. Import_Kapitel, Import_Position and p_ImportVariable query it
    ''' for chapters, search titles and insertion points of non-reserve entries.
    ''' </summary>
    Public WriteOnly Property SME As clsIfA18_SME
        Set(value As clsIfA18_SME)
            mSME = value
        End Set
    End Property

    '=======================================================================================================================
    '= Hilfsfunktionen                                                                                                     =
    '=======================================================================================================================
    Private Sub p_SIA451ZeileHinzufügen(ByVal z As String)
        ' Grows both arrays by one so they stay the same length. The new index slot is 0, meaning
        ' no order suffix, and methods that carry a list Index overwrite that slot right after the
        ' call. Export_Initialize only resets the count, so the first Resize after it also drops
        ' rows left from an earlier export.
        SIA451ZeilenAnz += 1
        Array.Resize(SIA451Zeilen, SIA451ZeilenAnz)
        SIA451Zeilen(SIA451ZeilenAnz - 1) = z
        Array.Resize(SIA451GldIndex, SIA451ZeilenAnz)
        SIA451GldIndex(SIA451ZeilenAnz - 1) = 0
    End Sub

    ''' <summary>
    ''' Maps Nothing to an empty string so it can be assigned with the Mid statement. The Mid
    ''' statement then leaves the rest of the preset spaces of the field untouched.
    ''' </summary>
    Private Function p_Text(ByVal Text As String) As String
        If Text IsNot Nothing Then
            Return Text
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Left-pads with zeros but never shortens. p_Zahl(1234, 3) gives "1234", and the Mid statement
    ''' that receives it writes only the first three characters, "123". A negative number keeps its
    ''' minus inside the padding, so -5 with three places becomes "0-5".
    ''' </summary>
    Private Function p_Zahl(ByVal Zahl As Integer, ByVal Stellen As Integer) As String
        Return Zahl.ToString.PadLeft(Stellen, "0"c)
    End Function

    ''' <summary>
    ''' Scales by ten once per decimal place and rounds with CLng. For example, 12.5 with 12 places
    ''' and 2 decimals becomes 1250 and then "000000001250". Any exception, such as a value too
    ''' large for Long, yields zeros of the requested width. Callers pass the absolute value and
    ''' write the sign separately.
    ''' </summary>
    Private Function p_Zahl(ByVal Zahl As Double, ByVal Stellen As Integer, ByVal Nachkommastellen As Integer) As String
        Try
            Dim ganzeZahl As Long
            For i As Integer = 1 To Nachkommastellen
                Zahl *= 10
            Next i
            ganzeZahl = CLng(Zahl)
            Return ganzeZahl.ToString.PadLeft(Stellen, "0"c)
        Catch ex As Exception
        End Try
        Return New String("0"c, Stellen)
    End Function

    ''' <summary>
    ''' Zero counts as positive, so a zero amount still gets "+" wherever a caller writes the sign
    ''' unconditionally.
    ''' </summary>
    Private Function p_ZahlVorzeichen(ByVal Zahl As Double) As String
        If Zahl >= 0 Then
            Return "+"
        Else
            Return "-"
        End If
    End Function

    ''' <summary>
    ''' Six characters, day, month and two-digit year: the format that p_Datum(String) parses back.
    ''' </summary>
    Private Function p_Datum(ByVal Datum As Date) As String
        Return Datum.ToString("ddMMyy")
    End Function

    ''' <summary>
    ''' Reads ddMMyy. A two-digit year yy becomes 2000 + yy, and results of 2089 or more move back
    ''' 100 years, so 95 gives 1995 and 30 gives 2030. Blank or wrong-length text and non-digits
    ''' give Date.MinValue. DateSerial itself rolls an out-of-range day or month into the next month
    ''' or year.
    ''' </summary>
    Private Function p_Datum(ByVal Datum As String) As Date
        Try
            If Datum.Trim = "" Then
                Return Date.MinValue
            End If
            If Datum IsNot Nothing AndAlso Datum.Length = 6 Then
                Dim jahr As Integer = 2000 + CInt(Datum.Substring(4, 2))
                If jahr >= 2089 Then jahr -= 100
                Dim monat As Integer = CInt(Datum.Substring(2, 2))
                Dim tag As Integer = CInt(Datum.Substring(0, 2))
                Return DateSerial(jahr, monat, tag)
            End If
        Catch ex As Exception
        End Try
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' Eight digits with leading zeros, so sort suffixes compare in numeric order: 9 gives
    ''' "00000009", which sorts before "00000010".
    ''' </summary>
    Private Function p_Index(ByVal Index As Integer) As String
        Return Index.ToString.PadLeft(8, "0"c)
    End Function

    ''' <summary>
    ''' Removes trailing blanks only and returns Nothing instead of an empty string, so a field of
    ''' spaces reads as Nothing. Leading blanks, such as an indentation, stay.
    ''' </summary>
    Private Function p_TextTrimedOrNothing(ByVal Text As String) As String
        If Not String.IsNullOrEmpty(Text) Then
            Dim t As String = Text.TrimEnd
            If Not String.IsNullOrEmpty(t) Then
                Return t
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Blank text gives 0. So does Nothing, or any text CInt rejects, because the exception is
    ''' caught.
    ''' </summary>
    Private Function p_Zahl(ByVal Text As String) As Integer
        Try
            If String.IsNullOrEmpty(Text.Trim) Then
                Return 0
            End If
            Return CInt(Text)
        Catch
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Reads an unsigned digit string and divides by ten per decimal place: "000000001250" with 2
    ''' decimals gives 12.5. The sign sits in a separate column, so callers negate the result
    ''' themselves. Blank or non-numeric text gives 0.
    ''' </summary>
    Private Function p_Zahl(ByVal Text As String, ByVal Nachkommastellen As Integer) As Double
        Try
            If String.IsNullOrEmpty(Text.Trim) Then
                Return 0
            End If
            Dim wert As Double = Val(CLng(Text))
            For i As Integer = 1 To Nachkommastellen
                wert /= 10
            Next i
            Return wert
        Catch
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Builds an identity key from the row letter, chapter, position, the KAG, OGL, PSL, EGL, ET,
    ''' AVGr and AVar codes, row type, variable and row numbers and the PrVB field. Text fields and
    ''' columns 75 to 81 are left out, so p_ImportUZeile can match the copy inside a U row to its X
    ''' row even though the copy carries the image size there. Padding to 256 lets short, trimmed
    ''' rows give the same key.
    ''' </summary>
    Private Function p_UniversalschlüsselSIA451(ByVal SIA451Zeile As String) As String
        Dim z As String = SIA451Zeile.PadRight(256)
        Return "" & Mid(z, FP1, FL1) & Mid(z, FP2, FL2a) & Mid(z, FP3, FL3) & Mid(z, FP21, FL21) & Mid(z, FP6, FL6) & Mid(z, FP7, FL7) & Mid(z, FP22, FL22) & Mid(z, FP24b, FL24b) & Mid(z, FP8, FL8) & Mid(z, FP9, FL9) & Mid(z, FP11, FL11) & Mid(z, FP4, FL4) & Mid(z, FP5, FL5) & Mid(z, FP24a, FL24a)
    End Function

    '=======================================================================================================================
    '= Export                                                                                                              =
    '=======================================================================================================================
    Public Sub Export_Initialize(ByVal MitPreisen As Boolean)
        ' Read by every export method that writes prices or amounts, so it must be set before any
        ' of them runs.
        mExport_MitPreisen = MitPreisen

        ' Only the count is reset. The next Resize in p_SIA451ZeileHinzufügen shrinks both arrays,
        ' so the header row below becomes index 0 again.
        SIA451ZeilenAnz = 0
        Dim z As String

        '---------------------------------------------------------------------------
        ' Kopfzeilen der Datei schreiben, die allen Spezifikationsdaten vorangehen
        '---------------------------------------------------------------------------
        z = Space(256)
        ' The A header row is stored at index 0 and the Z trailer at index 1. Export_SIA451String
        ' fills in their document fields by those indexes before sorting. The sort then moves the
        ' trailer to the end, because its key begins with Z.
        Mid(z, FP1, FL1) = "A"
        Mid(z, FP3, FL3) = Schnittstellenversion
        Mid(z, FP4, FL4) = Schnittstellenrevision
        Mid(z, FP19, FL19) = p_Zahl(1, FL19)
        p_SIA451ZeileHinzufügen(z)
        z = Space(256)
        Mid(z, FP1, FL1) = "Z"
        Mid(z, FP18, FL18) = "-"
        Mid(z, FP19, FL19) = p_Zahl(1, FL19)
        p_SIA451ZeileHinzufügen(z)

        ' Fehleranzeige aufräumen
        mLetzterFehler = 0
        mLetzterFehlertext = ""
    End Sub
    Public Function Export_Kapitel(ByVal KapNr As Integer, ByVal VersJahr As Integer, Text As String) As Boolean
        Dim z As String     ' Buchstabe vorne in der Zeile
        Dim zk As String    ' Zeilenart
        Dim zv As String    ' Kapitelnummer
        Dim zvj As String   ' Kapitel-Version (Zweistelliges Jahr als String)

        ' Fehleranzeige aufräumen
        mLetzterFehler = 0
        ' Export_Position and the other public export methods take their own numbers as arguments.
        ' The private variable writers read these stored values instead.
        KapNrAktuell = KapNr
        KapVersAktuell = VersJahr
        KapSprAktuell = Info.Sprachcode

        ' KP-Info
        z = "G"
        zk = "1"

        zv = p_Zahl(KapNr, 3)
        ' Only the last two digits are stored, so 2017 becomes "17". Import_Kapitel adds 2000 and
        ' moves results of 2089 or more back a century.
        zvj = p_Zahl(VersJahr Mod 100, 2)

        '---------------------------------------------------------------------------
        ' Kapitelinfo
        '---------------------------------------------------------------------------
        Dim sl As String
        sl = Space(256)
        Mid(sl, FP1, FL1) = z    ' G Gliederung
        Mid(sl, FP11, FL11) = zk  ' 1 Kapitel
        Mid(sl, FP2, FL2a) = zv
        Mid(sl, FP2c, FL2c) = zvj
        ' Puts the chapter title into the two 30-column text fields, columns 93 to 122 and 138 to
        ' 167, through Text_60_nach_2x30.
        p_Set_Text2x30(sl, Text)
        p_SIA451ZeileHinzufügen(sl)

        ' Like the other export methods, this returns False on every path, so the result carries
        ' no success information.
        Export_Kapitel = False
    End Function

    Public Function Export_Position(ByVal KapNr As Integer, ByVal PosNr As Integer, ByVal Suchtitel As String, ECO As String) As Boolean
        mLetzterFehler = 0
        KapNrAktuell = KapNr
        PosNrAktuell = PosNr

        Dim sa As String
        Dim sk As String
        Dim sp As String

        ' KP-Info
        sa = "G"
        sk = "2"
        sp = p_Zahl(KapNrAktuell, 3)
        ' Six digits at columns 8 to 13: position 100 becomes "000100". The chapter goes to
        ' columns 2 to 4 and the row type to column 42. Together with the letter, these form the
        ' start of the sort key in Export_SIA451String.
        Dim pos As String = p_Zahl(PosNr, FL3)
        Suchtitel = p_Text(Suchtitel)

        '---------------------------------------------------------------------------
        ' Positionsnummer
        '---------------------------------------------------------------------------
        Dim sl As String
        sl = Space(256)
        Mid(sl, FP1, FL1) = sa    ' G
        Mid(sl, FP11, FL11) = sk  ' 2
        Mid(sl, FP2, FL2a) = sp
        Mid(sl, FP3, FL3) = pos
        ' The Mid statement cuts the search title to 30 characters.
        Mid(sl, FP23, FL23) = Suchtitel
        ' Only the first character of ECO fits into column 43; Import_Position and Import_Variable
        ' read it back from there.
        Mid(sl, FP12, FL12) = ECO
        p_SIA451ZeileHinzufügen(sl)

        Export_Position = False
    End Function

    Public Function Export_Variable(ByVal KapNr As Integer, ByVal PosNr As Integer, ByVal VarNr As Integer, ByVal TextML As String,
                                    EinfügepunktUnternehmertext As Integer,
                                    ByVal Alternativgruppe As Integer, ByVal Alternativvariablenauswahl As Boolean,
                                    ByVal NPKeZeile As Integer, ByVal NPKeSpalte As Integer, ECO As String) As Boolean
        KapNrAktuell = KapNr
        PosNrAktuell = PosNr
        VarNrAktuell = VarNr

        ' Interne Zeilenliste zu Beginn bilden
        Dim Texte() As String
        ' Each LF-separated piece becomes one numbered G3 row. A Nothing text is turned into one
        ' empty row further down.
        If (TextML IsNot Nothing) Then
            Texte = Split(TextML, vbLf)
        Else
            Texte = Nothing
        End If

        ' Cursor-Position bei der Variable selber
        Dim CursorPosVariableZeileNr As Integer = 0
        Dim CursorPosVariableSpalteNr As Integer = 0
        ' Texte comes back shifted and indented to the variable's insertion point, and the ByRef
        ' pair receives the row and column of the contractor insertion point. Example: NPKeZeile
        ' 3, NPKeSpalte 5 and text "ab" give {Nothing, Nothing, "    ab"}. The rows written are 1
        ' (empty) and 3 ("    ab"); p_ExportVariableText drops the empty row 2.
        p_ExportVariable_Text_und_EPktUnternehmer(Texte,
                                                  NPKeZeile, NPKeSpalte,
                                                  EinfügepunktUnternehmertext,
                                                  CursorPosVariableZeileNr, CursorPosVariableSpalteNr)

        ' Cursor-Position nur übernehmen, wenn sie innerhalb des gültigen Bereichs liegt
        Dim CursorPosVariableInVariable As Boolean = False
        ' Row numbers are limited to two digits and columns to the 30-column text field. Outside
        ' that range the point is discarded and no row carries a column.
        If (CursorPosVariableZeileNr >= 1 And CursorPosVariableZeileNr <= 99) And (CursorPosVariableSpalteNr >= 1 And CursorPosVariableSpalteNr <= 30) Then
            CursorPosVariableInVariable = True
        Else
            CursorPosVariableZeileNr = 0
            CursorPosVariableSpalteNr = 0
        End If

        ' Cursorposition bei der Variable setzen
        Dim SpaltenNr As Integer = 0
        ' A point on row 1 travels in the first G3 row, so the flag is cleared and no separate row
        ' is needed.
        If (CursorPosVariableZeileNr = 1) Then
            SpaltenNr = CursorPosVariableSpalteNr
            CursorPosVariableInVariable = False
        End If

        ' Erste Zeile der Variable
        If (Texte IsNot Nothing) AndAlso (Texte.Length > 0) Then
            p_ExportVariable(VarNr, Texte(0),
                             SpaltenNr,
                             Alternativgruppe, Alternativvariablenauswahl, ECO)
        Else
            p_ExportVariable(VarNr, "",
                             SpaltenNr,
                             Alternativgruppe, Alternativvariablenauswahl, ECO)
        End If

        ' Weitere Zeilen der Variable
        If (Texte IsNot Nothing) AndAlso (Texte.Length > 1) Then
            ' Rows 2 to n map to Texte(variableZeile - 1). The column is attached only to the row
            ' that holds the point.
            For variableZeile As Integer = 2 To Texte.Length
                SpaltenNr = 0
                If (CursorPosVariableInVariable) Then
                    If (CursorPosVariableZeileNr = variableZeile) Then
                        SpaltenNr = CursorPosVariableSpalteNr
                        CursorPosVariableInVariable = False
                    End If
                End If
                ' Leere Zeilen vor dem Einfügepunkt werden übersprungen
                p_ExportVariableText(variableZeile,
                                     Texte(variableZeile - 1),
                                     NPKeZeile, NPKeSpalte, SpaltenNr)
            Next variableZeile
        End If

        ' Jetzt noch den Einfügepunkt ausgeben, falls er noch nicht vorkam
        If (CursorPosVariableInVariable) Then
            p_ExportVariableText(CursorPosVariableZeileNr, "",
                                 NPKeZeile, NPKeSpalte,
                                 CursorPosVariableSpalteNr)
        End If

        Export_Variable = False
    End Function
    ''' <summary>
    ''' Writes the first G3 row of a variable. Unlike the follow-up rows, it takes the variable
    ''' number as an argument and adds ECO in column 43, plus "+" in column 135 when an alternative
    ''' variable is selected.
    ''' </summary>
    Private Function p_ExportVariable(ByVal VarNr As Integer, ByVal Text As String,
                                      ByVal EinfügepunktUText As Integer,
                                      ByVal Alternativgruppe As Integer, ByVal Alternativvariablenauswahl As Boolean, ECO As String) As Boolean
        mLetzterFehler = 0

        '---------------------------------------------------------------------------
        Dim sa As String ' Übersichtsausgabe
        Dim sk As String ' Zeilenart
        Dim sp As String ' Kapitelnummer
        Dim varNr_txt As String ' Variablennummer
        Dim varZeile_txt As String ' Zeilennummer innerhalb der Variable
        '---------------------------------------------------------------------------

        sa = "G"
        sk = "3"
        sp = p_Zahl(KapNrAktuell, 3)
        Dim pos As String = p_Zahl(PosNrAktuell, FL3)
        ' FL4 is two, so the variable number takes columns 14 and 15 and the row number 01 takes
        ' columns 16 and 17: the last two pieces of the sort key.
        varNr_txt = p_Zahl(VarNr, FL4)
        varZeile_txt = p_Zahl(1, 2)
        Text = p_Text(Text)

        Dim sl As String
        sl = Space(256)
        Mid(sl, FP1, FL1) = sa            ' G
        Mid(sl, FP11, FL11) = sk          ' 3
        Mid(sl, FP2, FL2a) = sp        ' 001
        Mid(sl, FP3, FL3) = pos        ' 000100
        Mid(sl, FP4, FL4) = varNr_txt
        Mid(sl, FP5, FL5) = varZeile_txt
        Mid(sl, FP23, FL23) = Text
        ' A column of 0 means no point on this row. Otherwise the column is stored as two digits
        ' in columns 136 and 137, where p_ImportVariable reads it back.
        If (EinfügepunktUText > 0) Then
            Mid(sl, FP24d, FL24d) = p_Zahl(EinfügepunktUText, FL24d)
        End If
        If (Alternativvariablenauswahl) Then
            Mid(sl, FP24c, FL24c) = "+"
        End If
        Mid(sl, FP12, FL12) = ECO
        p_SIA451ZeileHinzufügen(sl)

        p_ExportVariable = False

    End Function
    ''' <summary>
    ''' Writes G3 rows 2 and higher of the variable last given to Export_Variable. Chapter, position
    ''' and variable numbers come from the stored current values.
    ''' </summary>
    Private Function p_ExportVariableText(ByVal ZeiNr As Integer, ByVal Text As String,
                                      ByVal NPKeZeile As Integer, ByVal NPKeSpalte As Integer,
                                      ByVal EinfügepunktUText As Integer) As Boolean
        mLetzterFehler = 0

        ' An empty row is dropped only when it lies above the variable's insertion row and carries
        ' no point. With NPKeZeile 3, an empty row 2 is dropped but an empty row 4 is kept;
        ' p_ImportVariable rebuilds the gaps from the row numbers.
        If ZeiNr > 1 AndAlso
           (String.IsNullOrEmpty(Text) And EinfügepunktUText = 0) AndAlso
           ZeiNr < NPKeZeile Then
            ' Leere Zeilen vor dem Einfügepunkt eines Unternehmertext weglassen
            Return False
        End If

        '---------------------------------------------------------------------------
        Dim sa As String ' Übersichtsausgabe
        Dim sk As String ' Zeilenart
        Dim sp As String ' Kapitelnummer
        Dim varNr_txt As String ' Variablennummer
        Dim varZeile_txt As String ' Zeilennummer innerhalb der Variable
        '---------------------------------------------------------------------------

        sa = "G"
        sk = "3"
        sp = p_Zahl(KapNrAktuell, 3)
        Dim pos As String = p_Zahl(PosNrAktuell, 6)
        varNr_txt = p_Zahl(VarNrAktuell, 2)
        varZeile_txt = p_Zahl(ZeiNr, 2)
        Text = p_Text(Text)

        Dim sl As String
        sl = Space(256)
        Mid(sl, FP1, FL1) = sa            ' G
        Mid(sl, FP11, FL11) = sk          ' 3
        Mid(sl, FP2, FL2a) = sp        ' 001
        Mid(sl, FP3, FL3) = pos        ' 000100
        Mid(sl, FP4, FL4) = varNr_txt
        Mid(sl, FP5, FL5) = varZeile_txt
        Mid(sl, FP23, FL23) = Text
        If (EinfügepunktUText > 0) Then
            Mid(sl, FP24d, FL24d) = p_Zahl(EinfügepunktUText, FL24d)
        End If
        p_SIA451ZeileHinzufügen(sl)

        Return False
    End Function
    ''' <summary>
    ''' Computes where the contractor insertion point falls. EinfügepunktUnternehmertext is a
    ''' 1-based character offset counted from the variable's insertion point through the text, with
    ''' each line break counting as one character. 0 means no point and 1 means exactly at the
    ''' variable's point. p_ImportVariable_EinfügepunktUnternehmertext does the reverse computation.
    ''' </summary>
    Private Sub p_ExportVariable_Text_und_EPktUnternehmer(ByRef Texte() As String, ByVal NPKeZeile As Integer, ByVal NPKeSpalte As Integer, ByVal EinfügepunktUnternehmertext As Integer, ByRef EinfügepunktUnternehmertextZeileNr As Integer, ByRef EinfügepunktUnternehmertextSpalteNr As Integer)
        ' Any exception, for example NPKeZeile 0 with a column above 1, leaves the routine
        ' silently. The ByRef row and column then keep their values, which Export_Variable preset
        ' to 0.
        Try
            ' An empty or missing text still gets one slot, so the shift and the marker below have
            ' a row to work on.
            If (Texte Is Nothing) OrElse (Texte.Length = 0) Then
                Array.Resize(Texte, 1)
            End If

            Dim i As Integer    ' Laufvariable bis Anz

            Dim Anz As Integer
            Dim epBuf() As String ' epBuf = einfügepunktBuffer
            Dim epBufText As String

            ' Moves every line down by NPKeZeile - 1 and clears the freed lines: {"ab", "cd"} with
            ' NPKeZeile 3 becomes {Nothing, Nothing, "ab", "cd"}.
            If (NPKeZeile > 1) Then
                ' Leerzeilen vor dem Text einfügen, bis die Zeile des Einfügepunkts erreicht ist
                Dim ZeilenAnz As Integer = NPKeZeile - 1
                Array.Resize(Texte, Texte.Length + ZeilenAnz)
                For i2 As Integer = Texte.Length - 1 To ZeilenAnz Step -1
                    Texte(i2) = Texte(i2 - ZeilenAnz)
                Next i2
                For i2 As Integer = 0 To (ZeilenAnz - 1)
                    Texte(i2) = Nothing
                Next i2
            End If
            ' Prefixes NPKeSpalte - 1 spaces, so the first text character lands in the insertion
            ' column.
            If (NPKeSpalte > 1) Then
                ' Text in der Zeile des Einfügepunkts bis zur Spalte des Einfügepunkts einrücken
                Texte(NPKeZeile - 1) = Space(NPKeSpalte - 1) & Texte(NPKeZeile - 1)
            End If

            ' Aktueller Einfügepunkt
            If (EinfügepunktUnternehmertext = 0) Then
                EinfügepunktUnternehmertextZeileNr = 0
                EinfügepunktUnternehmertextSpalteNr = 0
                Exit Sub
            ElseIf (EinfügepunktUnternehmertext = 1) Then
                EinfügepunktUnternehmertextZeileNr = NPKeZeile
                EinfügepunktUnternehmertextSpalteNr = NPKeSpalte
                Exit Sub
            End If

            ' The buffer has at least NPKeZeile rows, so the marker row exists even when the text
            ' is shorter.
            Anz = 0
            If (Texte Is Nothing) Then
                Anz = NPKeZeile
            Else
                Anz = Texte.Length
                If NPKeZeile > Anz Then
                    Anz = NPKeZeile
                End If
            End If

            '---------------------------------------------------------------------------

            ReDim epBuf(Anz - 1)
            For i = 0 To Anz - 1
                If (Texte IsNot Nothing) AndAlso (i < Texte.Length) Then
                    ' Appending 30 spaces lets Mid place a marker anywhere in the 30 text columns,
                    ' even on an empty or Nothing line.
                    epBuf(i) = Texte(i) & Space(30)
                Else
                    epBuf(i) = Space(30)
                End If
            Next i

            ' Chr(1) overwrites the character at the variable's insertion point. Only positions
            ' are measured, so losing that character does not matter.
            Mid(epBuf(NPKeZeile - 1), NPKeSpalte, 1) = Chr(1)


            '-----------------------------------------------------------------
            ' Aus epBuf einen epBufText mit Zeilenumbrüchen aufbauen
            ' und dabei die abschliessenden Blanks entfernen
            epBufText = ""
            For i = 0 To epBuf.Length - 1
                If (i < epBuf.Length - 1) Then
                    epBufText = epBufText & RTrim(epBuf(i)) & vbLf
                Else
                    epBufText = epBufText & RTrim(epBuf(i))
                End If
            Next i

            '-----------------------------------------------------------------
            Dim Index As Integer
            Dim epktzei As Integer
            Dim epktsp As Integer

            ' Counts the offset from the Chr(1) marker, which is itself offset 1. Example: lines
            ' "abc" and "de" with the point at row 1, column 1 give Chr(1) "bc" LF "de". Offset 5
            ' lands on "d": 1 marker, 2 b, 3 c, 4 LF, 5 d.
            Index = InStr(epBufText, Chr(1)) + EinfügepunktUnternehmertext - 1

            ' An offset past the end is padded with spaces, so the point can lie after the last
            ' character.
            If Len(epBufText) < Index Then
                epBufText = epBufText & Space(Index)
            End If
            ' Chr(2) marks the target. Splitting again and scanning for it turns the flat offset
            ' back into a row and column: row 2, column 1 in the example above.
            Mid(epBufText, Index, 1) = Chr(2)

            epBuf = Split(epBufText, vbLf)

            For epktzei = 0 To epBuf.Length - 1
                For epktsp = 0 To epBuf(epktzei).Length - 1
                    If (Mid(epBuf(epktzei), 1 + epktsp, 1) = Chr(2)) Then
                        EinfügepunktUnternehmertextZeileNr = 1 + epktzei
                        EinfügepunktUnternehmertextSpalteNr = 1 + epktsp
                        Exit Sub
                    End If
                Next epktsp
            Next epktzei

            Exit Sub

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes the G5 row of a position: unit in columns 59 and 60, price kind in column 61, sign in
    ''' column 62 and amount in columns 63 to 74.
    ''' </summary>
    Public Function Export_Leistungsposition(ByVal KapNr As Integer, ByVal PosNr As Integer, ByVal Mengeneinheit As String, ByVal PreisBeiTeilmengen As Boolean, ByVal Preis As Double, ByVal Preisart As String) As Boolean
        mLetzterFehler = 0

        KapNrAktuell = KapNr
        PosNrAktuell = PosNr

        Dim sa As String
        Dim sk As String
        Dim sp As String

        ' KP-Info
        sa = "G"
        sk = "5"

        sp = p_Zahl(KapNrAktuell, 3)
        Dim pos As String = p_Zahl(PosNr, FL3)
        Mengeneinheit = p_Text(Mengeneinheit)

        '---------------------------------------------------------------------------
        ' Positionsnummer
        '---------------------------------------------------------------------------
        Dim sl As String
        sl = Space(256)
        Mid(sl, FP1, FL1) = sa    ' G
        Mid(sl, FP11, FL11) = sk  ' 5
        Mid(sl, FP2, FL2a) = sp
        Mid(sl, FP3, FL3) = pos
        Mid(sl, FP16, FL16) = Mengeneinheit
        Mid(sl, FP17, FL17) = Preisart
        ' When prices sit on the partial quantities, the sign column stays blank;
        ' Import_Leistungsposition reads a blank sign as PreisBeiTeilmengen = True.
        If PreisBeiTeilmengen = False Then
            If mExport_MitPreisen Then
                Mid(sl, FP18, FL18) = p_ZahlVorzeichen(Preis)
                ' A zero price writes only the sign, and the blank amount imports as 0.
                If (Preis <> 0) Then
                    ' Two decimals in twelve digits: 12.5 becomes "000000001250".
                    Mid(sl, FP19, FL19) = p_Zahl(Math.Abs(Preis), FL19, 2)
                End If
            Else
                ' Without prices, "+" is still written, so the import does not read the row as
                ' priced per partial quantity. The amount stays blank and reads as 0.
                Mid(sl, FP18, FL18) = "+"
            End If
        End If
        p_SIA451ZeileHinzufügen(sl)

        Export_Leistungsposition = False
    End Function

    ''' <summary>
    ''' Writes a G6 partial-quantity row with the quantity, an optional price, the codes of all
    ''' structures, PrVB, VK and a sequence number. Codes are written as given; the KAG and EGL
    ''' eCodes are resolved only on import.
    ''' </summary>
    Public Function Export_Teilmenge(ByVal KapNr As Integer, ByVal PosNr As Integer, ByVal Index As Integer, ByVal PreisBeiTeilmengen As Boolean, ByVal Menge As Double, ByVal Mengenart As String, ByVal Preis As Double, ByVal Preisart As String, ByVal OGLCode As String, ByVal PSLCode As String, ByVal NGLCode As String, ByVal RGLCode As String, ByVal KAGCode As String, ByVal EGLCode As String, ByVal AVGrCode As String, ByVal AVarCode As String, ByVal ETCode As String, ByVal PrVB As Integer, ByVal VK As String, ByVal Laufnummer As Integer) As Boolean
        mLetzterFehler = 0

        KapNrAktuell = KapNr
        PosNrAktuell = PosNr

        Dim sa As String
        Dim sk As String
        Dim sp As String

        ' KP-Info
        sa = "G"
        sk = "6"

        sp = p_Zahl(KapNrAktuell, 3)
        Dim pos As String = p_Zahl(PosNrAktuell, 6)

        ' A missing quantity kind is written as "A", and Import_Teilmenge turns "A" back into
        ' Nothing, so the two sides round-trip.
        Dim _Mengenart As String = "A"
        If Not String.IsNullOrEmpty(Mengenart) Then
            _Mengenart = Mengenart
        End If

        '---------------------------------------------------------------------------
        ' Positionsnummer
        '---------------------------------------------------------------------------
        Dim sl As String
        sl = Space(256)
        Mid(sl, FP1, FL1) = sa          ' G
        Mid(sl, FP11, FL11) = sk        ' 6
        Mid(sl, FP2, FL2a) = sp
        Mid(sl, FP3, FL3) = pos
        Mid(sl, FP13, FL13) = _Mengenart
        ' A zero quantity leaves sign and digits blank, which the import reads as 0.
        If Menge <> 0 Then
            Mid(sl, FP14, FL14) = p_ZahlVorzeichen(Menge)
            ' Three decimals in 13 digits, columns 46 to 58: 2.75 becomes "0000000002750".
            Mid(sl, FP15, FL15) = p_Zahl(Math.Abs(Menge), FL15, 3)
        End If
        ' A price is written here only when the position is priced per partial quantity, prices
        ' are exported and the price is not zero.
        If PreisBeiTeilmengen AndAlso mExport_MitPreisen AndAlso Preis <> 0 Then
            Mid(sl, FP17, FL17) = Preisart
            Mid(sl, FP18, FL18) = p_ZahlVorzeichen(Preis)
            Mid(sl, FP19, FL19) = p_Zahl(Math.Abs(Preis), FL19, 2)
        End If

        Mid(sl, FP6, FL6) = p_Text(OGLCode)
        Mid(sl, FP7, FL7) = p_Text(PSLCode)
        ' NGL and RGL codes use 16 of their 20 columns, the same width the import reads.
        Mid(sl, FP24f, FL24f_16) = p_Text(NGLCode)
        Mid(sl, FP24g, FL24g_16) = p_Text(RGLCode)
        Mid(sl, FP21, FL21) = p_Text(KAGCode)
        Mid(sl, FP22, FL22) = p_Text(EGLCode)
        Mid(sl, FP8, FL8) = p_Text(AVGrCode)
        Mid(sl, FP9, FL9) = p_Text(AVarCode)
        Mid(sl, FP24b, FL24b) = p_Text(ETCode)
        ' Zero leaves the six columns blank, which the import reads back as 0. The same holds for
        ' the sequence number below.
        If (PrVB <> 0) Then
            Mid(sl, FP24a, FL24a) = p_Zahl(PrVB, FL24a)
        End If
        Mid(sl, FP10, FL10) = p_Text(VK)
        If (Laufnummer <> 0) Then
            Mid(sl, FP20, FL20) = p_Zahl(Laufnummer, FL20)
        End If

        p_SIA451ZeileHinzufügen(sl)
        ' Index + 1 becomes the row's sort suffix, so the partial quantities of one position keep
        ' the caller's order. 0 is reserved for "no suffix".
        SIA451GldIndex(SIA451ZeilenAnz - 1) = Index + 1

        Export_Teilmenge = False
    End Function

    ' Für die Detailmengen gibt es den gleichen Satztyp wie für die Teilmengen
    ' Die Mengenart der Detailmenge ist immer "A"
    Public Function Export_Teilmenge_Detailmenge(ByVal KapNr As Integer, ByVal PosNr As Integer,
                                                 ByVal Index As Integer, ByVal GruppeNr As Integer,
                                                 ByVal ZeileNr As Integer, ByVal Formel As String, ByVal FormelTotal As Double,
                                                 ByVal OGLCode As String, ByVal PSLCode As String,
                                                 ByVal NGLCode As String, ByVal RGLCode As String,
                                                 ByVal KAGCode As String, ByVal EGLCode As String,
                                                 ByVal AVGrCode As String, ByVal AVarCode As String,
                                                 ByVal ETCode As String, ByVal PrVB As Integer) As Boolean

        mLetzterFehler = 0

        KapNrAktuell = KapNr
        PosNrAktuell = PosNr

        Dim sa As String
        Dim sk As String
        Dim sp As String

        ' KP-Info
        sa = "G"
        sk = "6"

        sp = p_Zahl(KapNrAktuell, 3)
        Dim pos As String = p_Zahl(PosNrAktuell, 6)
        Formel = p_Text(Formel)

        '---------------------------------------------------------------------------
        ' Positionsnummer
        '---------------------------------------------------------------------------
        Dim sl As String
        sl = Space(256)
        Mid(sl, FP1, FL1) = sa          ' G
        Mid(sl, FP11, FL11) = sk        ' 6
        Mid(sl, FP2, FL2a) = sp
        Mid(sl, FP3, FL3) = pos
        ' Detail rows are G6 rows like the partial quantities, but they carry the group number in
        ' the variable columns 14 and 15 and the line number in columns 16 and 17.
        ' Importdatei_AlleDetailmengen tells the two apart by these columns being blank or not.
        Mid(sl, FP4, FL4) = p_Zahl(GruppeNr, FL4)
        Mid(sl, FP5, FL5) = p_Zahl(ZeileNr, FL5)
        Mid(sl, FP13, FL13) = "A" ' Mengenart der Detailmenge
        ' Unlike Export_Teilmenge, sign and amount are written even when the total is zero.
        Mid(sl, FP14, FL14) = p_ZahlVorzeichen(FormelTotal)
        Mid(sl, FP15, FL15) = p_Zahl(Math.Abs(FormelTotal), FL15, 3)
        ' The formula is cut into up to three 30-column pieces: characters 1 to 30, 31 to 60 and
        ' 61 to 90. Characters beyond 90 are not written.
        Mid(sl, FP23, FL23) = Mid(Formel, 1, 30)
        If Formel.Length > 30 Then
            Mid(sl, FP24e, FL24e) = Mid(Formel, 1 + 30, 30)
            If Formel.Length > 60 Then
                Mid(sl, FP24h, FL24h) = Mid(Formel, 1 + 60, 30)
            End If
        End If

        Mid(sl, FP6, FL6) = p_Text(OGLCode)
        Mid(sl, FP7, FL7) = p_Text(PSLCode)
        Mid(sl, FP24f, FL24f_16) = p_Text(NGLCode)
        Mid(sl, FP24g, FL24g_16) = p_Text(RGLCode)
        Mid(sl, FP21, FL21) = p_Text(KAGCode)
        Mid(sl, FP22, FL22) = p_Text(EGLCode)
        Mid(sl, FP8, FL8) = p_Text(AVGrCode)
        Mid(sl, FP9, FL9) = p_Text(AVarCode)
        Mid(sl, FP24b, FL24b) = p_Text(ETCode)
        If (PrVB <> 0) Then
            Mid(sl, FP24a, FL24a) = p_Zahl(PrVB, FL24a)
        End If

        p_SIA451ZeileHinzufügen(sl)
        ' Same ordering rule as in Export_Teilmenge: rows with equal group and line numbers keep
        ' the caller's Index order.
        SIA451GldIndex(SIA451ZeilenAnz - 1) = Index + 1

        Export_Teilmenge_Detailmenge = False
    End Function

    ''' <summary>
    ''' Writes a G4 row with one set of structure codes. Import_VBGliederung reads such rows back
    ''' and skips those that p_ImportSIA451ZeileIstVorbemerkung rejects.
    ''' </summary>
    Public Function Export_VBGliederung(ByVal KapNr As Integer, ByVal PosNr As Integer, ByVal Index As Integer, ByVal OGLCode As String, ByVal PSLCode As String, ByVal NGLCode As String, ByVal RGLCode As String, ByVal KAGCode As String, ByVal EGLCode As String, ByVal AVGrCode As String, ByVal AVarCode As String, ByVal ETCode As String, ByVal ESpez As Boolean) As Boolean
        mLetzterFehler = 0

        KapNrAktuell = KapNr
        PosNrAktuell = PosNr

        Dim sa As String
        Dim sk As String
        Dim sp As String

        ' KP-Info
        sa = "G"
        sk = "4"

        sp = p_Zahl(KapNrAktuell, 3)
        Dim pos As String = p_Zahl(PosNrAktuell, 6)

        '---------------------------------------------------------------------------
        ' Positionsnummer
        '---------------------------------------------------------------------------
        Dim sl As String
        sl = Space(256)
        Mid(sl, FP1, FL1) = sa   ' G
        Mid(sl, FP11, FL11) = sk  ' 4
        Mid(sl, FP2, FL2a) = sp
        Mid(sl, FP3, FL3) = pos
        Mid(sl, FP6, FL6) = p_Text(OGLCode)
        Mid(sl, FP7, FL7) = p_Text(PSLCode)
        Mid(sl, FP24f, FL24f_16) = p_Text(NGLCode)
        Mid(sl, FP24g, FL24g_16) = p_Text(RGLCode)
        Mid(sl, FP21, FL21) = p_Text(KAGCode)
        Mid(sl, FP22, FL22) = p_Text(EGLCode)
        Mid(sl, FP8, FL8) = p_Text(AVGrCode)
        Mid(sl, FP9, FL9) = p_Text(AVarCode)
        Mid(sl, FP24b, FL24b) = p_Text(ETCode)
        ' The "*" in column 135 marks the row. On import it comes back as ESpez and switches
        ' p_ImportSIA451ZeileIstVorbemerkung to its ET-only test.
        If (ESpez) Then
            Mid(sl, FP24c, FL24c) = "*"
        End If

        p_SIA451ZeileHinzufügen(sl)
        SIA451GldIndex(SIA451ZeilenAnz - 1) = Index + 1

        Export_VBGliederung = False
    End Function

    ''' <summary>
    ''' Writes the C0 total row. Its chapter columns hold "000", which sorts it ahead of condition
    ''' rows with a higher ID. Import_Kondition's resorting gives it an empty key, so it stays
    ''' first.
    ''' </summary>
    Public Function Export_Total(ByVal Totalbetrag As Double, ByVal Auszahlungsbetrag As Double) As Boolean
        Dim zk As String ' Zeilenart

        zk = "C"    ' Konditionsbereich

        '-----------------------------------------------------------------
        Dim stotal As String

        stotal = Space(256)
        Mid(stotal, FP1, FL1) = zk ' C Kondition/Total/Checksummen
        Mid(stotal, FP11, FL11) = "0" ' 0 Total
        Mid(stotal, FP2, FL2a) = "000"

        ' The total takes 15 digits with five decimals, columns 46 to 60: 1234.5 becomes
        ' "000000123450000". Zero, or an export without prices, leaves sign and digits blank.
        If mExport_MitPreisen AndAlso Totalbetrag <> 0 Then
            Mid(stotal, FP14, FL14) = p_ZahlVorzeichen(Totalbetrag)
            Mid(stotal, FP15, 15) = p_Zahl(Math.Abs(Totalbetrag), 15, 5)
        End If
        p_SIA451ZeileHinzufügen(stotal)

        Export_Total = False
    End Function

    ''' <summary>
    ''' Writes a C1 condition row: ID in columns 2 to 4, kind in column 5, level in columns 6 and 7,
    ''' and reference level in columns 16 and 17.
    ''' </summary>
    Public Function Export_Kondition(ByVal KonditionsID As Integer, ByVal Stufe As Integer, ByVal Bezugsstufe As Integer, ByVal Konditionsart As Integer, ByVal Text As String, ByVal Berechnungsart As String, ByVal Konditionswert As Double, ByVal Zahlungsfrist As Integer, ByVal Bezugsbetrag As Double, ByVal NichtBerücksichtigt As Boolean) As Boolean
        Dim _Konditionsart As Konditionsarten = CType(Konditionsart, Konditionsarten)

        Dim sl As String
        sl = Space(256)
        Mid(sl, FP1, FL1) = "C" ' C  Kondition/Total/Checksummen
        Mid(sl, FP11, FL11) = "1" ' 1  Konditionen

        Mid(sl, FP2c, FL2c) = p_Zahl(Stufe, FL2c) ' Stufe
        Mid(sl, FP5, FL5) = p_Zahl(Bezugsstufe, FL5) ' Bezugsstufe
        Mid(sl, FP2b, FL2b) = p_Zahl(_Konditionsart, FL2b) ' Konditionsart
        Mid(sl, FP2, FL2a) = p_Zahl(KonditionsID, FL2a) ' Konditions-ID
        ' Text 1 und Text 2 sind durch einen Tabulator getrennt
        Dim index As Integer = InStr(Text, vbTab)
        If index = 0 Then
            ' Nur ein Text
            Mid(sl, FP23, FL23) = p_Text(Text)
        Else
            ' Text 1 <Tab> Text 2
            Mid(sl, FP23, FL23) = p_Text(Left(Text, index - 1))
            ' Everything after the first tab goes to the second field. Either part is cut to 30
            ' characters.
            Mid(sl, FP24e, FL24e) = p_Text(Mid(Text, index + 1))
        End If

        Mid(sl, FP13, FL13) = Berechnungsart
        ' Percentages and an empty calculation kind use the seven columns 75 to 81: sign in column
        ' 75, then six digits with two decimals, so 7.7 becomes "+000770". Other kinds use the
        ' price columns 62 to 74. Import_Kondition reads an empty kind as "%" and picks the same
        ' columns.
        If Berechnungsart = "%" Or String.IsNullOrEmpty(Berechnungsart) Then
            Mid(sl, FP20, 1) = p_ZahlVorzeichen(Konditionswert)
            Mid(sl, FP20 + 1, FL20 - 1) = p_Zahl(Math.Abs(Konditionswert), FL20 - 1, 2)
        Else
            Mid(sl, FP18, FL18) = p_ZahlVorzeichen(Konditionswert)
            Mid(sl, FP19, FL19) = p_Zahl(Math.Abs(Konditionswert), FL19, 2)
        End If
        ' The payment term is written only for Skonto, as six digits in columns 36 to 41, without
        ' its sign.
        If _Konditionsart = Konditionsarten.Skonto Then
            Mid(sl, FP10, FL10) = p_Zahl(Math.Abs(Zahlungsfrist), FL10)
        End If

        ' Column 61 always gets a sign here; Import_Kondition treats only "-" as not considered.
        If NichtBerücksichtigt Then
            Mid(sl, FP17, FL17) = "-"
        Else
            Mid(sl, FP17, FL17) = "+"
        End If

        ' The reference amount uses the same 15-digit, five-decimal layout as the total.
        If mExport_MitPreisen AndAlso Bezugsbetrag <> 0 Then
            Mid(sl, FP14, FL14) = p_ZahlVorzeichen(Bezugsbetrag)
            Mid(sl, FP15, 15) = p_Zahl(Math.Abs(Bezugsbetrag), 15, 5)
        End If
        p_SIA451ZeileHinzufügen(sl)

        Export_Kondition = False
    End Function

    ''' <summary>
    ''' Writes a C5 row with the OGL and KAG codes of condition KonditionsID. Its key shares the
    ''' letter and ID with the C1 row and has the higher row type. After sorting it therefore
    ''' follows that condition, which is where Import_KonditionGliederung looks for it.
    ''' </summary>
    Public Function Export_KonditionGliederung(ByVal KonditionsID As Integer, ByVal Index As Integer, ByVal OGLCode As String, ByVal KAGCode As String) As Boolean
        Dim sl As String

        sl = Space(256)
        Mid(sl, FP1, FL1) = "C" ' C  Kondition/Total/Checksummen
        Mid(sl, FP11, FL11) = "5" ' 5  Konditionsgliederung
        Mid(sl, FP2, FL2a) = p_Zahl(KonditionsID, FL2a) ' Konditions-ID
        Mid(sl, FP6, FL6) = p_Text(OGLCode) ' OGLC
        Mid(sl, FP21, FL21) = p_Text(KAGCode) ' KAGC
        p_SIA451ZeileHinzufügen(sl)
        SIA451GldIndex(SIA451ZeilenAnz - 1) = Index + 1

        Export_KonditionGliederung = False
    End Function


    ''' <summary>
    ''' Writes the B0 header of structure 002. Import_Gld_OGL finds it by row type 0 and that code;
    ''' Import_Gld_OGLPos then reads the B2 rows that follow it.
    ''' </summary>
    Public Function Export_Gld_OGL(ByVal Verwalter As String, ByVal Reihenfolge As Integer) As Boolean
        '-----------------------------------------------------------------
        ' Stammkopf
        '-----------------------------------------------------------------
        Dim s As String
        s = Space(256)
        Mid(s, FP1, FL1) = "B" ' B  Gliederung B
        Mid(s, FP11, FL11) = "0" ' 0  Stammkopf
        Mid(s, FP2, FL2a) = "002"
        ' The Verwalter text shares columns 63 to 74 with amounts in other row kinds and is cut to
        ' 12 characters.
        Mid(s, FP19, FL19) = p_Text(Verwalter)
        ' Zero leaves the seven columns blank, which Import_Gld_OGL reads back as 0. The other
        ' header writers follow the same rule.
        If Reihenfolge <> 0 Then
            Mid(s, FP20, FL20) = p_Zahl(Reihenfolge, FL20)
        End If
        p_SIA451ZeileHinzufügen(s)

        Export_Gld_OGL = False
    End Function

    Public Function Export_Gld_OGLPos(ByVal Index As Integer, ByVal CodeOGL As String, ByVal CodePSL As String, ByVal Text As String) As Boolean
        Dim s As String
        s = Space(256)
        Mid(s, FP1, FL1) = "B" ' B  Gliederung B
        Mid(s, FP11, FL11) = "2" ' 2  Stammposition
        Mid(s, FP2, FL2a) = "002"
        Mid(s, FP6, FL6) = p_Text(CodeOGL)
        Mid(s, FP7, FL7) = p_Text(CodePSL)

        p_Set_Text2x30(s, Text)
        p_SIA451ZeileHinzufügen(s)
        ' Index + 1 keeps the caller's order among B2 rows whose keys are otherwise equal.
        SIA451GldIndex(SIA451ZeilenAnz - 1) = Index + 1

        Export_Gld_OGLPos = False
    End Function

    ''' <summary>
    ''' Writes the B0 header of structure 001. Standard goes to columns 36 to 41 and the last two
    ''' digits of the edition year to columns 6 and 7. Import_Gld_KAG expands the year again: values
    ''' below 89 go to 20xx, the rest to 19xx.
    ''' </summary>
    Public Function Export_Gld_KAG(ByVal Verwalter As String, ByVal Standard As String, ByVal Ausgabejahr As Integer, ByVal Reihenfolge As Integer) As Boolean
        '-----------------------------------------------------------------
        ' Stammkopf
        '-----------------------------------------------------------------
        Dim s As String
        s = Space(256)
        Mid(s, FP1, FL1) = "B" ' B  Gliederung B
        Mid(s, FP11, FL11) = "0" ' 0  Stammkopf
        Mid(s, FP2, FL2a) = "001"
        Mid(s, FP19, FL19) = p_Text(Verwalter)
        Mid(s, FP10, FL10) = p_Text(Standard)
        If Ausgabejahr <> 0 Then
            Mid(s, FP2c, FL2c) = p_Zahl(Ausgabejahr Mod 100, FL2c)
        End If
        If Reihenfolge <> 0 Then
            Mid(s, FP20, FL20) = p_Zahl(Reihenfolge, FL20)
        End If
        p_SIA451ZeileHinzufügen(s)

        Export_Gld_KAG = False
    End Function

    Public Function Export_Gld_KAGPos(ByVal Index As Integer, ByVal Code As String, ByVal eCode As String, ByVal Text As String) As Boolean
        '-----------------------------------------------------------------
        ' KAG-Position
        '-----------------------------------------------------------------
        Dim s As String
        s = Space(256)
        Mid(s, FP1, FL1) = "B" ' B  Gliederung B
        Mid(s, FP11, FL11) = "1" ' 1  KAG Stammposition
        Mid(s, FP2, FL2a) = "001"
        Mid(s, FP21, FL21) = p_Text(Code)
        p_Set_Text2x30(s, Text)
        ' The eCode uses 16 columns from column 208. Import_Initialize_KAG_und_EGL collects these
        ' to replace short codes on import. Without an eCode the columns stay blank.
        If Not String.IsNullOrEmpty(eCode) Then
            Mid(s, FP24h, FL24h_16) = p_Text(eCode)
        End If
        p_SIA451ZeileHinzufügen(s)
        SIA451GldIndex(SIA451ZeilenAnz - 1) = Index + 1

        Export_Gld_KAGPos = False
    End Function

    ''' <summary>
    ''' Same layout as Export_Gld_KAG, with structure code 003.
    ''' </summary>
    Public Function Export_Gld_EGL(ByVal Verwalter As String, ByVal Standard As String, ByVal Ausgabejahr As Integer, ByVal Reihenfolge As Integer) As Boolean
        '-----------------------------------------------------------------
        ' Stammkopf
        '-----------------------------------------------------------------
        Dim s As String
        s = Space(256)
        Mid(s, FP1, FL1) = "B" ' B  Gliederung B
        Mid(s, FP11, FL11) = "0" ' 0  Stammkopf
        Mid(s, FP2, FL2a) = "003"
        Mid(s, FP19, FL19) = p_Text(Verwalter)
        Mid(s, FP10, FL10) = p_Text(Standard)
        If Ausgabejahr <> 0 Then
            Mid(s, FP2c, FL2c) = p_Zahl(Ausgabejahr Mod 100, FL2c)
        End If
        If Reihenfolge <> 0 Then
            Mid(s, FP20, FL20) = p_Zahl(Reihenfolge, FL20)
        End If
        p_SIA451ZeileHinzufügen(s)

        Export_Gld_EGL = False
    End Function

    Public Function Export_Gld_EGLPos(ByVal Index As Integer, ByVal Code As String, ByVal eCode As String, ByVal Text As String, ByVal Mengeneinheit As String) As Boolean
        '-----------------------------------------------------------------
        ' Erzeugnisgruppen-Position
        '-----------------------------------------------------------------
        Dim s As String
        s = Space(256)
        Mid(s, FP1, FL1) = "B" ' B  Gliederung B
        Mid(s, FP11, FL11) = "3" ' 3 Erzeugnisgruppenposition
        Mid(s, FP2, FL2a) = "003"
        Mid(s, FP22, FL22) = p_Text(Code)
        p_Set_Text2x30(s, Text)
        ' The unit uses columns 59 and 60, the same place as on G5 rows.
        Mid(s, FP16, FL16) = p_Text(Mengeneinheit)
        If Not String.IsNullOrEmpty(eCode) Then
            Mid(s, FP24h, FL24h_16) = p_Text(eCode)
        End If
        p_SIA451ZeileHinzufügen(s)
        SIA451GldIndex(SIA451ZeilenAnz - 1) = Index + 1

        Export_Gld_EGLPos = False
    End Function

    ''' <summary>
    ''' Writes the B0 header of structure 005, which carries only the Verwalter.
    ''' </summary>
    Public Function Export_Gld_AV(ByVal Verwalter As String) As Boolean
        '-----------------------------------------------------------------
        ' Stammkopf
        '-----------------------------------------------------------------
        Dim s As String
        s = Space(256)
        Mid(s, FP1, FL1) = "B" ' B  Gliederung B
        Mid(s, FP11, FL11) = "0" ' 0  Stammkopf
        Mid(s, FP2, FL2a) = "005"
        Mid(s, FP19, FL19) = p_Text(Verwalter)
        p_SIA451ZeileHinzufügen(s)

        Export_Gld_AV = False
    End Function

    Public Function Export_Gld_AVPos(ByVal Index As Integer, ByVal CodeGr As String, ByVal CodeVar As String, ByVal Text As String, ByVal CodePrimärvariante As String) As Boolean
        ' Ohne Variantencode wird eine Variantengruppe geschrieben, sonst eine Variante

        Dim s As String
        s = Space(256)
        ' An empty variant code selects a B5 group row; otherwise a B6 variant row is written.
        ' Import_Gld_AVPos accepts both kinds.
        If String.IsNullOrEmpty(CodeVar) Then
            ' SIA 451: Variantengruppe
            Mid(s, FP1, FL1) = "B" ' B  Gliederung B
            Mid(s, FP11, FL11) = "5" ' 5  Ausführungsvariantengruppe
            Mid(s, FP2, FL2a) = "005"
            Mid(s, FP8, FL8) = p_Text(CodeGr)
            p_Set_Text2x30(s, Text)
            ' The primary variant code takes the three columns 135 to 137; Import_Gld_AVPos reads
            ' the same span.
            Mid(s, FP24c, 3) = p_Text(CodePrimärvariante)
        Else
            ' SIA 451: Ausführungsvariante
            Mid(s, FP1, FL1) = "B" ' B  Gliederung B
            Mid(s, FP11, FL11) = "6" ' 6  Ausführungsvariante
            Mid(s, FP2, FL2a) = "005"
            Mid(s, FP8, FL8) = p_Text(CodeGr)
            Mid(s, FP9, FL9) = p_Text(CodeVar)
            p_Set_Text2x30(s, Text)
        End If

        p_SIA451ZeileHinzufügen(s)
        SIA451GldIndex(SIA451ZeilenAnz - 1) = Index + 1

        Export_Gld_AVPos = False
    End Function

    ''' <summary>
    ''' Writes the B0 header of structure 004. Its B4 rows carry their codes in columns 129 to 134.
    ''' </summary>
    Public Function Export_Gld_ET(ByVal Verwalter As String, ByVal Reihenfolge As Integer) As Boolean
        '-----------------------------------------------------------------
        ' Stammkopf
        '-----------------------------------------------------------------
        Dim s As String
        s = Space(256)
        Mid(s, FP1, FL1) = "B" ' B  Gliederung B
        Mid(s, FP11, FL11) = "0" ' 0  Stammkopf
        Mid(s, FP2, FL2a) = "004"
        Mid(s, FP19, FL19) = p_Text(Verwalter)
        If Reihenfolge <> 0 Then
            Mid(s, FP20, FL20) = p_Zahl(Reihenfolge, FL20)
        End If
        p_SIA451ZeileHinzufügen(s)

        Export_Gld_ET = False
    End Function

    Public Function Export_Gld_ETPos(ByVal Index As Integer, ByVal Code As String, ByVal Text As String) As Boolean
        '-----------------------------------------------------------------
        ' Arbeitsetappen-Position
        '-----------------------------------------------------------------
        Dim s As String
        s = Space(256)
        Mid(s, FP1, FL1) = "B" ' B  Gliederung B
        Mid(s, FP11, FL11) = "4" ' 4  ET-Position
        Mid(s, FP2, FL2a) = "004"
        Mid(s, FP24b, FL24b) = p_Text(Code)
        p_Set_Text2x30(s, Text)
        p_SIA451ZeileHinzufügen(s)
        SIA451GldIndex(SIA451ZeilenAnz - 1) = Index + 1

        Export_Gld_ETPos = False
    End Function

    ''' <summary>
    ''' Writes the B0 header of structure 007. Its B7 rows store their code in the first 16 columns
    ''' from column 168.
    ''' </summary>
    Public Function Export_Gld_NGL(ByVal Verwalter As String, ByVal Reihenfolge As Integer) As Boolean
        '-----------------------------------------------------------------
        ' Stammkopf
        '-----------------------------------------------------------------
        Dim s As String
        s = Space(137)
        Mid(s, FP1, FL1) = "B" ' B  Gliederung B
        Mid(s, FP11, FL11) = "0" ' 0  Stammkopf
        Mid(s, FP2, FL2a) = "007"
        Mid(s, FP19, FL19) = p_Text(Verwalter)
        If Reihenfolge <> 0 Then
            Mid(s, FP20, FL20) = p_Zahl(Reihenfolge, FL20)
        End If
        p_SIA451ZeileHinzufügen(s)

        Export_Gld_NGL = False
    End Function

    Public Function Export_Gld_NGLPos(ByVal Index As Integer, ByVal Code As String, ByVal Text As String) As Boolean
        '-----------------------------------------------------------------
        ' Personalgruppen-Position
        '-----------------------------------------------------------------
        Dim s As String
        s = Space(256)
        Mid(s, FP1, FL1) = "B" ' B  Gliederung B
        Mid(s, FP11, FL11) = "7" ' 7 Personalposition NGL
        Mid(s, FP2, FL2a) = "007"
        Mid(s, FP24f, FL24f_16) = p_Text(Code)
        p_Set_Text2x30(s, Text)
        p_SIA451ZeileHinzufügen(s)
        SIA451GldIndex(SIA451ZeilenAnz - 1) = Index + 1

        Export_Gld_NGLPos = False
    End Function
    ''' <summary>
    ''' Writes the B0 header of structure 008. Its B8 rows store their code in the first 16 columns
    ''' from column 188.
    ''' </summary>
    Public Function Export_Gld_RGL(ByVal Verwalter As String, ByVal Reihenfolge As Integer) As Boolean
        '-----------------------------------------------------------------
        ' Stammkopf
        '-----------------------------------------------------------------
        Dim s As String
        s = Space(256)
        Mid(s, FP1, FL1) = "B" ' B  Gliederung B
        Mid(s, FP11, FL11) = "0" ' 0  Stammkopf
        Mid(s, FP2, FL2a) = "008"
        Mid(s, FP19, FL19) = p_Text(Verwalter)
        If Reihenfolge <> 0 Then
            Mid(s, FP20, FL20) = p_Zahl(Reihenfolge, FL20)
        End If
        p_SIA451ZeileHinzufügen(s)

        Export_Gld_RGL = False
    End Function

    Public Function Export_Gld_RGLPos(ByVal Index As Integer, ByVal Code As String, ByVal Text As String) As Boolean
        '-----------------------------------------------------------------
        ' Raumgruppen-Position
        '-----------------------------------------------------------------
        Dim s As String
        s = Space(256)
        Mid(s, FP1, FL1) = "B" ' B  Gliederung B
        Mid(s, FP11, FL11) = "8" ' 8 Raumgruppenposition
        Mid(s, FP2, FL2a) = "008"
        Mid(s, FP24g, FL24g_16) = p_Text(Code)
        p_Set_Text2x30(s, Text)
        p_SIA451ZeileHinzufügen(s)
        SIA451GldIndex(SIA451ZeilenAnz - 1) = Index + 1

        Export_Gld_RGLPos = False
    End Function

    ''' <summary>
    ''' Writes an X4 image row and a U row that embeds a copy of it. Only the copy carries the image
    ''' size.
    ''' </summary>
    Public Function Export_Bild(ByVal KapNr As Integer, ByVal PosNr As Integer, ByVal VarNr As Integer, ByVal ZeiNr As Integer, ByVal Bild_Dateiname As String, ByVal Bildgrösse As Integer) As Boolean
        Dim s As String
        s = Space(256)
        Mid(s, FP1, FL1) = "X" ' X Bilder
        Mid(s, FP11, FL11) = "4" ' 4 Bild
        Mid(s, FP2, FL2a) = p_Zahl(KapNr, FL2a) ' Kapitel
        Mid(s, FP3, FL3) = p_Zahl(PosNr, FL3) ' Positionsnummer
        ' Variable 0 leaves the two columns blank, and Import_Bild reads them back as 0.
        If VarNr <> 0 Then
            Mid(s, FP4, FL4) = p_Zahl(VarNr, FL4) ' Variable
        End If
        Mid(s, FP5, FL5) = p_Zahl(ZeiNr, FL5) ' Zeilennummer nach Editor
        ' The file name may use the 164 columns from 93 to 256.
        Mid(s, FP23_24i, FL23_24i) = p_Text(Bild_Dateiname)

        ' Bildgrösse steht in einer zusätzlichen Universalschlüsselzeile (U.01S:...)
        p_SIA451ZeileHinzufügen(s)
        ' The size is set after the X row has been stored, so only the U copy carries it.
        ' p_ImportUZeile strips the "U.01S:" prefix again and matches the copy to the X row.
        Mid(s, FP20, FL20) = p_Zahl(Bildgrösse, FL20)
        ' p_UniversalschlüsselSIA451 ignores columns 75 to 81, so the copy still has the X row's
        ' key. U rows keep their insertion order among themselves and sort after every letter
        ' except X and Z.
        p_SIA451ZeileHinzufügen("U.01S:" & s)

        Export_Bild = False
    End Function

    ''' <summary>
    ''' Writes an X5 row for an additional document: the same layout as Export_Bild, without the U
    ''' copy.
    ''' </summary>
    Public Function Export_ZDok(ByVal KapNr As Integer, ByVal PosNr As Integer, ByVal VarNr As Integer, ByVal ZeiNr As Integer, ByVal ZDok_Dateiname As String) As Boolean
        Dim s As String
        s = Space(256)
        Mid(s, FP1, FL1) = "X" ' X Bilder
        Mid(s, FP11, FL11) = "5" ' 5 ZDok
        Mid(s, FP2, FL2a) = p_Zahl(KapNr, FL2a) ' Kapitel
        Mid(s, FP3, FL3) = p_Zahl(PosNr, FL3) ' Positionsnummer
        If VarNr <> 0 Then
            Mid(s, FP4, FL4) = p_Zahl(VarNr, FL4) ' Variable
        End If
        Mid(s, FP5, FL5) = p_Zahl(ZeiNr, FL5) ' Zeilennummer nach Editor
        Mid(s, FP23_24i, FL23_24i) = p_Text(ZDok_Dateiname)

        p_SIA451ZeileHinzufügen(s)

        Export_ZDok = False
    End Function

    Public Function Export_PRD_P1(ByVal KPosNr As Integer, ByVal VarNr As Integer, ProduktID As String, ogw As Boolean) As Boolean
        Return p_Export_PRD(1, KPosNr, VarNr, 0, ProduktID, ogw)
    End Function
    Public Function Export_PRD_P2(ByVal KPosNr As Integer, ByVal VarNr As Integer, Produktname As String) As Boolean
        Return p_Export_PRD(2, KPosNr, VarNr, 0, Produktname)
    End Function
    Public Function Export_PRD_P3(ByVal KPosNr As Integer, ByVal VarNr As Integer, ByVal Nr As Integer, PST As String) As Boolean
        Return p_Export_PRD(3, KPosNr, VarNr, Nr, PST)
    End Function
    Public Function Export_PRD_P4(ByVal KPosNr As Integer, ByVal VarNr As Integer, ByVal Nr As Integer, Dateiname As String) As Boolean
        Return p_Export_PRD(4, KPosNr, VarNr, Nr, Dateiname)
    End Function
    Public Function Export_PRD_P5(ByVal KPosNr As Integer, ByVal VarNr As Integer, ByVal Nr As Integer, Dateiname As String) As Boolean
        Return p_Export_PRD(5, KPosNr, VarNr, Nr, Dateiname)
    End Function
    ''' <summary>
    ''' Shared writer of the P rows. Px becomes the row kind in column 42: product ID, product name,
    ''' and numbered lists of texts, images and documents.
    ''' </summary>
    Private Function p_Export_PRD(ByVal Px As Integer, ByVal KPosNr As Integer, ByVal VarNr As Integer, ByVal ZeiNr As Integer, ByVal Text As String, Optional Bool As Boolean = False) As Boolean
        ' KPosNr combines chapter and position: 12000345 splits into chapter 12 and position 345.
        Dim KapNr As Integer = KPosNr \ 1000000
        Dim PosNr As Integer = KPosNr Mod 1000000
        Dim s As String
        s = Space(256)
        Mid(s, FP1, FL1) = "P" ' P Produktangaben
        Mid(s, FP11, FL11) = CStr(Px) ' 1-5
        Mid(s, FP2, FL2a) = p_Zahl(KapNr, FL2a) ' Kapitel
        Mid(s, FP3, FL3) = p_Zahl(PosNr, FL3) ' Positionsnummer
        If VarNr <> 0 Then
            Mid(s, FP4, FL4) = p_Zahl(VarNr, FL4) ' Variable
        End If
        ' Only the list kinds 3 to 5 carry a sequence number in columns 16 and 17, which orders
        ' their entries through the sort key. A 0 leaves the columns blank.
        If (Px >= 3 AndAlso ZeiNr <> 0) Then Mid(s, FP5, FL5) = p_Zahl(ZeiNr, FL5) ' Laufnummer
        Mid(s, FP23_24i, FL23_24i) = p_Text(Text)
        ' A "1" in column 43 marks the product ID as open to equivalents;
        ' Import_PRD_OderGleichwertig reads that column.
        If Px = 1 AndAlso Bool Then Mid(s, FP12, FL12) = "1" ' oder gleichwertig
        p_SIA451ZeileHinzufügen(s)

        p_Export_PRD = False
    End Function

    ''' <summary>
    ''' Completes the header and trailer, sorts all rows and joins them with CRLF. Export_Initialize
    ''' must have run first, because rows 0 and 1 are taken to be the A and Z rows before the sort
    ''' moves them.
    ''' </summary>
    Public Function Export_SIA451String() As String
        '---------------------------------------------------------------------------
        ' Kopfzeilen der Datei mit den Dokumentinformationen ergänzen
        '---------------------------------------------------------------------------
        Dim Infos As ProjektDokumentenInfos = Info
        Dim z As String

        z = SIA451Zeilen(0)
        ' Header fields reuse position constants with other widths. The date takes columns 2 to 7,
        ' Bauherr columns 18 to 29 and DokumentUrheber columns 30 to 41.
        Mid(z, FP2, FL2) = p_Datum(Infos.DokumentBezugsdatum)
        Mid(z, FP6, FL19) = p_Text(Infos.Bauherr)
        Mid(z, FP8, FL19) = p_Text(Infos.DokumentUrheber)
        ' The language code takes the single column 42, which holds the row type on other rows.
        Mid(z, FP11, FL11) = p_Zahl(Infos.Sprachcode, FL11) ' Sprachcode
        Mid(z, FP12, FL12) = p_Text(Infos.StellungZurVorversion)
        Mid(z, FP13, FL13) = p_Text(Infos.DokumentTyp)
        Mid(z, FP14, FL14) = p_Text(Infos.DokumentStatus)
        Mid(z, FP15, FL15) = p_Text(Infos.VergabeeinheitCode)
        ' Four digits at columns 59 to 62.
        Mid(z, FP16, 4) = p_Zahl(Infos.Hilfsnummerierung, 4) ' Hilfsnummerierung
        Mid(z, FP20, FL20) = p_Zahl(Infos.DokumentVersion, FL20) ' Dokumentenversion
        ' Columns 82 to 92 together hold the project identification.
        Mid(z, FP21, FL21 + FL22) = p_Text(Infos.ProjektIdentifikation) ' Projektidentifikation
        Mid(z, FP23, FL23) = p_Text(Infos.ProjektBezeichnung) ' Projektbezeichnung
        ' Fifteen characters at columns 123 to 137.
        Mid(z, FP24a, 15) = p_Text(Infos.DokumentIdentifikation) ' Dokumentidentifikation
        Mid(z, FP24e, FL24e) = p_Text(Infos.VergabeeinheitBezeichnung) ' Vergabeeinheitsbezeichnung
        Mid(z, FP24f, FL24f) = p_Text(Infos.SWHerstellerName) ' SW Name
        Mid(z, FP24g, FL24g) = p_Text(Infos.SWHerstellerTelefon) ' SW Telefon
        Mid(z, FP24h, FL24h) = p_Text(Infos.ProgrammVersion) ' Programminfo Version
        Mid(z, FP24i, FL24i) = p_Text(Infos.ProgrammExtraInfo) ' Programminfo Text
        SIA451Zeilen(0) = z

        z = SIA451Zeilen(1)
        Mid(z, FP2, FL2) = p_Datum(Infos.ExportDatum) ' Exportdatum
        Mid(z, FP3, FL3) = p_Datum(Infos.DokumentErstellungsdatum) ' Dateierstellungsdatum
        Mid(z, FP6, FL19) = p_Text(Infos.AbsenderIdentifikation) ' Absenderidentifikation
        Mid(z, FP8, FL19) = p_Text(Infos.BezugsdokumentUrheber) ' Urheber Fremddokument
        ' Val reads the leading number of the text version and ignores the rest, so a non-numeric
        ' version becomes 0.
        Mid(z, FP20, FL20) = p_Zahl(CInt(Val(Infos.BezugsdokumentVersion)), FL20) ' Version Fremddokument
        Mid(z, FP21, FL21 + FL22) = p_Text(Infos.ProjektIdentifikation) ' Bezug Projektidentifikation
        Mid(z, FP23, FL23) = p_Text(Infos.ProjektBezeichnung) ' Bezug Projektbezeichnung
        Mid(z, FP24a, 15) = p_Text(Infos.BezugsdokumentIdentifikation) ' Bezug Dokumentidentifikation
        Mid(z, FP24e, FL24e) = p_Text(Infos.AbsenderName) ' Absendername
        Mid(z, FP24f, FL24f) = p_Text(Infos.AbsenderTelefon) ' Absendertelefon
        Mid(z, FP24g, FL24g) = p_Text(Infos.AbsenderSachbearbeiter) ' Absender Sachbearbeiter
        ' The e-mail address may use the 49 columns 208 to 256.
        Mid(z, FP24h, FL24h + FL24i) = p_Text(Infos.AbsenderEMail) ' Absender E-mail
        ' The row count includes header and trailer and is written into columns 46 to 58.
        Mid(z, FP15, FL15) = p_Zahl(SIA451Zeilen.Length, FL15) ' Zeilenzahl
        SIA451Zeilen(1) = z

        Infos = Nothing

        '---------------------------------------------------------------------------
        ' Array sortieren
        '---------------------------------------------------------------------------
        Dim sortString() As String
        ReDim sortString(SIA451ZeilenAnz - 1)

        For i As Integer = 0 To SIA451ZeilenAnz - 1
            Dim zeile As String = SIA451Zeilen(i)

            ' U rows get only their letter, 14 spaces and the row index, so they stay in insertion
            ' order. A U copy written right after its X row keeps that order among the U rows.
            Select Case Mid(zeile, FP1, FL1)
                Case "U"
                    sortString(i) = Mid(zeile, FP1, FL1) & Space(FP4) & p_Index(i)
                Case Else
                    ' Key: letter, chapter (columns 2 to 4), position (8 to 13), row type (42),
                    ' variable (14 and 15), row number (16 and 17), then the optional eight-digit
                    ' Index suffix. A G3 row of chapter 1, position 100, variable 2, row 1 gets
                    ' "G00100010030201". Rows of one position therefore group by row type, then
                    ' variable, then row number.
                    sortString(i) = Mid(zeile, FP1, FL1) & Mid(zeile, FP2, FL2a) & Mid(zeile, FP3, FL3) & Mid(zeile, FP11, FL11) & Mid(zeile, FP4, FL4) & Mid(zeile, FP5, FL5)
                    If (SIA451GldIndex(i) > 0) Then sortString(i) &= p_Index(SIA451GldIndex(i))
            End Select
            ' Rows are trimmed after their key is built; the import pads them back to 256 columns
            ' before reading fields.
            SIA451Zeilen(i) = SIA451Zeilen(i).TrimEnd
        Next i

        ' Array.Sort reorders the rows together with their keys. It is not a stable sort, so rows
        ' with equal keys and no Index suffix may change order.
        Array.Sort(sortString, SIA451Zeilen)

        ' Datensatz + vbCrlf zurückgeben
        Dim sAll As String = Join(SIA451Zeilen, vbCrLf)
        Export_SIA451String = sAll & vbCrLf
    End Function

    ''' <summary>
    ''' Places the two 30-character parts produced by Text_60_nach_2x30 at columns 93 and 138. A
    ''' Nothing part leaves its field blank.
    ''' </summary>
    Private Sub p_Set_Text2x30(ByRef Zeile As String, Text60 As String)
        Dim strText30_1 As String = Nothing
        Dim strText30_2 As String = Nothing
        Text_60_nach_2x30(Text60, strText30_1, strText30_2)
        Mid(Zeile, FP23, FL23) = p_Text(strText30_1)
        Mid(Zeile, FP24e, FL24e) = p_Text(strText30_2)
    End Sub

    '=======================================================================================================================
    '= Import                                                                                                              =
    '=======================================================================================================================
    Public Function Import_Initialize(ByVal SIA451String As String) As Boolean    ' SIA451ZeilenAnz und SIA451Zeilen() werden gefüllt
        ' ***********************************************************************************************************************
        ' * Vorhandene Austauschdaten einlesen, prüfen und sortieren. Dabei werden die Bereichsgrenzen festgelegt:             *
        ' *                                                                                                                     *
        ' * SIA451zi_Bvon/Bbis = Gliederungsbereich                                                                             *
        ' * SIA451zi_Cvon/Cbis = Konditionenbereich                                                                             *
        ' * SIA451zi_Dvon/Dbis = Bildlegendenbereich                                                                            *
        ' * SIA451zi_Evon/Ebis = Zusatzdokumentenlegendenbereich                                                                *
        ' * SIA451zi_Gvon/Gbis = Positionsbereich                                                                               *
        ' * SIA451zi_Pvon/Pbis = Produktangaben                                                                                 *
        ' * SIA451zi_Uvon/Ubis = Universalschlüsselbereich                                                                      *
        ' * SIA451zi_Xvon/Xbis = Bilderbereich                                                                                  *
        ' ***********************************************************************************************************************

        SIA451Zeilen = Nothing
        SIA451ZeilenAnz = 0
        ' The error code and text are preset and cleared only after all checks pass, so every
        ' early return of False leaves "Kein SIA451-Protokoll" behind.
        mLetzterFehler = 1
        mLetzterFehlertext = Txt("Kein SIA451-Protokoll")
        If String.IsNullOrEmpty(SIA451String) Then
            Return False
        End If

        ' Entfernen des letzten CRLF, das in der Datei immer folgt
        If SIA451String.EndsWith(vbCrLf) Then SIA451String = SIA451String.Substring(0, SIA451String.Length - vbCrLf.Length)

        ' Rows must be CRLF-separated. Text with bare LF line ends stays one row and fails the
        ' size check below.
        SIA451Zeilen = Split(SIA451String, vbCrLf)
        SIA451ZeilenAnz = SIA451Zeilen.Length

        ' Header and trailer are both required, so fewer than two rows are rejected.
        If SIA451ZeilenAnz < 2 Then
            ' Die Datei ist zu klein. Es fehlen Kopf- oder Schlusszeile
            Return False
        End If

        ' The entries 1 + i make the sort keys unique and keep rows with equal keys in file order.
        ReDim Preserve SIA451GldIndex(SIA451ZeilenAnz - 1)
        For i As Integer = 0 To SIA451ZeilenAnz - 1
            SIA451GldIndex(i) = 1 + i
        Next i

        ' Integritäts-Überprüfung
        ' ---------------------------------------------------------------------------
        Dim strKY As String
        Dim strKZ As String

        ' Padding lets Mid read fixed columns from rows that were trimmed when written.
        strKY = SIA451Zeilen(0).PadRight(256)
        strKZ = SIA451Zeilen(SIA451ZeilenAnz - 1).PadRight(256)
        ' The first raw row must be an A header with the expected interface version, and the last
        ' raw row must be a Z trailer. strKY and strKZ are taken before sorting and supply the
        ' document fields below.
        If Mid(strKY, FP1, FL1) <> "A" Then ' Nicht die erwartete Kopfzeile
            Return False
        ElseIf Mid(strKY, FP3, FL3) <> Schnittstellenversion Then
            Return False
        ElseIf Mid(strKZ, FP1, FL1) <> "Z" Then ' Nicht die erwartete Schlusszeile
            Return False
        End If

        ' Zeilen sortieren und Bereiche bestimmen
        p_ImportSIA451String_Sortieren(p_TextTrimedOrNothing(Mid(strKY, FP24f, FL24f)))

        ' Vorhandensein der Gliederungen feststellen
        Vorh_OGL = False
        ' The presence flags are recomputed on every load.
        Vorh_NGL = False
        Vorh_RGL = False
        Vorh_KAG = False
        Vorh_EGL = False
        Vorh_AV = False
        Vorh_ET = False

        ' Rows 0 and n-1 are skipped, because after the sort they hold the A header and the Z
        ' trailer.
        For i As Integer = 1 To SIA451ZeilenAnz - 2
            Dim Zeile As String = SIA451Zeilen(i).PadRight(256)
            Dim iart As String = Mid(Zeile, FP1, FL1) & Mid(Zeile, FP11, FL11)
            Select Case iart
                ' In G4 and C5 rows a lone "*" is a placeholder and does not count as a code; G6
                ' rows count any non-blank code. Each flag is tested only until it turns True.
                Case "G4", "C5"
                    If Not Vorh_OGL Then
                        Dim ct As String = p_TextTrimedOrNothing(Mid(Zeile, FP6, FL6))
                        Vorh_OGL = Not String.IsNullOrEmpty(ct) AndAlso ct <> "*"
                    End If
                    If Not Vorh_NGL Then
                        Dim ct As String = p_TextTrimedOrNothing(Mid(Zeile, FP24f, FL24f_16))
                        Vorh_NGL = Not String.IsNullOrEmpty(ct) AndAlso ct <> "*"
                    End If
                    If Not Vorh_RGL Then
                        Dim ct As String = p_TextTrimedOrNothing(Mid(Zeile, FP24g, FL24g_16))
                        Vorh_RGL = Not String.IsNullOrEmpty(ct) AndAlso ct <> "*"
                    End If
                    If Not Vorh_KAG Then
                        Dim ct As String = p_TextTrimedOrNothing(Mid(Zeile, FP21, FL21))
                        Vorh_KAG = Not String.IsNullOrEmpty(ct) AndAlso ct <> "*"
                    End If
                    If Not Vorh_EGL Then
                        Dim ct As String = p_TextTrimedOrNothing(Mid(Zeile, FP22, FL22))
                        Vorh_EGL = Not String.IsNullOrEmpty(ct) AndAlso ct <> "*"
                    End If
                    If Not Vorh_AV Then
                        Dim ct As String = p_TextTrimedOrNothing(Mid(Zeile, FP8, FL8))
                        Vorh_AV = Not String.IsNullOrEmpty(ct) AndAlso ct <> "*"
                    End If
                    If Not Vorh_ET Then
                        Dim ct As String = p_TextTrimedOrNothing(Mid(Zeile, FP24b, FL24b))
                        Vorh_ET = Not String.IsNullOrEmpty(ct) AndAlso ct <> "*"
                    End If
                Case "G6"
                    ' Teilmengen und Detailmengen
                    If Not Vorh_OGL Then
                        Dim ct As String = p_TextTrimedOrNothing(Mid(Zeile, FP6, FL6))
                        Vorh_OGL = Not String.IsNullOrEmpty(ct)
                    End If
                    If Not Vorh_NGL Then
                        Dim ct As String = p_TextTrimedOrNothing(Mid(Zeile, FP24f, FL24f_16))
                        Vorh_NGL = Not String.IsNullOrEmpty(ct)
                    End If
                    If Not Vorh_RGL Then
                        Dim ct As String = p_TextTrimedOrNothing(Mid(Zeile, FP24g, FL24g_16))
                        Vorh_RGL = Not String.IsNullOrEmpty(ct)
                    End If
                    If Not Vorh_KAG Then
                        Dim ct As String = p_TextTrimedOrNothing(Mid(Zeile, FP21, FL21))
                        Vorh_KAG = Not String.IsNullOrEmpty(ct)
                    End If
                    If Not Vorh_EGL Then
                        Dim ct As String = p_TextTrimedOrNothing(Mid(Zeile, FP22, FL22))
                        Vorh_EGL = Not String.IsNullOrEmpty(ct)
                    End If
                    If Not Vorh_AV Then
                        Dim ct As String = p_TextTrimedOrNothing(Mid(Zeile, FP8, FL8))
                        Vorh_AV = Not String.IsNullOrEmpty(ct)
                    End If
                    If Not Vorh_ET Then
                        Dim ct As String = p_TextTrimedOrNothing(Mid(Zeile, FP24b, FL24b))
                        Vorh_ET = Not String.IsNullOrEmpty(ct)
                    End If
            End Select
        Next i

        ' Dokumentinformationen aus Kopf- und Schlusszeile übernehmen
        ' ---------------------------------------------------------------------------
        mLetzterFehler = 0
        ' From here the load counts as successful.
        mLetzterFehlertext = ""
        ' Reads the same columns that Export_SIA451String writes. Blank text fields become Nothing
        ' and blank numbers 0.
        With Info
            .DokumentBezugsdatum = p_Datum(Mid(strKY, FP2, FL2))
            .Bauherr = p_TextTrimedOrNothing(Mid(strKY, FP6, FL19))
            .DokumentUrheber = p_TextTrimedOrNothing(Mid(strKY, FP8, FL19))
            .Sprachcode = p_Zahl(Mid(strKY, FP11, FL11))
            .StellungZurVorversion = p_TextTrimedOrNothing(Mid(strKY, FP12, FL12))
            .DokumentTyp = p_TextTrimedOrNothing(Mid(strKY, FP13, FL13))
            .DokumentStatus = p_TextTrimedOrNothing(Mid(strKY, FP14, FL14))
            .VergabeeinheitCode = p_TextTrimedOrNothing(Mid(strKY, FP15, FL15))
            .Hilfsnummerierung = p_Zahl(Mid(strKY, FP16, 4))
            .DokumentVersion = p_Zahl(Mid(strKY, FP20, FL20))
            .ProjektIdentifikation = p_TextTrimedOrNothing(Mid(strKY, FP21, FL21 + FL22))
            .ProjektBezeichnung = p_TextTrimedOrNothing(Mid(strKY, FP23, FL23))
            .DokumentIdentifikation = p_TextTrimedOrNothing(Mid(strKY, FP24a, 15))
            .VergabeeinheitBezeichnung = p_TextTrimedOrNothing(Mid(strKY, FP24e, FL24e))
            .SWHerstellerName = p_TextTrimedOrNothing(Mid(strKY, FP24f, FL24f))
            .SWHerstellerTelefon = p_TextTrimedOrNothing(Mid(strKY, FP24g, FL24g))
            .ProgrammVersion = p_TextTrimedOrNothing(Mid(strKY, FP24h, FL24h))
            .ProgrammExtraInfo = p_TextTrimedOrNothing(Mid(strKY, FP24i, FL24i))
            .ExportDatum = p_Datum(Mid(strKZ, FP2, FL2))
            .DokumentErstellungsdatum = p_Datum(Mid(strKZ, FP3, FL3))
            .AbsenderIdentifikation = p_TextTrimedOrNothing(Mid(strKZ, FP6, FL19))
            .BezugsdokumentUrheber = p_TextTrimedOrNothing(Mid(strKZ, FP8, FL19))
            ' Kept as text; Export_SIA451String converts it back with Val.
            .BezugsdokumentVersion = p_TextTrimedOrNothing(Mid(strKZ, FP20, FL20))
            .BezugsdokumentIdentifikation = p_TextTrimedOrNothing(Mid(strKZ, FP24a, 15))
            .AbsenderName = p_TextTrimedOrNothing(Mid(strKZ, FP24e, FL24e))
            .AbsenderTelefon = p_TextTrimedOrNothing(Mid(strKZ, FP24f, FL24f))
            .AbsenderSachbearbeiter = p_TextTrimedOrNothing(Mid(strKZ, FP24g, FL24g))
            .AbsenderEMail = p_TextTrimedOrNothing(Mid(strKZ, FP24h, FL24h + FL24i))
        End With

        mLANLAVIKSpr = Info.Sprachcode
        ' A language code outside 1 to 3 falls back to 1, which also selects the first pair of
        ' search titles.
        If mLANLAVIKSpr < 1 Or mLANLAVIKSpr > 3 Then mLANLAVIKSpr = 1
        Select Case mLANLAVIKSpr
            Case 1
                mSuchtitelSpezifikation = "Spezifikation"
                mSuchtitelUebrige = "Uebrige"
            Case 2
                mSuchtitelSpezifikation = "Spécification"
                mSuchtitelUebrige = "Divers"
            Case 3
                mSuchtitelSpezifikation = "Specifiche"
                mSuchtitelUebrige = "Diversi"
        End Select

        ' Ab hier die hierarchischen Lookup-Pointer initialisieren
        KapNrAktuell = -1
        ' -1 on every level makes the next Import_Kapitel, Import_Position, Import_Variable,
        ' Import_VBGliederung, Import_Teilmenge and Import_Kondition start at the beginning of
        ' their range.
        PosNrAktuell = -1
        VarNrAktuell = -1
        GldNrAktuell = -1
        KondStufeAktuell = -1

        Return True
    End Function

    ''' <summary>
    ''' Sortiert die mit Import_Initialize(SIA451String) eingelesenen Zeilen und bestimmt die Grenzen der einzelnen
    ''' Bereiche. Die Konditionen werden zusätzlich nach ihrer Stufe sortiert.
    ''' </summary>
    ''' <param name="SWHaus">Name des Softwareherstellers aus der Kopfzeile</param>
    ''' <remarks>Das Array mit den Zeilen SIA451Zeilen wird neu sortiert</remarks>
    Private Sub p_ImportSIA451String_Sortieren(ByVal SWHaus As String)
        ' Globale Sortierung zuerst, dann die Bereichsgrenzen bestimmen
        ' ---------------------------------------------------------------------------
        p_ImportSIA451String_SortierenX()

        ' Each call finds the contiguous run of rows that start with the letter. The global sort
        ' just above makes each letter's rows contiguous.
        p_ImportSIA451String_SortierenBereich("B", SIA451zi_Bvon, SIA451zi_Bbis)
        p_ImportSIA451String_SortierenBereich("C", SIA451zi_Cvon, SIA451zi_Cbis)
        p_ImportSIA451String_SortierenBereich("D", SIA451zi_Dvon, SIA451zi_Dbis)
        p_ImportSIA451String_SortierenBereich("E", SIA451zi_Evon, SIA451zi_Ebis)
        p_ImportSIA451String_SortierenBereich("G", SIA451zi_Gvon, SIA451zi_Gbis)
        p_ImportSIA451String_SortierenBereich("P", SIA451zi_Pvon, SIA451zi_Pbis)
        p_ImportSIA451String_SortierenBereich("U", SIA451zi_Uvon, SIA451zi_Ubis)
        p_ImportSIA451String_SortierenBereich("X", SIA451zi_Xvon, SIA451zi_Xbis)

        ' Sortierung der Konditionen nach der Stufe
        ' ---------------------------------------------------------------------------
        If (SIA451zi_Cvon > 0) And (SIA451zi_Cvon < SIA451zi_Cbis) Then
            ' Sortierungsstring rekonstruieren
            Dim sortString() As String
            ' Condition rows are resorted by level only when the C block has at least two rows.
            ' The key array spans all rows, but only the C range gets keys, and the ranged
            ' Array.Sort touches only that range.
            ReDim sortString(SIA451ZeilenAnz - 1)

            Dim LetzterSchlüssel As String = ""
            For i As Integer = SIA451zi_Cvon To SIA451zi_Cbis
                Dim SIA451Zeile As String = SIA451Zeilen(i).PadRight(256)
                Dim zartP As String = Mid(SIA451Zeile, FP11, FL11)
                Dim stufe As String = Mid(SIA451Zeile, FP2c, FL2c)
                Dim konditionsid As String = Mid(SIA451Zeile, FP2, FL2a)
                Select Case zartP
                    ' The total row gets an empty key and stays first.
                    Case "0"
                        sortString(i) = ""
                    Case "1"
                        ' Key for a condition: level, ID, row type and row index. For example,
                        ' level "02" and ID "005" give "020051" plus eight digits, so conditions
                        ' order by level, then by ID.
                        sortString(i) = stufe & konditionsid & zartP & p_Index(i)
                        LetzterSchlüssel = stufe
                    Case "5"
                        ' A C5 row takes the level of the C1 row just before it. The global sort
                        ' placed it after the C1 row of the same ID, so it stays attached to that
                        ' condition.
                        sortString(i) = LetzterSchlüssel & konditionsid & zartP & p_Index(i)
                End Select
            Next i
            Array.Sort(sortString, SIA451Zeilen, SIA451zi_Cvon, SIA451zi_Cbis - SIA451zi_Cvon + 1)
        End If
    End Sub
    ''' <summary>
    ''' Finds the first row, from row 1 on, that starts with Bereich, and the last row of the run
    ''' that follows. Both outputs stay 0 when there is no such row; bis also stays 0 when the run
    ''' reaches the last row.
    ''' </summary>
    Private Sub p_ImportSIA451String_SortierenBereich(ByVal Bereich As String, ByRef von As Integer, ByRef bis As Integer)
        von = 0
        bis = 0

        For i As Integer = 1 To SIA451ZeilenAnz - 1
            If SIA451Zeilen(i).StartsWith(Bereich) Then
                von = i
                For j As Integer = i + 1 To SIA451ZeilenAnz - 1
                    If Not SIA451Zeilen(j).StartsWith(Bereich) Then
                        bis = j - 1
                        Exit Sub
                    End If
                Next j
                Exit Sub
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Rebuilds the same keys as Export_SIA451String. During import the suffix is the row number
    ''' plus one from Import_Initialize, so rows that share a key keep their file order.
    ''' </summary>
    Private Sub p_ImportSIA451String_SortierenX()
        ' Sortierungsstring rekonstruieren
        Dim sortString() As String
        ReDim sortString(SIA451ZeilenAnz - 1)
        For i As Integer = 0 To SIA451ZeilenAnz - 1
            Dim SIA451Zeile As String = SIA451Zeilen(i)
            Select Case Mid(SIA451Zeile, FP1, FL1)
                Case "U"
                    sortString(i) = Mid(SIA451Zeile, FP1, FL1) & Space(FP4) & p_Index(i)
                Case Else
                    sortString(i) = Mid(SIA451Zeile, FP1, FL1) & Mid(SIA451Zeile, FP2, FL2a) & Mid(SIA451Zeile, FP3, FL3) & Mid(SIA451Zeile, FP11, FL11) & Mid(SIA451Zeile, FP4, FL4) & Mid(SIA451Zeile, FP5, FL5)
                    If (SIA451GldIndex(i) > 0) Then sortString(i) &= p_Index(SIA451GldIndex(i))
            End Select
        Next i

        ' Das Array effektiv sortieren
        Array.Sort(sortString, SIA451Zeilen)
    End Sub

    ''' <summary>
    ''' Liest die eCodes (lange Codes) der KAG- und EGL-Positionen aus dem Gliederungsbereich B, damit die
    ''' kurzen Codes beim Import durch die eCodes ersetzt werden können.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Import_Initialize_KAG_und_EGL()
        ' Must run after Import_Initialize, because it scans the B range found there. A first pass
        ' counts the B1 and B3 rows and notes whether any of them carries an eCode; a second pass
        ' fills the tables.
        KAGeCodeVorh = False
        EGLeCodeVorh = False
        KAGeCodeAnz = 0
        EGLeCodeAnz = 0
        ' Wieviele KAG-Einträge und EGL-Einträge?
        For i As Integer = SIA451zi_Bvon To SIA451zi_Bbis
            ' Only the row type in column 42 is checked, not the structure code in columns 2 to 4.
            ' Mid returns an empty string for a trimmed row shorter than column 208, and
            ' IsNullOrWhiteSpace treats that as blank.
            Select Case Mid(SIA451Zeilen(i), FP11, FL11)
                Case "1" ' KAG-Einträge
                    KAGeCodeAnz += 1
                    If (Not KAGeCodeVorh) AndAlso (Not String.IsNullOrWhiteSpace(Mid(SIA451Zeilen(i), FP24h, FL24h_16))) Then
                        KAGeCodeVorh = True
                    End If
                Case "3" ' EGL-Einträge
                    EGLeCodeAnz += 1
                    If (Not EGLeCodeVorh) AndAlso (Not String.IsNullOrWhiteSpace(Mid(SIA451Zeilen(i), FP24h, FL24h_16))) Then
                        EGLeCodeVorh = True
                    End If
            End Select
        Next i
        ' Once any eCode exists, the tables take every B1 row in B-range order, each with its
        ' short code from columns 82 to 86.
        If KAGeCodeVorh Then
            ReDim Preserve KAGeCodeLang(KAGeCodeAnz - 1)
            ReDim Preserve KAGeCodeKurz(KAGeCodeAnz - 1)
            Dim n As Integer = 0
            For i As Integer = SIA451zi_Bvon To SIA451zi_Bbis
                If Mid(SIA451Zeilen(i), FP11, FL11) = "1" Then
                    KAGeCodeLang(n) = Mid(SIA451Zeilen(i), FP24h, FL24h_16).TrimEnd
                    KAGeCodeKurz(n) = Mid(SIA451Zeilen(i), FP21, FL21).TrimEnd
                    n += 1
                End If
            Next i
        End If
        If EGLeCodeVorh Then
            ReDim Preserve EGLeCodeLang(EGLeCodeAnz - 1)
            ReDim Preserve EGLeCodeKurz(EGLeCodeAnz - 1)
            Dim n As Integer = 0
            For i As Integer = SIA451zi_Bvon To SIA451zi_Bbis
                If Mid(SIA451Zeilen(i), FP11, FL11) = "3" Then
                    EGLeCodeLang(n) = Mid(SIA451Zeilen(i), FP24h, FL24h_16).TrimEnd
                    EGLeCodeKurz(n) = Mid(SIA451Zeilen(i), FP22, FL22).TrimEnd
                    n += 1
                End If
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Case-insensitive linear lookup of a short code. Without a table, for a blank code, or when
    ''' nothing matches, the code comes back unchanged.
    ''' </summary>
    Private Function p_KAG_eCode(ByVal Code As String) As String
        If KAGeCodeVorh AndAlso
           (Not String.IsNullOrWhiteSpace(Code)) Then
            For i As Integer = 0 To KAGeCodeAnz - 1
                If String.Compare(KAGeCodeKurz(i), Code, True) = 0 Then
                    Return KAGeCodeLang(i)
                End If
            Next i
        End If
        Return Code
    End Function
    ''' <summary>
    ''' Same lookup for EGL codes, using the B3 table.
    ''' </summary>
    Private Function p_EGL_eCode(ByVal Code As String) As String
        If EGLeCodeVorh AndAlso
           (Not String.IsNullOrWhiteSpace(Code)) Then
            For i As Integer = 0 To EGLeCodeAnz - 1
                If String.Compare(EGLeCodeKurz(i), Code, True) = 0 Then
                    Return EGLeCodeLang(i)
                End If
            Next i
        End If
        Return Code
    End Function

    ''' <summary>
    ''' Returns the next G1 chapter that is either a reserve chapter or known to mSME, and sets the
    ''' chapter range for Import_Position. Other chapters are passed over. Returns False at the end
    ''' of the rows or on any exception.
    ''' </summary>
    Public Function Import_Kapitel(ByRef KapNr As Integer,
                                   ByRef VersJahr As Integer,
                                   ByRef Text As String) As Boolean
        mLetzterFehler = 0

        ' The first call after Import_Initialize starts at row 1; later calls continue after the
        ' previous chapter's last row.
        If KapNrAktuell = -1 Then
            ' Am Anfang (KapNr noch unbekannt)
            SIA451zi = 1
        Else
            ' Weitere Suchvorgänge
            SIA451zi = SIA451zi_KapBis + 1
        End If

        Try
            Dim Kap As String
            Kap = "G"
            Dim Pos As String
            Pos = "1"
            Do While True
                If SIA451zi >= SIA451ZeilenAnz Then
                    ' Keine weiteren Kapiteleinträge in der SIA451-Datei mehr vorhanden
                    Exit Do
                ElseIf Mid(SIA451Zeilen(SIA451zi), FP1, FL1) = Kap Then
                    ' Row type 1 in column 42 marks a chapter row.
                    If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Pos Then
                        Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
                        ' Kapitelnummer
                        KapNr = p_Zahl(Mid(aktuelleZeile, FP2, FL2a))
                        ' Kapitelversion
                        VersJahr = 2000 + p_Zahl(Mid(aktuelleZeile, FP2c, FL2c))
                        ' A stored year 17 becomes 2017, while 95 becomes 2095 and then 1995.
                        If VersJahr >= 2089 Then VersJahr -= 100

                        ' Test ob in DB vorhanden, ansonsten weiter suchen
                        '-------------------------------------------------
                        Dim ReserveKapitel As Boolean = IstReserveposition(KapNr, 0)
                        If ReserveKapitel Then
                            Text = p_Get_Text60_2x30(aktuelleZeile)
                            VersJahr = 0
                        Else
                            Text = Nothing
                        End If
                        ' A chapter that is neither a reserve chapter nor known to mSME is
                        ' skipped, and the scan continues with the next row.
                        If ReserveKapitel OrElse mSME.KapitelVorhanden(KapNr) Then
                            KapNrAktuell = KapNr
                            KapVersAktuell = VersJahr
                            KapSprAktuell = Info.Sprachcode
                            ' -1 makes the next Import_Position start right after this chapter
                            ' row.
                            PosNrAktuell = -1

                            ' Zeile des Kapitels
                            SIA451zi_Kap = SIA451zi

                            ' Bereichsgrenze bestimmen
                            Dim SIA451KapNrTestWert As String = Mid(aktuelleZeile, FP2, FL2a)
                            ' The field itself is the loop variable. The loop stops on the first
                            ' row that is not a G row of this chapter, or ends at SIA451ZeilenAnz.
                            ' The decrement below turns either case into the chapter's last row.
                            For SIA451zi_KapBis = SIA451zi + 1 To SIA451ZeilenAnz - 1
                                If (Mid(SIA451Zeilen(SIA451zi_KapBis), FP1, FL1) = Kap) AndAlso (Mid(SIA451Zeilen(SIA451zi_KapBis), FP2, FL2a) = SIA451KapNrTestWert) Then
                                    ' Zu diesem Kapitel gehörend
                                Else
                                    ' Zeile gehört nicht zum Kapitel mehr
                                    Exit For
                                End If
                            Next SIA451zi_KapBis
                            SIA451zi_KapBis -= 1

                            Return True
                        End If
                    End If
                End If

                ' Suchen wird fortgesetzt
                SIA451zi += 1
            Loop
        Catch
        End Try

        ' Also reached when the loop runs out of rows, and after an exception.
        Return False
    End Function

    Public Function Import_Position(ByRef PosNr As Integer, ByRef Suchtitel As String, ByRef ECO As String) As Boolean
        mLetzterFehler = 0

        ' The first call per chapter starts after the chapter row; later calls continue after the
        ' previous position's last row.
        If PosNrAktuell = -1 Then
            ' Am Anfang (PosNr noch unbekannt)
            SIA451zi = SIA451zi_Kap + 1
        Else
            ' Weitere Suchvorgänge
            SIA451zi = SIA451zi_PosBis + 1
        End If

        Try
            Dim Pos As String
            Pos = "2"

            Do While True
                If SIA451zi > SIA451zi_KapBis Then
                    ' Keine weiteren Positionen im Kapitel mehr vorhanden
                    Exit Do
                ElseIf Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Pos Then
                    Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
                    PosNr = p_Zahl(Mid(aktuelleZeile, FP3, FL3))
                    Suchtitel = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP23, FL23))
                    ECO = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP12, FL12))

                    ' For a non-reserve position, the file's title survives only when mSME's title
                    ' is one of the two language-specific special titles and the file gives a
                    ' different text. Otherwise it becomes Nothing. Reserve positions keep the
                    ' file's title.
                    If Not String.IsNullOrEmpty(Suchtitel) AndAlso Not IstReserveposition(KapNrAktuell, PosNr) Then
                        Dim t As String = mSME.Suchtitel(KapNrAktuell, PosNr)
                        If t = mSuchtitelSpezifikation OrElse t = mSuchtitelUebrige Then
                            ' Beide Titel gelten als Spezialfälle
                            If Suchtitel = t Then Suchtitel = Nothing
                        Else
                            Suchtitel = Nothing
                        End If
                    End If

                    PosNrAktuell = PosNr
                    VarNrAktuell = -1

                    ' Resets the partial-quantity and structure readers, so they start at this
                    ' position's first row.
                    GldNrAktuell = -1

                    ' Zeile der Position
                    SIA451zi_Pos = SIA451zi

                    ' Bereichsgrenze bestimmen
                    Dim SIA451PosNrTestWert As String = Mid(aktuelleZeile, FP3, FL3)
                    ' The position range ends at the first row whose position digits differ, or at
                    ' the chapter's end.
                    For SIA451zi_PosBis = SIA451zi + 1 To SIA451zi_KapBis
                        If Mid(SIA451Zeilen(SIA451zi_PosBis), FP3, FL3) = SIA451PosNrTestWert Then
                            ' Zu dieser Position gehörend
                        Else
                            ' Zeile gehört nicht mehr zur Position
                            Exit For
                        End If
                    Next SIA451zi_PosBis
                    SIA451zi_PosBis -= 1

                    Return True
                End If

                ' Suchen wird fortgesetzt
                SIA451zi += 1
            Loop
        Catch
        End Try

        Return False
    End Function

    Public Function Import_Variable(ByRef VarNr As Integer, ByRef TextML As String,
                                    ByRef EinfügepunktUnternehmertext As Integer,
                                    ByRef Alternativgruppe As Integer, ByRef Alternativvariablenauswahl As Boolean, ByRef ECO As String) As Boolean
        mLetzterFehler = 0

        ' The first call per position starts after the position row. Later calls start one row
        ' after the previous variable's first row, and the number test below skips the remaining
        ' rows of that variable.
        If VarNrAktuell = -1 Then
            ' Am Anfang (VarNr noch unbekannt)
            SIA451zi = SIA451zi_Pos + 1
        Else
            ' Weitere Suchvorgänge
            SIA451zi += 1
        End If

        Try
            Dim Var As String
            Var = "3"

            Do While True
                ' Returns False at the end of the position without touching the ByRef outputs.
                If SIA451zi > SIA451zi_PosBis Then
                    Return False
                ElseIf Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Var Then
                    Dim _VarNr As Integer = p_Zahl(Mid(SIA451Zeilen(SIA451zi), FP4, FL4))
                    ' Only a higher variable number starts a new variable, so continuation rows
                    ' and repeated numbers are passed over.
                    If _VarNr > VarNrAktuell Then
                        VarNrAktuell = _VarNr

                        '-----------------------------------------------------------------
                        ' Variable einlesen
                        '-----------------------------------------------------------------
                        Dim TextZeilen() As String = Nothing
                        EinfügepunktUnternehmertext = 0
                        Dim _Alternativgruppe As String = Nothing
                        Alternativvariablenauswahl = False

                        p_ImportVariable(TextZeilen,
                                         EinfügepunktUnternehmertext,
                                         _Alternativgruppe, Alternativvariablenauswahl, ECO)

                        VarNr = VarNrAktuell

                        If (TextZeilen IsNot Nothing) Then
                            ' Joins with LF, the separator that Export_Variable splits on.
                            TextML = Join(TextZeilen, vbLf)
                        Else
                            TextML = Nothing
                        End If

                        ' A letter A to Z maps to 1 to 26, since Asc("A") is 65; anything else
                        ' gives 0.
                        If (_Alternativgruppe >= "A") And (_Alternativgruppe <= "Z") Then
                            Alternativgruppe = Asc(_Alternativgruppe) - 64
                        Else
                            Alternativgruppe = 0
                        End If

                        Return True
                    End If
                End If

                ' Suchen wird fortgesetzt
                SIA451zi += 1
            Loop
        Catch
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Collects the text rows of the current variable and undoes the export's shift and
    ''' indentation. The row and column of the variable's insertion point come from mSME. They are 1
    ''' and 1 for reserve positions, or when mSME reports none.
    ''' </summary>
    Private Function p_ImportVariable(ByRef Texte() As String,
                                      ByRef EinfügepunktUnternehmertext As Integer,
                                      ByRef Alternativgruppe As String, ByRef Alternativvariablenauswahl As Boolean, ByRef ECO As String) As Boolean
        Dim cursorPosVariableZeileNr As Integer
        Dim cursorPosVariableSpalteNr As Integer

        '-----------------------------------------------------------------
        '  Code Variable
        '-----------------------------------------------------------------
        Dim Var As String
        Var = "3"

        '-----------------------------------------------------------------
        '  Zeilen sammeln und Einfügepunkt suchen
        '-----------------------------------------------------------------
        If IstReserveposition(KapNrAktuell, PosNrAktuell) Then
            ' Bei einer Reserveposition steht der Einfügepunkt am Anfang
            cursorPosVariableZeileNr = 1
            cursorPosVariableSpalteNr = 1
        Else
            If Not mSME.Einfügepunkt(KapNrAktuell, PosNrAktuell, VarNrAktuell, cursorPosVariableZeileNr, cursorPosVariableSpalteNr) Then
                cursorPosVariableZeileNr = 1
                cursorPosVariableSpalteNr = 1
            End If
        End If

        ' Reads from the variable's first row and stops at the first row that is not a G3 row with
        ' the same variable number.
        For Zeile As Integer = SIA451zi To SIA451zi_PosBis
            ' Nur Zeilen dieser Variable
            If Mid(SIA451Zeilen(Zeile), FP11, FL11) <> Var OrElse p_Zahl(Mid(SIA451Zeilen(Zeile), FP4, FL4)) <> VarNrAktuell Then
                Exit For
            End If
            Dim _ZeiNr As Integer = p_Zahl(Mid(SIA451Zeilen(Zeile), FP5, FL5))
            Dim aktuelleZeile As String = SIA451Zeilen(Zeile).PadRight(256)
            ' Gültige Variablenzeile gefunden
            Dim _Text As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP23, FL23))
            Dim _EinfügepunktUText As Integer = p_Zahl(Mid(aktuelleZeile, FP24d, FL24d))

            ' Array bei Bedarf vergrössern
            Dim _alterText_L As Integer = 0
            If (Texte IsNot Nothing) Then _alterText_L = Texte.Length
            ' The array grows to the highest row number seen, and rows dropped on export stay
            ' Nothing. A row number 00 would index -1; the exception then ends in
            ' Import_Variable's Catch, which returns False.
            If (_ZeiNr > _alterText_L) Then
                ReDim Preserve Texte(_ZeiNr - 1)
            End If
            Texte(_ZeiNr - 1) = _Text

            ' Ist es die Position des Einfügepunktes?
            If _EinfügepunktUText > 0 Then
                ' The offset is computed from the lines read so far, which include every row up to
                ' the one carrying the point.
                EinfügepunktUnternehmertext = p_ImportVariable_EinfügepunktUnternehmertext(Texte, _ZeiNr, _EinfügepunktUText, cursorPosVariableZeileNr, cursorPosVariableSpalteNr)
            End If

            ' Only row 1 carries ECO and the "+" flag of an alternative variable.
            If (_ZeiNr = 1) Then
                ECO = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP12, FL12))
                ' Alternativvariablenauswahl steht in der ersten Zeile der Variable
                Dim Alternativvariablenauswahl_String As String
                Alternativvariablenauswahl_String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24c, FL24c))
                If Not String.IsNullOrEmpty(Alternativvariablenauswahl_String) AndAlso Alternativvariablenauswahl_String = "+" Then
                    Alternativvariablenauswahl = True
                Else
                    Alternativvariablenauswahl = False
                End If
            End If
        Next Zeile

        Dim i As Integer
        ' Drops the lines above the insertion row, reversing the shift done by
        ' p_ExportVariable_Text_und_EPktUnternehmer: {Nothing, Nothing, "    ab"} with row 3
        ' becomes {"    ab"}.
        If cursorPosVariableZeileNr > 1 Then
            ' Zeilen vor dem Einfügepunkt entfernen
            i = cursorPosVariableZeileNr - 1
            ' An insertion row below the last text line leaves no text at all.
            If i >= Texte.Length Then
                Texte = Nothing
                Return False
            Else
                For j As Integer = 0 To Texte.Length - 1 - i
                    Texte(j) = Texte(j + i)
                Next j
                Array.Resize(Texte, Texte.Length - i)
            End If
        End If

        ' Cuts the first line at the insertion column, reversing the indentation: "    ab" with
        ' column 5 becomes "ab". A column past the end of the line gives Nothing.
        If cursorPosVariableSpalteNr > 1 AndAlso (Not String.IsNullOrEmpty(Texte(0))) Then
            If cursorPosVariableSpalteNr <= Texte(0).Length Then
                Texte(0) = Texte(0).Substring(cursorPosVariableSpalteNr - 1)
            Else
                Texte(0) = Nothing
            End If
        End If

        ' The result is always False; Import_Variable ignores it and uses the ByRef values.
        Return False
    End Function

    ''' <summary>
    ''' Reverses the offset computation in p_ExportVariable_Text_und_EPktUnternehmer. It marks the
    ''' contractor point with Chr(2) and the variable point with Chr(1), flattens the lines with LF
    ''' and returns the distance plus one. With "abc" and "de", variable point at row 1, column 1
    ''' and contractor point at row 2, column 1, the markers sit at 1 and 5, which gives 5.
    ''' </summary>
    Private Function p_ImportVariable_EinfügepunktUnternehmertext(
                        ByVal Texte() As String,
                        ByVal EZeile As Integer, ByVal ESpalte As Integer,
                        ByVal NPKeZeile As Integer, ByVal NPKeSpalte As Integer) As Integer
        Try
            '-----------------------------------------------------------------
            ' Fällt der Einfügepunkt mit dem Einfügepunkt der Variable zusammen?
            '-----------------------------------------------------------------
            If (EZeile = NPKeZeile) And (ESpalte = NPKeSpalte) Then
                Return 1
            End If

            ' A missing line array, or a row number beyond it, throws, and the Catch returns 1.
            Dim epBuf(Texte.Length - 1) As String  ' epBuf = einfügepunktBuffer
            For i As Integer = 0 To epBuf.Length - 1
                epBuf(i) = Texte(i) & Space(30)
            Next i
            Mid(epBuf(EZeile - 1), ESpalte, 1) = Chr(2)
            ' Chr(1) is written second. The case where both points are the same cell was already
            ' handled by the early return above.
            Mid(epBuf(NPKeZeile - 1), NPKeSpalte, 1) = Chr(1)

            Dim epBufText As String
            epBufText = ""
            For i As Integer = 0 To epBuf.Length - 1
                ' Each line, the last one included, is followed by LF. Only the distance between
                ' the markers matters, so the trailing LF has no effect.
                epBufText = epBufText & RTrim(epBuf(i)) & vbLf
            Next i
            Dim epbufText_NP_Pos As Integer
            epbufText_NP_Pos = InStr(epBufText, Chr(1))
            Dim epbufText_EP_Pos As Integer
            epbufText_EP_Pos = InStr(epBufText, Chr(2))
            ' A contractor point before the variable's point is clamped to 1.
            If (epbufText_EP_Pos < epbufText_NP_Pos) Then
                Return 1 ' Einfügepunkt vor dem Einfügepunkt der Variable
            End If
            Return epbufText_EP_Pos - epbufText_NP_Pos + 1
        Catch ex As Exception
        End Try
        Return 1
    End Function

    '-----------------------------------------------------------------------
    ' Lesen der Gliederungszeilen (Vorbemerkungen) einer Position
    '-----------------------------------------------------------------------

    Public Function Import_VBGliederung(ByRef OGLCode As String, ByRef PSLCode As String, ByRef NGLCode As String, ByRef RGLCode As String, ByRef KAGCode As String, ByRef EGLCode As String, ByRef AVGrCode As String, ByRef AVarCode As String, ByRef ETCode As String, ByRef ESpez As Boolean) As Boolean
        mLetzterFehler = 0

        ' GldNrAktuell and SIA451zi are shared with Import_Teilmenge. Import_Position resets
        ' GldNrAktuell to -1, and so does the end of the G4 rows here, so Import_Teilmenge then
        ' starts from the position's first row.
        If GldNrAktuell = -1 Then
            ' Am Anfang (GldNr noch unbekannt)
            SIA451zi = SIA451zi_Pos + 1
            GldNrAktuell = 1
        Else
            ' Weitere Suchvorgänge
            SIA451zi += 1
            GldNrAktuell += 1
        End If

        Try
            Dim Pos As String
            Pos = "4"

            Do While True
                ' At the end of the position the counter returns to -1, so Import_Teilmenge, or a
                ' new pass, starts at the position's first row.
                If (SIA451zi > SIA451zi_PosBis) Then
                    GldNrAktuell = -1
                    Return False
                ElseIf (Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Pos) AndAlso p_ImportSIA451ZeileIstVorbemerkung(SIA451zi) Then
                    Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
                    OGLCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP6, FL6))
                    PSLCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP7, FL7))
                    NGLCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24f, FL24f_16))
                    RGLCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24g, FL24g_16))
                    KAGCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP21, FL21))
                    EGLCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP22, FL22))
                    ' Short KAG and EGL codes are replaced by their eCodes when
                    ' Import_Initialize_KAG_und_EGL has built a table.
                    If KAGeCodeVorh Then
                        KAGCode = p_KAG_eCode(KAGCode)
                    End If
                    If EGLeCodeVorh Then
                        EGLCode = p_EGL_eCode(EGLCode)
                    End If
                    AVGrCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP8, FL8))
                    AVarCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP9, FL9))
                    ETCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24b, FL24b))
                    ' ESpez is True only for a "*" in column 135, as written by
                    ' Export_VBGliederung.
                    ESpez = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24c, FL24c)) = "*"
                    Return True
                End If

                ' Suchen wird fortgesetzt
                SIA451zi += 1
            Loop
        Catch
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Decides whether a row is a G4 structure row to return. A comparison with "" also matches
    ''' Nothing, so a blank PSL or AVar code satisfies the "" tests below.
    ''' </summary>
    Private Function p_ImportSIA451ZeileIstVorbemerkung(ByVal SIA451ZeilenIndex As Integer) As Boolean
        Dim aktuelleZeile As String = SIA451Zeilen(SIA451ZeilenIndex).PadRight(256)
        If (Mid(aktuelleZeile, FP1, FL1) = "G") And (Mid(aktuelleZeile, FP11, FL11) = "4") Then
            Dim l_aktuelleZeile_OGL As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP6, FL6))
            Dim l_aktuelleZeile_PSL As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP7, FL7))
            Dim l_aktuelleZeile_NGL As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24f, FL24f_16))
            Dim l_aktuelleZeile_RGL As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24g, FL24g_16))
            Dim l_aktuelleZeile_KAG As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP21, FL21))
            Dim l_aktuelleZeile_EGL As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP22, FL22))
            Dim l_aktuelleZeile_AVGr As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP8, FL8))
            Dim l_aktuelleZeile_AVar As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP9, FL9))
            Dim l_aktuelleZeile_ET As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24b, FL24b))

            ' Rows without the ESpez mark are rejected when OGL, KAG, EGL and AVGr are all "*" and
            ' PSL and AVar are blank or "*". The NGL, RGL and ET codes are not examined. Rows with
            ' the mark are rejected only when their ET code is "*".
            If p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24c, FL24c)) <> "*" Then
                ' Eine Zeile, die in allen Gliederungen nur Platzhalter (*) enthält, ist keine Vorbemerkung
                If (((l_aktuelleZeile_OGL = "*") And (l_aktuelleZeile_PSL = "")) Or
                    ((l_aktuelleZeile_OGL = "*") And (l_aktuelleZeile_PSL = "*"))) AndAlso
                   (l_aktuelleZeile_KAG = "*") AndAlso
                   (l_aktuelleZeile_EGL = "*") AndAlso
                   (((l_aktuelleZeile_AVGr = "*") And (l_aktuelleZeile_AVar = "")) Or
                    ((l_aktuelleZeile_AVGr = "*") And (l_aktuelleZeile_AVar = "*"))) Then
                    Return False
                End If
            Else
                If l_aktuelleZeile_ET = "*" Then
                    Return False
                End If
            End If
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reads the first G5 row of the current position. Preis and Preisart are set only when the row
    ''' has a sign; otherwise they keep what the caller passed in.
    ''' </summary>
    Public Function Import_Leistungsposition(ByRef Mengeneinheit As String, ByRef PreisBeiTeilmengen As Boolean, ByRef Preis As Double, ByRef Preisart As String) As Boolean
        '-----------------------------------------------------------------
        ' Leistungsposition
        '-----------------------------------------------------------------
        Dim zartP As String ' Zeilenart als Puffer

        Try
            zartP = "5"
            For Zeile As Integer = SIA451zi_Pos + 1 To SIA451zi_PosBis
                If Mid(SIA451Zeilen(Zeile), FP11, FL11) = zartP Then
                    Dim aktuelleZeile As String = SIA451Zeilen(Zeile).PadRight(256)
                    Mengeneinheit = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP16, FL16))
                    ' The unit is returned only for reserve positions; other positions get
                    ' Nothing.
                    If Not IstReserveposition(KapNrAktuell, PosNrAktuell) Then
                        Mengeneinheit = Nothing
                    End If
                    Dim vz As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP18, FL18))
                    ' A blank sign column means prices sit on the partial quantities, mirroring
                    ' Export_Leistungsposition.
                    PreisBeiTeilmengen = String.IsNullOrEmpty(vz)

                    If Not PreisBeiTeilmengen Then
                        Preisart = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP17, FL17))
                        Preis = p_Zahl(Mid(aktuelleZeile, FP19, FL19), 2)
                        If vz = "-" Then Preis = -Preis
                    End If

                    Return True
                End If
            Next Zeile
        Catch
        End Try

        ' Reached when the position has no G5 row, in which case no output was touched, or after
        ' an exception.
        Return False
    End Function

    '-----------------------------------------------------------------------
    ' Teilmengen und Detailmengen (Zeilenart 6) einer Position einlesen
    '-----------------------------------------------------------------------
    Public Function Import_Teilmenge(ByVal PreisBeiTeilmengen As Boolean,
                                     ByRef Menge As Double, ByRef Mengenart As String,
                                     ByRef Preis As Double, ByRef Preisart As String,
                                     ByRef OGLCode As String, ByRef PSLCode As String, ByRef NGLCode As String, ByRef RGLCode As String,
                                     ByRef KAGCode As String, ByRef EGLCode As String, ByRef AVGrCode As String, ByRef AVarCode As String,
                                     ByRef ETCode As String, ByRef PrVB As Integer, ByRef VK As String, ByRef Laufnummer As Integer) As Boolean
        Dim zartP As String ' Zeilenart als Puffer
        mLetzterFehler = 0

        ' Shares GldNrAktuell and SIA451zi with Import_VBGliederung. After Import_Position, or
        ' after the last G4 row has been read, the scan starts at the position's first row; later
        ' calls continue one row on.
        If GldNrAktuell = -1 Then
            ' Am Anfang (GldNr noch unbekannt)
            SIA451zi = SIA451zi_Pos + 1
            GldNrAktuell = 1
        Else
            ' Weitere Suchvorgänge
            SIA451zi += 1
            GldNrAktuell += 1
        End If

        Try
            zartP = "6"
            Do While True
                If (SIA451zi > SIA451zi_PosBis) Then
                    Return False
                ElseIf Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = zartP Then
                    Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)

                    Mengenart = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP13, FL13))
                    ' "A" is the default written by export and comes back as Nothing.
                    If (Not String.IsNullOrEmpty(Mengenart)) AndAlso Mengenart = "A" Then Mengenart = Nothing
                    Dim vz As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP14, FL14))
                    ' Three decimals: "0000000002750" gives 2.75, negated when the sign column
                    ' holds "-".
                    Menge = p_Zahl(Mid(aktuelleZeile, FP15, FL15), 3)
                    If vz = "-" Then Menge = -Menge

                    ' Price fields are read only when the caller says that prices sit on the
                    ' partial quantities, as Import_Leistungsposition reports.
                    If PreisBeiTeilmengen Then
                        Preisart = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP17, FL17))
                        If (Not String.IsNullOrEmpty(Preisart)) AndAlso Preisart = "A" Then Preisart = Nothing
                        vz = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP18, FL18))
                        Preis = p_Zahl(Mid(aktuelleZeile, FP19, FL19), 2)
                        If vz = "-" Then Preis = -Preis
                    End If

                    OGLCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP6, FL6))
                    PSLCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP7, FL7))
                    NGLCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24f, FL24f_16))
                    RGLCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24g, FL24g_16))
                    KAGCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP21, FL21))
                    EGLCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP22, FL22))
                    ' Same eCode replacement as in Import_VBGliederung.
                    If KAGeCodeVorh Then
                        KAGCode = p_KAG_eCode(KAGCode)
                    End If
                    If EGLeCodeVorh Then
                        EGLCode = p_EGL_eCode(EGLCode)
                    End If
                    AVGrCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP8, FL8))
                    AVarCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP9, FL9))
                    ETCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24b, FL24b))
                    ' A blank PrVB or sequence number reads as 0.
                    PrVB = p_Zahl(Mid(aktuelleZeile, FP24a, FL24a))
                    VK = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP10, FL10))
                    Laufnummer = p_Zahl(Mid(aktuelleZeile, FP20, FL20))

                    Return True
                End If
                ' Suchen wird fortgesetzt
                SIA451zi += 1
            Loop
        Catch
        End Try

        Return False
    End Function

    '-----------------------------------------------------------------
    ' Total
    '-----------------------------------------------------------------
    Public Function Import_Total(ByRef Totalbetrag As Double, ByRef Auszahlungsbetrag As Double) As Boolean
        Dim zartP As String, zartP2c As String ' Zeilenart als Puffer
        mLetzterFehler = 0

        ' Also resets the condition reader, so the next Import_Kondition starts at row 1. The scan
        ' stops at the first C0 row and leaves SIA451zi there.
        KondStufeAktuell = -1
        For SIA451zi = 1 To SIA451ZeilenAnz - 1
            zartP = Mid(SIA451Zeilen(SIA451zi), FP1, FL1)
            zartP2c = Mid(SIA451Zeilen(SIA451zi), FP11, FL11)
            Select Case zartP
                Case "C" ' Konditionsbereich
                    Select Case zartP2c
                        Case "0" ' 0  Total
                            Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)

                            Dim sign As String
                            sign = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP14, FL14))
                            ' Fifteen digits with five decimals: "000000123450000" gives 1234.5.
                            Totalbetrag = p_Zahl(Mid(aktuelleZeile, FP15, 15), 5)
                            If sign = "-" Then Totalbetrag = -Totalbetrag

                            Return True
                    End Select
            End Select
        Next SIA451zi

        Return False
    End Function

    ''' <summary>
    ''' Returns the next C1 condition. Import_Initialize has resorted the C block by level, so
    ''' successive calls deliver the conditions in level order.
    ''' </summary>
    Public Function Import_Kondition(ByRef KonditionsID As Integer, ByRef Bezugsstufe As Integer,
                                     ByRef Konditionsart As Integer, ByRef Text As String,
                                     ByRef Berechnungsart As String, ByRef Konditionswert As Double, ByRef Zahlungsfrist As Integer,
                                     ByRef Bezugsbetrag As Double, ByRef NichtBerücksichtigt As Boolean,
                                     ByRef Nettobetrag As Double, ByRef ZahlungsValuta As Date) As Boolean
        mLetzterFehler = 0

        ' The first call after Import_Initialize or Import_Total starts at row 1; later calls
        ' continue one row after the last condition.
        If (KondStufeAktuell = -1) Then
            ' Am Anfang
            SIA451zi = 1
        Else
            ' Weitere Suchvorgänge
            SIA451zi += 1
        End If

        Try
            Dim Kap As String = "C" ' Konditionsbereich
            Dim Pos As String
            Pos = "1" ' 1  Konditionen
            Do While True
                If SIA451zi >= SIA451ZeilenAnz Then ' Keine weiteren Konditionen in der SIA451-Datei mehr vorhanden
                    Exit Do
                ElseIf Mid(SIA451Zeilen(SIA451zi), FP1, FL1) = Kap Then
                    If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Pos Then
                        Dim Stufe As Integer
                        Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)

                        KonditionsID = p_Zahl(Mid(aktuelleZeile, FP2, FL2a))
                        Stufe = p_Zahl(Mid(aktuelleZeile, FP2c, FL2c))
                        Bezugsstufe = p_Zahl(Mid(aktuelleZeile, FP5, FL5))

                        ' From here on the reader is no longer at its start, so the next call
                        ' continues from SIA451zi.
                        KondStufeAktuell = Stufe
                        Try
                            Konditionsart = p_Zahl(Mid(aktuelleZeile, FP2b, FL2b))
                        Catch
                            Konditionsart = Konditionsarten.Übrige
                        End Try
                        Dim t1 As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP23, FL23))
                        Dim t2 As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24e, FL24e))
                        ' The two text fields are rejoined with a tab, the separator that
                        ' Export_Kondition splits on.
                        Text = If(String.IsNullOrWhiteSpace(t2), t1, t1 & vbTab & t2)
                        Berechnungsart = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP13, FL13))
                        ' An empty calculation kind is treated as a percentage, matching the
                        ' export.
                        If String.IsNullOrEmpty(Berechnungsart) Then Berechnungsart = "%"
                        If Berechnungsart = "%" Then
                            ' Prozentwert mit zwei Nachkommastellen
                            Dim sign As String
                            ' Percentages use a sign in column 75 and six digits with two
                            ' decimals, so "+000770" gives 7.7.
                            sign = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP20, 1))
                            Konditionswert = p_Zahl(Mid(aktuelleZeile, FP20 + 1, FL20 - 1), 2)
                            If sign = "-" Then Konditionswert = -Konditionswert
                        Else
                            Dim sign As String
                            sign = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP18, FL18))
                            Konditionswert = p_Zahl(Mid(aktuelleZeile, FP19, FL19), 2)
                            If sign = "-" Then Konditionswert = -Konditionswert
                        End If
                        ' The payment term is read only for Skonto; otherwise it is 0.
                        If (Konditionsart = Konditionsarten.Skonto) Then
                            Zahlungsfrist = p_Zahl(Mid(aktuelleZeile, FP10, FL10))
                        Else
                            Zahlungsfrist = 0
                        End If

                        Dim sn As String
                        sn = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP17, FL17))
                        NichtBerücksichtigt = (sn = "-")

                        Dim signBezug As String
                        signBezug = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP14, FL14))
                        ' Same five-decimal layout as the total.
                        Bezugsbetrag = p_Zahl(Mid(aktuelleZeile, FP15, 15), 5)
                        If signBezug = "-" Then Bezugsbetrag = -Bezugsbetrag

                        Return True
                    End If
                End If
                ' Suchen wird fortgesetzt
                SIA451zi += 1
            Loop
        Catch
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Reads the C5 row directly after the cursor, so it must follow Import_Kondition or a previous
    ''' call of itself. Each success moves the cursor one row on. Only OGLCode and KAGCode are
    ''' assigned.
    ''' </summary>
    Public Function Import_KonditionGliederung(ByRef OGLCode As String, ByRef PSLCode As String, ByRef KAGCode As String, ByRef EGLCode As String, ByRef AVGrCode As String, ByRef AVarCode As String, ByRef ETCode As String, ByRef Kapitel As String) As Boolean
        mLetzterFehler = 0
        Dim zartP As String = "C" ' Konditionsbereich
        Dim zartP2c As String = "5" ' Konditionsgliederung

        If (Mid(SIA451Zeilen(SIA451zi + 1), FP1, FL1) <> zartP) OrElse
           (Mid(SIA451Zeilen(SIA451zi + 1), FP11, FL11) <> zartP2c) Then
            Return False
        End If
        SIA451zi += 1
        Try
            Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
            OGLCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP6, FL6))
            KAGCode = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP21, FL21))
            If KAGeCodeVorh Then
                KAGCode = p_KAG_eCode(KAGCode)
            End If
            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Finds the B0 header of structure 002 and leaves the cursor on it, so Import_Gld_OGLPos can
    ''' read the following rows. Without such a header the cursor ends one row past the B range.
    ''' </summary>
    Public Function Import_Gld_OGL(ByRef Verwalter As String, ByRef Reihenfolge As Integer) As Boolean
        mLetzterFehler = 0
        Const zartP2 As String = "0" ' Stammkopf
        Const Kap As String = "002" ' Objektgliederung

        For SIA451zi = SIA451zi_Bvon To SIA451zi_Bbis ' Gliederungsbereich B
            If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = zartP2 AndAlso
               Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) = Kap Then
                Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
                Verwalter = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP19, FL19))
                Reihenfolge = p_Zahl(Mid(aktuelleZeile, FP20, FL20))
                Return True
            End If
        Next SIA451zi

        Return False
    End Function
    ''' <summary>
    ''' Moves one row per call. Returns False at the end of the B range or at the first row that is
    ''' not a B2 row of structure 002; the cursor then stays on that row.
    ''' </summary>
    Public Function Import_Gld_OGLPos(ByRef CodeOGL As String, ByRef CodePSL As String, ByRef Text As String) As Boolean
        mLetzterFehler = 0
        SIA451zi += 1
        If SIA451zi > SIA451zi_Bbis Then
            Return False
        End If
        Const zartP2 As String = "2" ' OGL-Position
        Const Kap As String = "002" ' Objektgliederung

        If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) <> zartP2 OrElse
           Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) <> Kap Then
            Return False
        End If
        Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
        CodeOGL = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP6, FL6))
        CodePSL = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP7, FL7))
        Text = p_Get_Text60_2x30(aktuelleZeile)
        Return True
    End Function

    ''' <summary>
    ''' Same search, for the header of structure 001. The two-digit year is expanded, so 17 gives
    ''' 2017 and 95 gives 1995; a blank year gives 0.
    ''' </summary>
    Public Function Import_Gld_KAG(ByRef Verwalter As String, ByRef Standard As String, ByRef Ausgabejahr As Integer, ByRef Reihenfolge As Integer) As Boolean
        mLetzterFehler = 0
        Const zartP2 As String = "0" ' Stammkopf
        Const Kap As String = "001" ' Kostenarten

        For SIA451zi = SIA451zi_Bvon To SIA451zi_Bbis ' Gliederungsbereich B
            If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = zartP2 AndAlso
               Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) = Kap Then
                Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
                Verwalter = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP19, FL19))
                Standard = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP10, FL10))
                Dim s As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP2c, FL2c))
                If String.IsNullOrEmpty(s) Then
                    Ausgabejahr = 0
                Else
                    Ausgabejahr = p_Zahl(s)
                    If Ausgabejahr < 89 Then
                        Ausgabejahr += 2000
                    Else
                        Ausgabejahr += 1900
                    End If
                End If
                Reihenfolge = p_Zahl(Mid(aktuelleZeile, FP20, FL20))
                Return True
            End If
        Next SIA451zi

        Return False
    End Function
    ''' <summary>
    ''' Reads the next B1 row of structure 001 and replaces its code with the eCode when a table
    ''' exists.
    ''' </summary>
    Public Function Import_Gld_KAGPos(ByRef Code As String, ByRef Text As String) As Boolean
        mLetzterFehler = 0
        SIA451zi += 1
        If SIA451zi > SIA451zi_Bbis Then
            Return False
        End If
        Const zartP2 As String = "1" ' KAG-Position
        Const Kap As String = "001" ' Kostenarten

        If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) <> zartP2 OrElse
           Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) <> Kap Then
            Return False
        End If
        Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
        Code = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP21, FL21))
        Text = p_Get_Text60_2x30(aktuelleZeile)
        If KAGeCodeVorh Then
            Code = p_KAG_eCode(Code)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Header of structure 003, read like the KAG header.
    ''' </summary>
    Public Function Import_Gld_EGL(ByRef Verwalter As String, ByRef Standard As String, ByRef Ausgabejahr As Integer, ByRef Reihenfolge As Integer) As Boolean
        mLetzterFehler = 0
        Const zartP2 As String = "0" ' Stammkopf
        Const Kap As String = "003" ' Erzeugnisgliederung

        For SIA451zi = SIA451zi_Bvon To SIA451zi_Bbis ' Gliederungsbereich B
            If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = zartP2 AndAlso
               Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) = Kap Then
                Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
                Verwalter = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP19, FL19))
                Standard = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP10, FL10))
                Dim s As String = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP2c, FL2c))
                If String.IsNullOrEmpty(s) Then
                    Ausgabejahr = 0
                Else
                    Ausgabejahr = p_Zahl(s)
                    If Ausgabejahr < 89 Then
                        Ausgabejahr += 2000
                    Else
                        Ausgabejahr += 1900
                    End If
                End If
                Reihenfolge = p_Zahl(Mid(aktuelleZeile, FP20, FL20))
                Return True
            End If
        Next SIA451zi

        Return False
    End Function
    ''' <summary>
    ''' Next B3 row of structure 003, with the unit from columns 59 and 60 and the code replaced by
    ''' its eCode when a table exists.
    ''' </summary>
    Public Function Import_Gld_EGLPos(ByRef Code As String, ByRef Text As String, ByRef Mengeneinheit As String) As Boolean
        mLetzterFehler = 0
        SIA451zi += 1
        If SIA451zi > SIA451zi_Bbis Then
            Return False
        End If
        Const zartP2 As String = "3" ' EGL-Position
        Const Kap As String = "003" ' Erzeugnisgliederung

        If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) <> zartP2 OrElse
           Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) <> Kap Then
            Return False
        End If
        Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
        Code = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP22, FL22))
        Text = p_Get_Text60_2x30(aktuelleZeile)
        Mengeneinheit = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP16, FL16))
        If EGLeCodeVorh Then
            Code = p_EGL_eCode(Code)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Header of structure 005; only the Verwalter is read.
    ''' </summary>
    Public Function Import_Gld_AV(ByRef Verwalter As String) As Boolean
        mLetzterFehler = 0
        Const zartP2 As String = "0" ' Stammkopf
        Const Kap As String = "005" ' Variantengruppen

        For SIA451zi = SIA451zi_Bvon To SIA451zi_Bbis ' Gliederungsbereich B
            If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = zartP2 AndAlso
               Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) = Kap Then
                Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
                Verwalter = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP19, FL19))
                Return True
            End If
        Next SIA451zi

        Return False
    End Function
    ''' <summary>
    ''' Accepts both B5 group rows and B6 variant rows. A group row has a blank variant code, so
    ''' CodeVar comes back as Nothing.
    ''' </summary>
    Public Function Import_Gld_AVPos(ByRef CodeGr As String, ByRef CodeVar As String, ByRef Text As String, ByRef Primärvariante As String) As Boolean
        mLetzterFehler = 0
        SIA451zi += 1
        If SIA451zi > SIA451zi_Bbis Then
            Return False
        End If
        Const zartPVar As String = "5" ' Variantengruppe
        Const zartPSpec As String = "6" ' Variante
        Const Kap As String = "005" ' Variantengruppen

        If (Mid(SIA451Zeilen(SIA451zi), FP11, FL11) <> zartPVar AndAlso
            Mid(SIA451Zeilen(SIA451zi), FP11, FL11) <> zartPSpec) OrElse
               Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) <> Kap Then
            Return False
        End If
        ' Variantengruppe oder Variante
        Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
        CodeGr = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP8, FL8))
        CodeVar = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP9, FL9))
        Text = p_Get_Text60_2x30(aktuelleZeile)
        Primärvariante = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24c, 3))
        Return True
    End Function
    ''' <summary>
    ''' Header of structure 004, read like the OGL header.
    ''' </summary>
    Public Function Import_Gld_ET(ByRef Verwalter As String, ByRef Reihenfolge As Integer) As Boolean
        mLetzterFehler = 0
        Const zartP2 As String = "0" ' Stammkopf
        Const Kap As String = "004" ' Arbeitsetappen

        For SIA451zi = SIA451zi_Bvon To SIA451zi_Bbis ' Gliederungsbereich B
            If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = zartP2 AndAlso
               Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) = Kap Then
                Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
                Verwalter = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP19, FL19))
                Reihenfolge = p_Zahl(Mid(aktuelleZeile, FP20, FL20))
                Return True
            End If
        Next SIA451zi

        Return False
    End Function
    ''' <summary>
    ''' Next B4 row, with the code from columns 129 to 134.
    ''' </summary>
    Public Function Import_Gld_ETPos(ByRef Code As String, ByRef Text As String) As Boolean
        mLetzterFehler = 0
        SIA451zi += 1
        If SIA451zi > SIA451zi_Bbis Then
            Return False
        End If
        Const zartP2 As String = "4" ' ET-Position
        Const Kap As String = "004" ' Arbeitsetappen

        If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) <> zartP2 OrElse
           Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) <> Kap Then
            Return False
        End If
        Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
        Code = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24b, FL24b))
        Text = p_Get_Text60_2x30(aktuelleZeile)
        Return True
    End Function
    ''' <summary>
    ''' Header of structure 007, read like the OGL header.
    ''' </summary>
    Public Function Import_Gld_NGL(ByRef Verwalter As String, ByRef Reihenfolge As Integer) As Boolean
        mLetzterFehler = 0
        Const zartP2 As String = "0" ' Stammkopf
        Const Kap As String = "007" ' Personalgruppen

        For SIA451zi = SIA451zi_Bvon To SIA451zi_Bbis ' Gliederungsbereich B
            If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = zartP2 AndAlso
               Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) = Kap Then
                Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
                Verwalter = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP19, FL19))
                Reihenfolge = p_Zahl(Mid(aktuelleZeile, FP20, FL20))
                Return True
            End If
        Next SIA451zi

        Return False
    End Function

    ''' <summary>
    ''' Next B7 row, with the code from the first 16 columns at column 168.
    ''' </summary>
    Public Function Import_Gld_NGLPos(ByRef Code As String, ByRef Text As String) As Boolean
        mLetzterFehler = 0
        SIA451zi += 1
        If SIA451zi > SIA451zi_Bbis Then
            Return False
        End If
        Const zartP2 As String = "7" ' Personal-Position
        Const Kap As String = "007" ' Personalgruppen

        If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) <> zartP2 OrElse
           Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) <> Kap Then
            Return False
        End If
        Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
        Code = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24f, FL24f_16))
        Text = p_Get_Text60_2x30(aktuelleZeile)
        Return True
    End Function
    ''' <summary>
    ''' Header of structure 008, read like the OGL header.
    ''' </summary>
    Public Function Import_Gld_RGL(ByRef Verwalter As String, ByRef Reihenfolge As Integer) As Boolean
        mLetzterFehler = 0
        Const zartP2 As String = "0" ' Stammkopf
        Const Kap As String = "008" ' Raumgliederung

        For SIA451zi = SIA451zi_Bvon To SIA451zi_Bbis ' Gliederungsbereich B
            If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = zartP2 AndAlso
               Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) = Kap Then
                Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
                Verwalter = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP19, FL19))
                Reihenfolge = p_Zahl(Mid(aktuelleZeile, FP20, FL20))
                Return True
            End If
        Next SIA451zi

        Return False
    End Function
    ''' <summary>
    ''' Next B8 row, with the code from the first 16 columns at column 188.
    ''' </summary>
    Public Function Import_Gld_RGLPos(ByRef Code As String, ByRef Text As String) As Boolean
        mLetzterFehler = 0
        SIA451zi += 1
        If SIA451zi > SIA451zi_Bbis Then
            Return False
        End If
        Const zartP2 As String = "8" ' Raumgliederungsposition
        Const Kap As String = "008" ' Raumgliederung

        If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) <> zartP2 OrElse
           Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) <> Kap Then
            Return False
        End If
        Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
        Code = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP24g, FL24g_16))
        Text = p_Get_Text60_2x30(aktuelleZeile)
        Return True
    End Function
    ''' <summary>
    ''' Scans the X block for an X4 row and leaves the cursor on the first one, where Import_Bild
    ''' starts. Call it before the first Import_Bild.
    ''' </summary>
    Public Function Import_BilderVorhanden() As Boolean
        mLetzterFehler = 0

        For SIA451zi = SIA451zi_Xvon To SIA451zi_Xbis
            If (Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = "4") Then
                Return True
            End If
        Next SIA451zi

        Return False
    End Function
    ''' <summary>
    ''' Returns the next X4 row at or after the cursor and moves the cursor past it, so repeated
    ''' calls walk through all images.
    ''' </summary>
    Public Function Import_Bild(ByRef KapNr As Integer, ByRef PosNr As Integer,
                                ByRef VarNr As Integer, ByRef BildNr As Integer, ByRef BildDateiname As String,
                                ByRef Bildgrösse As Integer) As Boolean
        mLetzterFehler = 0

        Do While SIA451zi <= SIA451zi_Xbis
            If (Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = "4") Then
                Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
                ' Advancing before returning lets the next call begin after this row.
                SIA451zi += 1
                KapNr = p_Zahl(Mid(aktuelleZeile, FP2, FL2a))
                PosNr = p_Zahl(Mid(aktuelleZeile, FP3, FL3))
                VarNr = p_Zahl(Mid(aktuelleZeile, FP4, FL4))
                BildNr = p_Zahl(Mid(aktuelleZeile, FP5, FL5))
                BildDateiname = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP23_24i, FL23_24i))

                Bildgrösse = 0
                ' Bildgrösse steht in der zugehörigen Universalschlüsselzeile (U.01S:...)
                Dim z As String = p_ImportUZeile(aktuelleZeile, ".01S:")
                ' p_ImportUZeile returns "" when no U row matches, and the size then stays 0.
                If z <> "" Then
                    ' The size was written only into the U copy, at columns 75 to 81.
                    Bildgrösse = p_Zahl(Mid(z, FP20, FL20))
                End If
                Return True
            End If
            SIA451zi += 1
        Loop

        Return False
    End Function

    ''' <summary>
    ''' Same as Import_BilderVorhanden, for X5 rows; call it before the first Import_ZDok.
    ''' </summary>
    Public Function Import_ZDokVorhanden() As Boolean
        mLetzterFehler = 0

        For SIA451zi = SIA451zi_Xvon To SIA451zi_Xbis
            If (Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = "5") Then
                Return True
            End If
        Next SIA451zi

        Return False
    End Function
    ''' <summary>
    ''' Walks the X5 rows the way Import_Bild walks the X4 rows.
    ''' </summary>
    Public Function Import_ZDok(ByRef KapNr As Integer, ByRef PosNr As Integer, ByRef VarNr As Integer, ByRef ZDokNr As Integer, ByRef Dateiname As String) As Boolean
        mLetzterFehler = 0

        Do While SIA451zi <= SIA451zi_Xbis
            If (Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = "5") Then
                Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
                SIA451zi += 1
                KapNr = p_Zahl(Mid(aktuelleZeile, FP2, FL2a))
                PosNr = p_Zahl(Mid(aktuelleZeile, FP3, FL3))
                VarNr = p_Zahl(Mid(aktuelleZeile, FP4, FL4))
                ZDokNr = p_Zahl(Mid(aktuelleZeile, FP5, FL5))
                Dateiname = p_TextTrimedOrNothing(Mid(aktuelleZeile, FP23_24i, FL23_24i))
                Return True
            End If
            SIA451zi += 1
        Loop

        Return False
    End Function

    ''' <summary>
    ''' Positions the cursor on the first P1 row for Import_PRDProdukt.
    ''' </summary>
    Public Function Import_PRDProdukteVorhanden() As Boolean
        mLetzterFehler = 0

        For SIA451zi = SIA451zi_Pvon To SIA451zi_Pbis
            If (Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = "1") Then
                Return True
            End If
        Next SIA451zi

        Return False
    End Function
    ''' <summary>
    ''' Returns chapter, position and variable of the next P1 row and moves the cursor past it.
    ''' </summary>
    Public Function Import_PRDProdukt(ByRef KapNr As Integer, ByRef PosNr As Integer, ByRef VarNr As Integer) As Boolean
        mLetzterFehler = 0

        Do While SIA451zi <= SIA451zi_Pbis
            If (Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = "1") Then
                Dim aktuelleZeile As String = SIA451Zeilen(SIA451zi).PadRight(256)
                SIA451zi += 1
                KapNr = p_Zahl(Mid(aktuelleZeile, FP2, FL2a))
                PosNr = p_Zahl(Mid(aktuelleZeile, FP3, FL3))
                VarNr = p_Zahl(Mid(aktuelleZeile, FP4, FL4))
                Return True
            End If
            SIA451zi += 1
        Loop

        Return False
    End Function
    ''' <summary>
    ''' These getters search the whole P block by row kind, chapter, position and variable and do
    ''' not move the cursor.
    ''' </summary>
    Public Function Import_PRD_ProduktID(ByVal KPosNr As Integer, ByVal VarNr As Integer) As String
        Return p_Import_PRD_Text(1, KPosNr, VarNr)
    End Function
    Public Function Import_PRD_Produktname(ByVal KPosNr As Integer, ByVal VarNr As Integer) As String
        Return p_Import_PRD_Text(2, KPosNr, VarNr)
    End Function
    Public Function Import_PRD_Textbausteine(ByVal KPosNr As Integer, ByVal VarNr As Integer) As String()
        Return p_Import_PRD_Liste(3, KPosNr, VarNr)
    End Function
    Public Function Import_PRD_Bilder(ByVal KPosNr As Integer, ByVal VarNr As Integer) As String()
        Return p_Import_PRD_Liste(4, KPosNr, VarNr)
    End Function
    Public Function Import_PRD_Dokumente(ByVal KPosNr As Integer, ByVal VarNr As Integer) As String()
        Return p_Import_PRD_Liste(5, KPosNr, VarNr)
    End Function
    ''' <summary>
    ''' Only a "1" in column 43 of the P1 row counts. A missing row gives Nothing, which p_Zahl
    ''' turns into 0.
    ''' </summary>
    Public Function Import_PRD_OderGleichwertig(ByVal KPosNr As Integer, ByVal VarNr As Integer) As Boolean
        Return (p_Zahl(p_Import_PRD_Feld(1, KPosNr, VarNr, FP12, FL12)) = 1)
    End Function

    ''' <summary>
    ''' KPosNr splits as in p_Export_PRD: 12000345 gives chapter 12 and position 345. Fields are
    ''' compared as numbers, so a blank variable column equals 0. Returns the first match or
    ''' Nothing.
    ''' </summary>
    Private Function p_Import_PRD_Text(ByVal Typ As Integer, ByVal KPosNr As Integer, ByVal VarNr As Integer) As String
        Try
            Dim kapNr As Integer = KPosNr \ 1000000
            Dim posNr As Integer = KPosNr Mod 1000000
            For i As Integer = SIA451zi_Pvon To SIA451zi_Pbis
                If p_Zahl(Mid(SIA451Zeilen(i), FP11, FL11)) = Typ AndAlso
                   p_Zahl(Mid(SIA451Zeilen(i), FP2, FL2a)) = kapNr AndAlso
                   p_Zahl(Mid(SIA451Zeilen(i), FP3, FL3)) = posNr AndAlso
                   p_Zahl(Mid(SIA451Zeilen(i), FP4, FL4)) = VarNr Then
                    Return p_TextTrimedOrNothing(Mid(SIA451Zeilen(i), FP23_24i, FL23_24i))
                End If
            Next i

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects every matching row in sort order, which follows the sequence numbers in columns 16
    ''' and 17. Returns Nothing rather than an empty array.
    ''' </summary>
    Private Function p_Import_PRD_Liste(ByVal Typ As Integer, ByVal KPosNr As Integer, ByVal VarNr As Integer) As String()
        Try
            Dim erg() As String = Nothing
            Dim ergAnz As Integer = 0    ' Anzahl Einträge in der Liste
            Dim kapNr As Integer = KPosNr \ 1000000
            Dim posNr As Integer = KPosNr Mod 1000000
            For i As Integer = SIA451zi_Pvon To SIA451zi_Pbis
                If p_Zahl(Mid(SIA451Zeilen(i), FP11, FL11)) = Typ AndAlso
                   p_Zahl(Mid(SIA451Zeilen(i), FP2, FL2a)) = kapNr AndAlso
                   p_Zahl(Mid(SIA451Zeilen(i), FP3, FL3)) = posNr AndAlso
                   p_Zahl(Mid(SIA451Zeilen(i), FP4, FL4)) = VarNr Then
                    ergAnz += 1
                    Array.Resize(erg, ergAnz)
                    erg(ergAnz - 1) = p_TextTrimedOrNothing(Mid(SIA451Zeilen(i), FP23_24i, FL23_24i))
                End If
            Next i

            If ergAnz > 0 Then Return erg

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the raw, untrimmed field of the first matching row.
    ''' </summary>
    Private Function p_Import_PRD_Feld(ByVal Typ As Integer, ByVal KPosNr As Integer, ByVal VarNr As Integer, ByVal FeldPos As Integer, ByVal FeldLen As Integer) As String
        Try
            Dim kapNr As Integer = KPosNr \ 1000000
            Dim posNr As Integer = KPosNr Mod 1000000
            For i As Integer = SIA451zi_Pvon To SIA451zi_Pbis
                If p_Zahl(Mid(SIA451Zeilen(i), FP11, FL11)) = Typ AndAlso
                   p_Zahl(Mid(SIA451Zeilen(i), FP2, FL2a)) = kapNr AndAlso
                   p_Zahl(Mid(SIA451Zeilen(i), FP3, FL3)) = posNr AndAlso
                   p_Zahl(Mid(SIA451Zeilen(i), FP4, FL4)) = VarNr Then
                    Return Mid(SIA451Zeilen(i).PadRight(256), FeldPos, FeldLen)
                End If
            Next i

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the U row whose code follows its leading letter and whose remaining text has the same
    ''' identity key as the given row. Returns that remaining text, or "" when nothing matches or
    ''' there is no U block.
    ''' </summary>
    Private Function p_ImportUZeile(ByVal AktuelleSIA451Zeile As String, ByVal UZeilenCode As String) As String
        Dim ZeileUs As String ' Universalschlüssel der Zeile
        ZeileUs = p_UniversalschlüsselSIA451(AktuelleSIA451Zeile)
        If SIA451zi_Uvon > 0 Then
            For i1 As Integer = SIA451zi_Uvon To SIA451zi_Ubis
                ' String.Compare starts at zero-based index 1, so ".01S:" is compared with the
                ' characters after the "U".
                If String.Compare(SIA451Zeilen(i1), 1, UZeilenCode, 0, UZeilenCode.Length) = 0 Then
                    ' Substring skips the letter and the code, leaving the embedded row copy.
                    Dim UZeileZweiterTeil As String = SIA451Zeilen(i1).Substring(1 + UZeilenCode.Length)
                    If p_UniversalschlüsselSIA451(UZeileZweiterTeil) = ZeileUs Then
                        Return UZeileZweiterTeil
                    End If
                End If
            Next i1
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Joins the two 30-column text fields into one text with Text_2x30_nach_60, using the language
    ''' of the loaded file.
    ''' </summary>
    Private Function p_Get_Text60_2x30(ByVal Zeile As String) As String
        Dim strText30_1 As String = p_TextTrimedOrNothing(Mid(Zeile, FP23, FL23))
        Dim strText30_2 As String = p_TextTrimedOrNothing(Mid(Zeile, FP24e, FL24e))
        Dim strText60 As String = Nothing
        Text_2x30_nach_60(strText30_1, strText30_2, strText60, mLANLAVIKSpr)
        Return strText60
    End Function

#Region "Export von Importdaten –> öffentlich anbieten"
    ''' <summary>
    ''' Reads an exchange archive directly, independent of Import_Initialize. The output has "[A]"
    ''' with the sorted group numbers, then "[B]" with one line per partial quantity that has
    ''' matching detail rows, each followed by its detail lines, then "[.]". A missing or unreadable
    ''' archive gives ""; an exception while parsing gives Nothing.
    ''' </summary>
    Public Function Importdatei_AlleDetailmengen(ByVal Austauschdatei As String) As String
        Try
            Dim datei As String = p_crbxFiletext(Austauschdatei)
            If String.IsNullOrEmpty(datei) Then Return ""

            ' The rows are used in file order, without sorting.
            Dim zeilen() As String = Split(datei, vbCrLf)

            Dim grArray() As Integer = {}
            Dim grAnz As Integer = 0

            Dim sb As New System.Text.StringBuilder(10000)
            sb.Append("[B]" & vbLf)

            For i As Integer = 0 To UBound(zeilen)
                If Mid(zeilen(i), FP1, FL1) & Mid(zeilen(i), FP11, FL11) = "G6" Then
                    Dim z_i As String = zeilen(i)
                    ' Chapter and position digits are joined into one number: "012" and "000345"
                    ' give 12000345.
                    Dim kPosNr As Integer = CInt(Mid(z_i, FP2, FL2a) & Mid(z_i, FP3, FL3))
                    ' Blank columns 14 to 17 mark a partial quantity; detail rows have their group
                    ' and line numbers there.
                    If String.IsNullOrWhiteSpace(Mid(z_i, FP4, 4)) Then
                        Dim posBereitsAusgegeben As Boolean = False
                        Dim t_A1 As String = Mid(z_i, FP6, FL6).TrimEnd   ' OGL-Position
                        Dim t_A2 As String = Mid(z_i, FP7, FL7).TrimEnd   ' PSL-Position
                        Dim t_A3 As String = Mid(z_i, FP24f, FL24f).TrimEnd   ' NGL-Position
                        Dim t_A4 As String = Mid(z_i, FP24g, FL24g).TrimEnd   ' RGL-Position
                        Dim t_A5 As String = Mid(z_i, FP21, FL21).TrimEnd   ' KAG-Position
                        Dim t_A6 As String = Mid(z_i, FP22, FL22).TrimEnd   ' EGL-Position
                        Dim t_A7 As String = Mid(z_i, FP24b, FL24b).TrimEnd ' ET-Position
                        Dim t_A8 As String = Mid(z_i, FP8, FL8).TrimEnd      ' AVGr-Position
                        Dim t_A9 As String = Mid(z_i, FP9, FL9).TrimEnd      ' AV-Position
                        ' CInt drops leading zeros, so "000042" becomes "42". The detail rows get
                        ' the same treatment, so the comparison below still works.
                        Dim t_A10 As String = Mid(z_i, FP24a, FL24a).TrimEnd   ' Produktblatt-Nr
                        If Not String.IsNullOrEmpty(t_A10) Then
                            t_A10 = CStr(CInt(t_A10))
                        End If
                        ' The codes are appended to the heading line only when at least one of
                        ' them is not blank.
                        Dim vorhTxt As Boolean = Not String.IsNullOrWhiteSpace(t_A1) OrElse
                                                 Not String.IsNullOrWhiteSpace(t_A2) OrElse
                                                 Not String.IsNullOrWhiteSpace(t_A3) OrElse
                                                 Not String.IsNullOrWhiteSpace(t_A4) OrElse
                                                 Not String.IsNullOrWhiteSpace(t_A5) OrElse
                                                 Not String.IsNullOrWhiteSpace(t_A6) OrElse
                                                 Not String.IsNullOrWhiteSpace(t_A7) OrElse
                                                 Not String.IsNullOrWhiteSpace(t_A8) OrElse
                                                 Not String.IsNullOrWhiteSpace(t_A9) OrElse
                                                 Not String.IsNullOrWhiteSpace(t_A10)
                        ' Scans the following rows while they are G6 rows of the same position.
                        For i2 As Integer = i + 1 To UBound(zeilen)
                            Dim z_i2 As String = zeilen(i2)
                            If Mid(z_i2, FP1, FL1) & Mid(z_i2, FP11, FL11) = "G6" Then
                                If CInt(Mid(z_i2, FP2, FL2a) & Mid(z_i2, FP3, FL3)) = kPosNr Then
                                    ' A detail row belongs to this partial quantity when all ten
                                    ' codes match. Other partial-quantity rows of the position are
                                    ' passed over.
                                    If Not String.IsNullOrWhiteSpace(Mid(z_i2, FP4, 4)) Then
                                        Dim j_A1 As String = Mid(z_i2, FP6, FL6).TrimEnd  ' OGL-Position
                                        Dim j_A2 As String = Mid(z_i2, FP7, FL7).TrimEnd   ' PSL-Position
                                        Dim j_A3 As String = Mid(z_i2, FP24f, FL24f).TrimEnd   ' NGL-Position
                                        Dim j_A4 As String = Mid(z_i2, FP24g, FL24g).TrimEnd   ' RGL-Position
                                        Dim j_A5 As String = Mid(z_i2, FP21, FL21).TrimEnd   ' KAG-Position
                                        Dim j_A6 As String = Mid(z_i2, FP22, FL22).TrimEnd   ' EGL-Position
                                        Dim j_A7 As String = Mid(z_i2, FP24b, FL24b).TrimEnd ' ET-Position
                                        Dim j_A8 As String = Mid(z_i2, FP8, FL8).TrimEnd      ' AVGr-Position
                                        Dim j_A9 As String = Mid(z_i2, FP9, FL9).TrimEnd      ' AV-Position
                                        Dim j_A10 As String = Mid(z_i2, FP24a, FL24a).TrimEnd   ' Produktblatt-Nr
                                        If Not String.IsNullOrEmpty(j_A10) Then
                                            j_A10 = CStr(CInt(j_A10))
                                        End If
                                        If j_A1 = t_A1 AndAlso j_A2 = t_A2 AndAlso
                                           j_A3 = t_A3 AndAlso j_A4 = t_A4 AndAlso
                                           j_A5 = t_A5 AndAlso j_A6 = t_A6 AndAlso
                                           j_A7 = t_A7 AndAlso j_A8 = t_A8 AndAlso
                                           j_A9 = t_A9 AndAlso j_A10 = t_A10 Then
                                            ' The heading line is written before the first
                                            ' matching detail line, so a partial quantity without
                                            ' detail rows produces no output.
                                            If Not posBereitsAusgegeben Then
                                                posBereitsAusgegeben = True
                                                ' Columns 45 to 58 hold a sign and 13 digits. Val
                                                ' keeps the sign, and the division restores the
                                                ' three decimals: "+0000000012500" gives 12.5.
                                                Dim menge As Double = Val(Mid(z_i, FP14, FL14 + FL15)) / 1000.0
                                                sb.Append(kPosNr & vbTab & p_CStr_Invariant(menge))
                                                If vorhTxt Then
                                                    sb.Append(vbTab & t_A1 & vbTab & t_A2 & vbTab & t_A3 & vbTab & t_A4 & vbTab & t_A5 & vbTab & t_A6 & vbTab & t_A7 & vbTab & t_A8 & vbTab & t_A9 & vbTab & t_A10)
                                                End If
                                                sb.Append(vbLf)
                                            End If
                                            ' Gruppennummer
                                            Dim grNr As Integer = CInt(Mid(z_i2, FP4, FL4))
                                            ' Detailmengenzeile
                                            Dim zeiNr As Integer = CInt(Mid(z_i2, FP5, FL5))

                                            ' Padding lets Mid read all three formula pieces from
                                            ' a trimmed row. They are joined back in the order in
                                            ' which Export_Teilmenge_Detailmenge split them.
                                            Dim z_i2_ As String = z_i2 & Space(256)
                                            Dim txt As String = (Mid(z_i2_, FP23, FL23) & Mid(z_i2_, FP24e, FL24e) & Mid(z_i2_, FP24h, FL24h)).TrimEnd
                                            ' Same sign and three-decimal reading as the heading
                                            ' quantity.
                                            Dim mengeZ As Double = Val(Mid(z_i2, FP14, FL14 + FL15)) / 1000.0
                                            sb.Append(vbTab & grNr & vbTab & zeiNr & vbTab & txt & vbTab & p_CStr_Invariant(mengeZ) & vbLf)

                                            ' grArray collects each group number once for the [A]
                                            ' list.
                                            Dim existiert As Boolean = False
                                            For i3 As Integer = 0 To grAnz - 1
                                                If grArray(i3) = grNr Then
                                                    existiert = True
                                                    Exit For
                                                End If
                                            Next i3
                                            If Not existiert Then
                                                grAnz += 1
                                                Array.Resize(grArray, grAnz)
                                                grArray(grAnz - 1) = grNr
                                            End If
                                        End If
                                    End If
                                Else
                                    ' A G6 row of another position ends the scan.
                                    Exit For
                                End If
                            Else
                                ' Any other row kind also ends it.
                                Exit For
                            End If
                        Next i2 ' Keine Detailmengen in den Folgezeilen
                    End If ' Teilmengenzeile ohne Gruppen- und Zeilennummer
                End If ' Zeile ist eine G6-Zeile
            Next i

            Dim sb2 As New System.Text.StringBuilder(1000)
            sb2.Append("[A]" & vbLf)
            If grAnz > 0 Then
                ' Group numbers are listed in ascending order.
                Array.Sort(grArray)
                For i1 As Integer = 0 To grAnz - 1
                    sb2.Append(grArray(i1) & vbLf)
                Next i1
            End If
            ' The [A] list is collected last but placed first.
            Return sb2.ToString & sb.ToString & "[.]"
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Str always uses a period and puts a space before non-negative values. TrimStart removes that
    ''' space, so 12.5 gives "12.5" whatever the current culture.
    ''' </summary>
    Private Function p_CStr_Invariant(ByVal Value As Double) As String
        Return Str(Value).TrimStart
    End Function

    ''' <summary>
    ''' Reads an archive directly and lists its content. "[A]" has key-tab-value lines from header
    ''' and trailer, "[B]" chapters, positions and variable numbers, "[C]" the KAG structure and
    ''' "[D]" the EGL structure, then "[.]" closes. A missing archive gives ""; an exception, or a
    ''' variable row outside its position, gives Nothing.
    ''' </summary>
    Public Function Importdatei_AlleNormPosVar(ByVal Austauschdatei As String) As String
        Dim LANLAVIKSpr As Integer = 0
        Dim ReservePosition As Boolean
        Dim PosNr_aktuell As Integer
        Dim VarNr_aktuell As Integer
        Try
            Dim datei As String = p_crbxFiletext(Austauschdatei)
            If String.IsNullOrEmpty(datei) Then Return ""

            Dim zeilen() As String = Split(datei, vbCrLf)
            Dim sb As New System.Text.StringBuilder(10000)
            sb.Append("[A]" & vbLf)
            ' Header fields are read only when the first row is an A row.
            If Mid(zeilen(0), FP1, FL1) = "A" Then
                Dim strKY As String = zeilen(0)
                sb.Append("ID" & vbTab & Mid(strKY, FP24a, 15).TrimEnd & vbLf)
                sb.Append("Bez" & vbTab & Mid(strKY, FP24e, FL24e).TrimEnd & vbLf)
                sb.Append("PID" & vbTab & Mid(strKY, FP21, FL21 + FL22).TrimEnd & vbLf)
                sb.Append("PBez" & vbTab & Mid(strKY, FP23, FL23).TrimEnd & vbLf)
                sb.Append("DokTyp" & vbTab & Mid(strKY, FP13, FL13).TrimEnd & vbLf)
                sb.Append("DokVer" & vbTab & p_SIA451Integer(Mid(strKY, FP20, FL20).TrimEnd) & vbLf)
                sb.Append("DokSpr" & vbTab & p_SIA451Integer(Mid(strKY, FP11, FL11).TrimEnd) & vbLf)
                sb.Append("DokDat" & vbTab & p_SIA451Datum(Mid(strKY, FP2, FL2).TrimEnd) & vbLf)
                sb.Append("DokHNr" & vbTab & p_SIA451Integer(Mid(strKY, FP16, 4).TrimEnd) & vbLf)
                sb.Append("DokUrh" & vbTab & Mid(strKY, FP8, FL19).TrimEnd & vbLf)
                sb.Append("DokBh" & vbTab & Mid(strKY, FP6, FL19).TrimEnd & vbLf)
                sb.Append("DevName" & vbTab & Mid(strKY, FP24f, FL24f).TrimEnd & vbLf)
                sb.Append("DevTel" & vbTab & Mid(strKY, FP24g, FL24g).TrimEnd & vbLf)
                sb.Append("App" & vbTab & Mid(strKY, FP24h, FL24h).TrimEnd & vbLf)
                ' Val reads the language column. Values outside 1 to 3 fall back to 1, as in
                ' Import_Initialize.
                LANLAVIKSpr = CInt(Val(Mid(strKY, FP11, FL11).TrimEnd))
                If LANLAVIKSpr < 1 Or LANLAVIKSpr > 3 Then LANLAVIKSpr = 1
            End If
            ' When the text ends with CRLF, as Export_SIA451String writes it, Split leaves an
            ' empty last element, so the Z trailer is the second-to-last element.
            If Mid(zeilen(zeilen.Length - 2), FP1, FL1) = "Z" Then
                Dim strKZ As String = zeilen(zeilen.Length - 2)
                sb.Append("AbsID" & vbTab & Mid(strKZ, FP6, FL19).TrimEnd & vbLf)
                sb.Append("AbsName" & vbTab & Mid(strKZ, FP24e, FL24e).TrimEnd & vbLf)
                sb.Append("AbsTel" & vbTab & Mid(strKZ, FP24f, FL24f).TrimEnd & vbLf)
                sb.Append("AbsSachb" & vbTab & Mid(strKZ, FP24g, FL24g).TrimEnd & vbLf)
                sb.Append("AbsEmail" & vbTab & Mid(strKZ, FP24h, FL24h).TrimEnd & vbLf)
            End If
            ' No LF follows "[B]"; each entry begins with one instead, and variable numbers
            ' continue the current position line.
            sb.Append("[B]")
            For Each z As String In zeilen
                Select Case Mid(z, FP1, FL1) & Mid(z, FP11, FL11)
                    ' A chapter line holds number, four-digit year and title, with years below 89
                    ' placed in the 2000s.
                    Case "G1"
                        Dim kapNr As Integer = CInt(Mid(z, FP2, FL2a))
                        Dim versJahr As Integer = CInt(Mid(z, FP2c, FL2c))
                        If versJahr < 89 Then
                            versJahr += 2000
                        Else
                            versJahr += 1900
                        End If
                        sb.Append(vbLf & kapNr)
                        sb.Append(vbTab & versJahr)
                        sb.Append(vbTab & p_Get_Text60_2x30(z, LANLAVIKSpr))

                    Case "G2"
                        Dim posNr As Integer = CInt(Mid(z, FP2, FL2a) & Mid(z, FP3, FL3))
                        ' Reserve positions are left out, together with their variables, until the
                        ' next G2 row.
                        ReservePosition = IstReserveposition(posNr \ 1000000, posNr Mod 1000000)
                        ' Reservepositionen nicht in Gliederung hinzufügen
                        If Not ReservePosition Then
                            sb.Append(vbLf & posNr)
                            PosNr_aktuell = posNr
                            VarNr_aktuell = -1
                        End If

                    Case "G3"
                        If Not ReservePosition Then
                            Dim varPosNr As Integer = CInt(Mid(z, FP2, FL2a) & Mid(z, FP3, FL3))
                            Dim varNr As Integer = CInt(Mid(z, FP4, FL4))
                            ' A variable row whose position differs from the last listed position
                            ' aborts the whole listing with Nothing.
                            If varPosNr <> PosNr_aktuell Then
                                Return Nothing
                            End If
                            ' Only the first row of each variable number is listed, appended to
                            ' the position line with a tab: "12000345", then tab 1 and tab 2 for
                            ' two variables.
                            If varNr <> VarNr_aktuell Then
                                sb.Append(vbTab & varNr)
                                VarNr_aktuell = varNr
                            End If
                        End If
                End Select
            Next z

            sb.Append(vbLf & "[C]")
            For Each z As String In zeilen
                Dim art As String = Mid(z, FP1, FL1)
                Select Case art
                    Case "B"
                        ' Structure 001: the header row gives "KAG", the standard and the
                        ' two-digit year. Every other row gives its eCode, or its short code if it
                        ' has no eCode, followed by its text.
                        If Mid(z, FP2a, FL2a) = "001" Then
                            If Mid(z, FP11, FL11) = "0" Then
                                sb.Append(vbLf & "KAG")
                                sb.Append(vbTab & Mid(z, FP10, FL10).TrimEnd)
                                sb.Append(vbTab & Mid(z, FP2c, FL2c).TrimEnd)
                            Else
                                sb.Append(vbLf)
                                If String.IsNullOrWhiteSpace(Mid(z, FP24h, FL24h_16).TrimEnd) Then
                                    sb.Append(Mid(z, FP21, FL21).TrimEnd)
                                Else
                                    sb.Append(Mid(z, FP24h, FL24h_16).TrimEnd)
                                End If
                                sb.Append(vbTab & p_Get_Text60_2x30(z, LANLAVIKSpr))
                            End If
                        End If
                End Select
                ' In a sorted file all B rows come before the later letters, so the scan ends at
                ' the first row beyond B.
                If art > "B" Then
                    Exit For
                End If
            Next z


            sb.Append(vbLf & "[D]")
            For Each z As String In zeilen
                Dim art As String = Mid(z, FP1, FL1)
                Select Case art
                    Case "B"
                        ' Structure 003 is listed like 001, with the unit as an extra column.
                        If Mid(z, FP2a, FL2a) = "003" Then
                            If Mid(z, FP11, FL11) = "0" Then
                                sb.Append(vbLf & "EGL")
                                sb.Append(vbTab & Mid(z, FP10, FL10).TrimEnd)
                                sb.Append(vbTab & Mid(z, FP2c, FL2c).TrimEnd)
                            Else
                                sb.Append(vbLf)
                                If String.IsNullOrWhiteSpace(Mid(z, FP24h, FL24h_16).TrimEnd) Then
                                    sb.Append(Mid(z, FP22, FL22).TrimEnd)
                                Else
                                    sb.Append(Mid(z, FP24h, FL24h_16).TrimEnd)
                                End If
                                sb.Append(vbTab & p_Get_Text60_2x30(z, LANLAVIKSpr))
                                sb.Append(vbTab & Mid(z, FP16, FL16).TrimEnd)
                            End If
                        End If
                End Select
                If art > "B" Then
                    Exit For
                End If
            Next z
            sb.Append(vbLf & "[.]")
            Return sb.ToString
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes leading zeros; blank or non-numeric text gives "".
    ''' </summary>
    Private Function p_SIA451Integer(ByVal Value As String) As String
        Try
            If Not String.IsNullOrWhiteSpace(Value) Then
                Return CStr(CInt(Value))
            End If
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Reads ddMMyy with the same century rule as the other readers, where years below 89 fall in
    ''' the 2000s. The result is formatted with the current culture's short date pattern; unreadable
    ''' text gives "".
    ''' </summary>
    Private Function p_SIA451Datum(ByVal Value As String) As String
        Try
            Dim iT As Integer = CInt(Mid(Value, 1, 2))
            Dim iM As Integer = CInt(Mid(Value, 3, 2))
            Dim iJ As Integer = CInt(Mid(Value, 5, 2))
            If iJ < 89 Then
                iJ += 2000
            Else
                iJ += 1900
            End If
            Return DateSerial(iJ, iM, iT).ToString("d")
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Opens the archive and returns the whole text of the first entry whose extension is .E1S, in
    ''' any letter case. Any failure, including a missing file or no such entry, gives "".
    ''' </summary>
    Friend Function p_crbxFiletext(ByVal Datafile As String) As String
        Try
            Using archive As IO.Compression.ZipArchive = IO.Compression.ZipFile.OpenRead(Datafile)
                For Each entry As IO.Compression.ZipArchiveEntry In archive.Entries
                    If IO.Path.GetExtension(entry.FullName).ToUpper = ".E1S" Then
                        Using sr As New IO.StreamReader(entry.Open)
                            Return sr.ReadToEnd
                        End Using
                    End If
                Next entry
            End Using
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Same as the other p_Get_Text60_2x30 but with the language passed in, for the archive readers
    ''' that do not load the file.
    ''' </summary>
    Private Function p_Get_Text60_2x30(ByVal Zeile As String, ByVal LANLAVIKSpr As Integer) As String
        Dim strText30_1 As String = p_TextTrimedOrNothing(Mid(Zeile, FP23, FL23))
        Dim strText30_2 As String = p_TextTrimedOrNothing(Mid(Zeile, FP24e, FL24e))
        Dim strText60 As String = Nothing
        Text_2x30_nach_60(strText30_1, strText30_2, strText60, LANLAVIKSpr)
        Return strText60
    End Function
    ''' <summary>
    ''' Plain field holder for header and trailer data. Import_Initialize fills it from the A and Z
    ''' rows, and Export_SIA451String writes it back to the same columns.
    ''' </summary>
    Public Class ProjektDokumentenInfos
        Public DokumentBezugsdatum As Date
        Public Bauherr As String
        Public DokumentUrheber As String
        ''' <summary>
        ''' Holds the raw header value; only mLANLAVIKSpr is clamped to 1 to 3.
        ''' </summary>
        Public Sprachcode As Integer
        Public StellungZurVorversion As String
        Public DokumentTyp As String
        Public DokumentStatus As String
        Public VergabeeinheitCode As String
        Public Hilfsnummerierung As Integer
        Public DokumentVersion As Integer
        Public ProjektIdentifikation As String
        Public ProjektBezeichnung As String
        Public DokumentIdentifikation As String
        Public VergabeeinheitBezeichnung As String
        Public SWHerstellerName As String
        Public SWHerstellerTelefon As String
        Public ProgrammVersion As String
        Public ProgrammExtraInfo As String
        Public ExportDatum As Date
        Public DokumentErstellungsdatum As Date
        Public AbsenderIdentifikation As String
        Public BezugsdokumentUrheber As String
        ''' <summary>
        ''' Text, unlike DokumentVersion. The export converts it with Val and writes digits only.
        ''' </summary>
        Public BezugsdokumentVersion As String
        Public BezugsdokumentIdentifikation As String
        Public AbsenderName As String
        Public AbsenderTelefon As String
        Public AbsenderSachbearbeiter As String
        Public AbsenderEMail As String
    End Class

#End Region

    ''' <summary>
    ''' The numeric value is written as one digit in column 5 of a C1 row; Skonto (3) also carries
    ''' the payment term.
    ''' </summary>
    Public Enum Konditionsarten As Integer
        Rabatt = 1
        MWST = 2
        Skonto = 3
        Rückbehalt = 4
        Übrige = 5
    End Enum

End Class
