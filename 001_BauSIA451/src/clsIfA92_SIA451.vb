''' <summary>
''' Converts between a fixed-column, CRLF-separated exchange text and method calls for chapters,
''' positions, variable texts, quantities, prices, conditions and code structures. Export_Initialize
''' creates the A and Z lines, each other Export_ call appends one padded record, and
''' Export_SIA451String fills A and Z from Info, sorts all lines by a key built from their fields
''' and joins them. Import_Initialize checks, sorts and indexes the lines and fills Info. The
''' Import_ readers then share the cursor SIA451zi and the current chapter, position and variable
''' numbers, so they need nested call order and SME set first. Importdatei_AlleNormPosVar summarizes
''' a file on its own.
''' </summary>
Public Class clsIfA92_SIA451
    Private mSME As clsIfA92_SME
    ''' <summary>
    ''' Record lines of the exchange text, each a fixed-column record. Export appends to it and
    ''' keeps the A line at index 0 and the Z line at index 1 until the final sort. Import replaces
    ''' it with the split input and then sorts it.
    ''' </summary>
    Private SIA451Zeilen() As String
    ''' <summary>
    ''' Count of used entries. Export grows the arrays to exactly this size. Setting it to 0 makes
    ''' the next append shrink both arrays back to one element.
    ''' </summary>
    Private SIA451ZeilenAnz As Integer
    ''' <summary>
    ''' Runs parallel to SIA451Zeilen and holds an ordering number that is appended to each line's
    ''' sort key; 0 means none. Export stores 1 + the caller's index for structure and quantity
    ''' lines. Import stores 1 + the file position, so lines with otherwise equal keys keep their
    ''' file order.
    ''' </summary>
    Private SIA451GldIndex() As Integer
    ''' <summary>
    ''' First and last index of the sorted lines that begin with B, C, G and U. Both stay 0 when a
    ''' letter does not occur. The B bounds limit the structure readers, and the C bounds limit the
    ''' condition re-sort.
    ''' </summary>
    Private SIA451zi_Bvon As Integer
    Private SIA451zi_Bbis As Integer
    Private SIA451zi_Cvon As Integer
    Private SIA451zi_Cbis As Integer
    Private SIA451zi_Gvon As Integer
    Private SIA451zi_Gbis As Integer
    Private SIA451zi_Uvon As Integer
    Private SIA451zi_Ubis As Integer
    ''' <summary>
    ''' Line range of the chapter found by Import_Kapitel and of the position found by
    ''' Import_Position. The position, variable, price, quantity and structure readers search only
    ''' inside these bounds, so those two calls must come first.
    ''' </summary>
    Private SIA451zi_Kap As Integer
    Private SIA451zi_KapBis As Integer
    Private SIA451zi_Pos As Integer
    Private SIA451zi_PosBis As Integer
    ''' <summary>
    ''' Read cursor shared by the Import_ methods. Each reader starts from this index or steps on
    ''' from it, so calling readers out of their nested order moves it to unrelated lines.
    ''' </summary>
    Private SIA451zi As Integer
    ''' <summary>
    ''' Import_Initialize sets 1 and a message before its checks and clears both only on success.
    ''' Most other public calls reset the code to 0.
    ''' </summary>
    Private mLetzterFehler As Integer
    Private mLetzterFehlertext As String

    ''' <summary>
    ''' Numbers of the chapter, position, variable, structure line and condition level currently
    ''' being written or read. On import, -1 means the next reader starts at the first matching
    ''' line. On export, the stored chapter and position fill the variable lines that follow.
    ''' </summary>
    Private KapNrAktuell As Integer
    Private KapVersAktuell As Integer
    Private KapSprAktuell As Integer
    Private PosNrAktuell As Integer
    Private VarNrAktuell As Integer
    Private GldNrAktuell As Integer
    Private KondStufeAktuell As Integer

    ''' <summary>
    ''' Set by Import_Initialize when any G4, G6 or C5 line carries an OGL, KAG, EGL, AV or ET code.
    ''' </summary>
    Private Vorh_OGL As Boolean
    Private Vorh_KAG As Boolean
    Private Vorh_EGL As Boolean
    Private Vorh_AV As Boolean
    Private Vorh_ET As Boolean

    ''' <summary>
    ''' Must appear unchanged in columns 8-13 of the A line on import. Export writes it there,
    ''' together with the revision in columns 14-15.
    ''' </summary>
    Private Const Schnittstellenversion As String = "451-92"
    Private Const Schnittstellenrevision As String = "11"

    ''' <summary>
    ''' Column positions (FP, 1-based) and lengths (FL) of the record fields, used with Mid to read
    ''' and with the Mid statement to write. A column range means different things per record type.
    ''' For example, columns 93-122 hold the search title on G2 lines and the first text half on B
    ''' lines.
    ''' </summary>
    Private Const FP1 As Integer = 1
    Private Const FL1 As Integer = 1
    Private Const FP2 As Integer = 2
    Private Const FL2 As Integer = 6
    Private Const FP2a As Integer = 2
    Private Const FL2a As Integer = 3
    Private Const FP2b As Integer = 5
    Private Const FL2b As Integer = 1
    Private Const FP2c As Integer = 6
    Private Const FL2c As Integer = 2
    Private Const FP3 As Integer = 8
    Private Const FL3 As Integer = 6
    Private Const FP4 As Integer = 14
    Private Const FL4 As Integer = 2
    Private Const FP5 As Integer = 16
    Private Const FL5 As Integer = 2
    Private Const FP6 As Integer = 18
    Private Const FL6 As Integer = 6
    Private Const FP7 As Integer = 24
    Private Const FL7 As Integer = 6
    Private Const FP8 As Integer = 30
    Private Const FL8 As Integer = 3
    Private Const FP9 As Integer = 33
    Private Const FL9 As Integer = 3
    Private Const FP10 As Integer = 36
    Private Const FL10 As Integer = 6
    Private Const FP11 As Integer = 42
    Private Const FL11 As Integer = 1
    Private Const FP12 As Integer = 43
    Private Const FL12 As Integer = 1
    Private Const FP13 As Integer = 44
    Private Const FL13 As Integer = 1
    Private Const FP14 As Integer = 45
    Private Const FL14 As Integer = 1
    Private Const FP15 As Integer = 46
    Private Const FL15 As Integer = 13
    Private Const FP16 As Integer = 59
    Private Const FL16 As Integer = 2
    Private Const FP17 As Integer = 61
    Private Const FL17 As Integer = 1
    Private Const FP18 As Integer = 62
    Private Const FL18 As Integer = 1
    Private Const FP19 As Integer = 63
    Private Const FL19 As Integer = 12
    Private Const FP20 As Integer = 75
    Private Const FL20 As Integer = 7
    Private Const FP21 As Integer = 82
    Private Const FL21 As Integer = 5
    Private Const FP22 As Integer = 87
    Private Const FL22 As Integer = 6
    Private Const FP23 As Integer = 93
    Private Const FL23 As Integer = 30
    Private Const FP24a As Integer = 123
    Private Const FL24a As Integer = 6
    Private Const FP24b As Integer = 129
    Private Const FL24b As Integer = 6
    Private Const FP24c As Integer = 135
    Private Const FL24c As Integer = 1
    Private Const FP24d As Integer = 136
    Private Const FL24d As Integer = 2
    Private Const FP24e As Integer = 138
    Private Const FL24e As Integer = 30
    Private Const FP24f As Integer = 168
    Private Const FL24f As Integer = 20
    Private Const FP24g As Integer = 188
    Private Const FL24g As Integer = 20
    Private Const FP24h As Integer = 208
    Private Const FL24h As Integer = 30
    Private Const FP24i As Integer = 238
    Private Const FL24i As Integer = 19

    ''' <summary>
    ''' Language code from the A line, forced into 1..3 with 1 as fallback. It selects the generic
    ''' search titles below and is passed on whenever a two-part text is joined.
    ''' </summary>
    Private mLANLAVIKSpr As Integer
    ''' <summary>
    ''' Generic search titles in the document language. Import_Position keeps an imported search
    ''' title only where the description's own title is one of these two.
    ''' </summary>
    Private mSuchtitelSpezifikation As String
    Private mSuchtitelUebrige As String

    ''' <summary>
    ''' Set by Export_Initialize. When False, prices and amounts are left blank, and a position
    ''' price gets only the '+' sign.
    ''' </summary>
    Private mExport_MitPreisen As Boolean

    ''' <summary>
    ''' Header and trailer data. Import_Initialize fills it from the A and Z lines, and
    ''' Export_SIA451String writes it back into them, so it must be filled before exporting.
    ''' </summary>
    Public Info As New ProjektDokumentenInfos

    'Austauschdatei einlesen und Übersicht aller Normpositionen und Variablen erstellen
    Public Function Importdatei_AlleNormPosVar(ByVal Austauschdatei As String) As String

        ' Builds a summary of tab-separated values in LF lines: [A] holds the header fields, [B]
        ' the chapters, positions and variable numbers, [C] the cost-type structure and [D] the
        ' element structure, and [.] ends it. Any exception makes the whole result Nothing. So
        ' does a G3 line of a non-reserve position that does not belong to the last listed
        ' position.
        Dim KapPosAktuell As Integer
        Dim VarNrLetzte As Integer
        Dim boolReserve As Boolean

        Try
            'Austauschdatei lesen (Codepage 850) und in Zeilen aufteilen
            Dim Zeilen() As String = Split(My.Computer.FileSystem.ReadAllText(Austauschdatei, System.Text.Encoding.GetEncoding(850)), vbCrLf)
            Dim Spr As Integer = 0
            Dim sb As New System.Text.StringBuilder(10000)

            'Infosatz: A ----------------------------------------------------------
            sb.Append("[A]" & vbLf)
            If Mid(Zeilen(0), FP1, FL1) = "A" Then
                Dim strKY As String = Zeilen(0)
                sb.Append("ID" & vbTab & RTrim(Mid(strKY, FP24a, 15)) & vbLf)
                sb.Append("Bez" & vbTab & RTrim(Mid(strKY, FP24e, FL24e)) & vbLf)
                sb.Append("PID" & vbTab & RTrim(Mid(strKY, FP21, 11)) & vbLf)
                sb.Append("PBez" & vbTab & RTrim(Mid(strKY, FP23, FL23)) & vbLf)
                sb.Append("DokTyp" & vbTab & RTrim(Mid(strKY, FP13, FL13)) & vbLf)
                sb.Append("DokVer" & vbTab & p_SIA451Integer(Mid(strKY, FP20, FL20)) & vbLf)
                sb.Append("DokSpr" & vbTab & p_SIA451Integer(Mid(strKY, FP11, FL11)) & vbLf)
                ' Converts DDMMYY to a short date in the current culture, e.g. '150305' gives 15
                ' March 2005.
                sb.Append("DokDat" & vbTab & p_SIA451Datum(Mid(strKY, FP2, FL2)) & vbLf)
                sb.Append("DokHNr" & vbTab & p_SIA451Integer(Mid(strKY, FP16, 4)) & vbLf)
                sb.Append("DokUrh" & vbTab & RTrim(Mid(strKY, FP8, FL19)) & vbLf)
                sb.Append("DokBh" & vbTab & RTrim(Mid(strKY, FP6, FL19)) & vbLf)
                sb.Append("DevName" & vbTab & RTrim(Mid(strKY, FP24f, FL24f)) & vbLf)
                sb.Append("DevTel" & vbTab & RTrim(Mid(strKY, FP24g, FL24g)) & vbLf)
                sb.Append("App" & vbTab & RTrim(Mid(strKY, FP24h, FL24h)) & vbLf)
                Spr = CInt(Val(Mid(strKY, FP11, FL11).TrimEnd))
                If Spr < 1 Or Spr > 3 Then
                    Spr = 1
                End If
            End If

            'Abschlusssatz: Z -----------------------------------------------------
            If Mid(Zeilen(Zeilen.Length - 2), FP1, FL1) = "Z" Then
                ' Length - 2 skips the empty element that Split leaves when the file ends with
                ' CRLF. The Z fields go into the same [A] section, after the A fields.
                Dim strKZ As String = Zeilen(Zeilen.Length - 2)
                sb.Append("AbsID" & vbTab & RTrim(Mid(strKZ, FP6, FL19)) & vbLf)
                sb.Append("AbsName" & vbTab & RTrim(Mid(strKZ, FP24e, FL24e)) & vbLf)
                sb.Append("AbsTel" & vbTab & RTrim(Mid(strKZ, FP24f, FL24f)) & vbLf)
                sb.Append("AbsSachb" & vbTab & RTrim(Mid(strKZ, FP24g, FL24g)) & vbLf)
                sb.Append("AbsEmail" & vbTab & RTrim(Mid(strKZ, FP24h, FL24h)) & vbLf)
            End If

            'Kapitel, Positionen und Variablen ------------------------------------
            sb.Append("[B]")
            For Each strZeile As String In Zeilen
                ' Type letter plus the digit in column 42, e.g. 'G1' for a chapter, 'G2' for a
                ' position, 'G3' for a variable text line.
                Dim Satzart As String = Mid(strZeile, FP1, FL1) & Mid(strZeile, FP11, FL11)
                If Satzart = "G1" Then
                    Dim KapNr As Integer = CInt(Mid(strZeile, FP2a, FL2a))
                    ' Two-digit year with window 89: below it the year becomes 20xx, otherwise
                    ' 19xx. For example, '05' gives 2005 and '95' gives 1995.
                    Dim VersJahr As Integer = CInt(Mid(strZeile, FP2c, FL2c))
                    If VersJahr < 89 Then
                        VersJahr = 2000 + VersJahr
                    Else
                        VersJahr = 1900 + VersJahr
                    End If
                    sb.Append(vbLf & CStr(KapNr))
                    sb.Append(vbTab & CStr(VersJahr))
                    ' A chapter entry is number, full year and joined text, separated by tabs, on
                    ' a new line.
                    sb.Append(vbTab & p_Get_Text60_2x30(strZeile, Spr))
                ElseIf Satzart = "G2" Then
                    ' Chapter (3 digits) and position (6 digits) form one number, e.g. '241' and
                    ' '112300' give 241112300. Integer division and Mod by 1000000 split it back
                    ' into 241 and 112300 for the reserve check.
                    Dim KapPos As Integer = CInt(Mid(strZeile, FP2a, FL2a) & Mid(strZeile, FP3, FL3))
                    ' boolReserve keeps its value until the next G2 line, so the G3 lines of a
                    ' reserve position are skipped as well.
                    boolReserve = modLANLAVIK.IstReserveposition(KapPos \ 1000000, KapPos Mod 1000000)
                    If Not boolReserve Then
                        sb.Append(vbLf & CStr(KapPos))
                        KapPosAktuell = KapPos
                        VarNrLetzte = -1
                    End If
                ElseIf Satzart = "G3" AndAlso Not boolReserve Then
                    ' Variable lines are checked against the last listed position. A mismatch ends
                    ' the whole summary with Nothing.
                    Dim KapPosVar As Integer = CInt(Mid(strZeile, FP2a, FL2a) & Mid(strZeile, FP3, FL3))
                    Dim VarNr As Integer = CInt(Mid(strZeile, FP4, FL4))
                    If KapPosVar <> KapPosAktuell Then
                        Return Nothing
                    End If
                    ' A variable with several text lines has one G3 line per text line. Comparing
                    ' with VarNrLetzte lists each variable number once, tab-separated after its
                    ' position.
                    If VarNr <> VarNrLetzte Then
                        sb.Append(vbTab & CStr(VarNr))
                        VarNrLetzte = VarNr
                    End If
                End If
            Next

            'Kostenartengliederung ------------------------------------------------
            sb.Append(vbLf & "[C]")
            For Each strZeile As String In Zeilen
                Dim Satz As String = Mid(strZeile, FP1, FL1)
                ' Lists the B lines of area '001'. The B0 header gives 'KAG', the standard
                ' (columns 36-41) and the two-digit year. Every other line gives its code (columns
                ' 82-86) and its joined text.
                If Satz = "B" AndAlso Mid(strZeile, FP2a, FL2a) = "001" Then
                    If Mid(strZeile, FP11, FL11) = "0" Then
                        sb.Append(vbLf & "KAG")
                        sb.Append(vbTab & Mid(strZeile, FP10, FL10).TrimEnd)
                        sb.Append(vbTab & Mid(strZeile, FP2c, FL2c).TrimEnd)
                    Else
                        sb.Append(vbLf)
                        sb.Append(Mid(strZeile, FP21, FL21).TrimEnd)
                        sb.Append(vbTab & p_Get_Text60_2x30(strZeile, Spr))
                    End If
                End If
                ' Stops at the first line whose type letter sorts after 'B'. It therefore expects
                ' the B lines to come before any C, G, U and Z lines, with only the A line ahead
                ' of them.
                If Satz > "B" Then
                    Exit For
                End If
            Next

            'Elementgliederung ----------------------------------------------------
            sb.Append(vbLf & "[D]")
            For Each strZeile As String In Zeilen
                Dim Satz As String = Mid(strZeile, FP1, FL1)
                ' Same walk for area '003'. The header gives 'EGL' with standard and year; entries
                ' give code (columns 87-92), joined text and unit (columns 59-60).
                If Satz = "B" AndAlso Mid(strZeile, FP2a, FL2a) = "003" Then
                    If Mid(strZeile, FP11, FL11) = "0" Then
                        sb.Append(vbLf & "EGL")
                        sb.Append(vbTab & Mid(strZeile, FP10, FL10).TrimEnd)
                        sb.Append(vbTab & Mid(strZeile, FP2c, FL2c).TrimEnd)
                    Else
                        sb.Append(vbLf)
                        sb.Append(Mid(strZeile, FP22, FL22).TrimEnd)
                        sb.Append(vbTab & p_Get_Text60_2x30(strZeile, Spr))
                        sb.Append(vbTab & Mid(strZeile, FP16, FL16).TrimEnd)
                    End If
                End If
                If Satz > "B" Then
                    Exit For
                End If
            Next

            sb.Append(vbLf & "[.]")
            Return sb.ToString

        Catch ex As Exception
            ' Any failure yields Nothing instead of a partial summary, e.g. an unreadable file or
            ' a non-numeric chapter or position field reaching CInt.
            Return Nothing
        End Try

    End Function

    'Ganzzahl aus SIA451-Feld --------------------------------------------------
    Private Function p_SIA451Integer(ByVal Value As String) As String
        ' Blank or non-numeric input gives ''. Otherwise CInt drops leading zeros, e.g. '0012'
        ' gives '12'.
        Try
            If Not String.IsNullOrWhiteSpace(Value) Then
                Return CStr(CInt(Value))
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    'Datum aus SIA451-Feld (TTMMJJ) --------------------------------------------
    Private Function p_SIA451Datum(ByVal Value As String) As String
        ' Expects DDMMYY at positions 1-2, 3-4 and 5-6. A blank or non-numeric part makes the
        ' function return ''.
        Try
            Dim Tag As Integer = CInt(Mid(Value, 1, 2))
            Dim Monat As Integer = CInt(Mid(Value, 3, 2))
            Dim Jahr As Integer = CInt(Mid(Value, 5, 2))
            ' Same 89 window as the chapter years: '88' gives 2088 and '89' gives 1989.
            If Jahr < 89 Then
                Jahr = 2000 + Jahr
            Else
                Jahr = 1900 + Jahr
            End If
            Return DateSerial(Jahr, Monat, Tag).ToString("d")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    'Letzter Fehler ------------------------------------------------------------
    Public ReadOnly Property LetzterFehler() As Integer
        Get
            ' 0 after most successful calls. 1 while Import_Initialize has rejected the input.
            Return mLetzterFehler
        End Get
    End Property

    'Letzter Fehlertext --------------------------------------------------------
    Default Public ReadOnly Property LetzterFehlertext(ByVal Sprachcode As Integer) As String
        Get
            ' The language code argument is not used; the text stored by Import_Initialize is
            ' returned as it is.
            Return mLetzterFehlertext
        End Get
    End Property

    'SME-Objekt ----------------------------------------------------------------
    Public WriteOnly Property SME() As clsIfA92_SME
        Set(ByVal Value As clsIfA92_SME)
            ' Needed by the import side. Import_Kapitel asks it whether a chapter exists,
            ' Import_Position asks for the description's search title, and p_ImportVariable asks
            ' for the cursor point. Without it, those calls raise inside their Try blocks and
            ' return False.
            mSME = Value
        End Set
    End Property

    'SIA451-Zeile hinzufügen ---------------------------------------------------
    Private Sub p_SIA451ZeileHinzufügen(ByVal z As String)

        'Zeile hinzufügen
        SIA451ZeilenAnz += 1
        ' Each call copies both arrays one element larger, so SIA451GldIndex keeps the same length
        ' as SIA451Zeilen.
        ReDim Preserve SIA451Zeilen(SIA451ZeilenAnz - 1)
        SIA451Zeilen(SIA451ZeilenAnz - 1) = z

        'Keinen Gliederungsindex hinzufügen
        ReDim Preserve SIA451GldIndex(SIA451ZeilenAnz - 1)
        ' 0 means no ordering index. Structure, quantity and condition-structure exports overwrite
        ' it right after the call with 1 + their index.
        SIA451GldIndex(SIA451ZeilenAnz - 1) = 0

    End Sub

    'Text ----------------------------------------------------------------------
    Private Function p_Text(ByVal Text As String) As String

        ' Nothing becomes '', so the Mid statement replaces no characters and the field keeps its
        ' spaces. Text longer than a field is cut by that statement to the field length.
        If Not Text Is Nothing Then
            Return Text
        Else
            Return ""
        End If

    End Function

    'Zahl ----------------------------------------------------------------------
    Private Function p_Zahl(ByVal Zahl As Integer, ByVal Stellen As Integer) As String
        ' Left-pads with zeros, e.g. (5, 3) gives '005'. Longer results are kept whole here; the
        ' Mid statement that stores them keeps only the leading characters that fit.
        Return Zahl.ToString.PadLeft(Stellen, "0"c)
    End Function

    Private Function p_Zahl(ByVal Zahl As Double, ByVal Stellen As Integer, ByVal Nachkommastellen As Integer) As String

        Try
            ' Writes fixed point without a separator. The value is multiplied by 10 per decimal
            ' place, then CLng rounds it, with halves going to the even value. For example,
            ' 1250.75 with 12 digits and 2 decimals gives 125075, then '000000125075'.
            For n As Integer = 1 To Nachkommastellen
                Zahl *= 10
            Next
            Dim lngZahl As Long = CLng(Zahl)
            Return lngZahl.ToString.PadLeft(Stellen, "0"c)

        Catch ex As Exception

        End Try

        ' Reached when CLng fails, e.g. for values too large for Long. The field is then all
        ' zeros.
        Return New String("0"c, Stellen)

    End Function

    'ZahlVorzeichen ------------------------------------------------------------
    Private Function p_ZahlVorzeichen(ByVal Zahl As Double) As String
        ' Zero gets '+'. Callers write the absolute value into the following field.
        If Zahl >= 0 Then
            Return "+"
        Else
            Return "-"
        End If
    End Function

    'Datum ---------------------------------------------------------------------
    Private Function p_Datum(ByVal Datum As Date) As String
        ' Day, month and two-digit year, e.g. 15 March 2005 gives '150305'.
        Return Datum.ToString("ddMMyy")
    End Function

    Private Function p_Datum(ByVal Datum As String) As Date

        Try
            ' Blank text gives Nothing, the default Date. Nothing itself fails on Trim and ends in
            ' the Catch with the same result. Any length other than 6 also gives Nothing.
            If Datum.Trim = "" Then
                Return Nothing
            ElseIf Not Datum Is Nothing AndAlso Datum.Length = 6 Then
                ' The year is 2000 + yy unless that reaches 2089, then 100 less. So '88' gives
                ' 2088 and '89' gives 1989, matching the chapter-year window.
                Dim intJahr As Integer = 2000 + CInt(Datum.Substring(4, 2))
                If intJahr >= 2089 Then
                    intJahr -= 100
                End If
                ' DDMMYY with 0-based Substring: day from 0-1, month from 2-3.
                Return DateSerial(intJahr, CInt(Datum.Substring(2, 2)), CInt(Datum.Substring(0, 2)))
            End If

        Catch ex As Exception
        End Try

        Return Nothing

    End Function

    'Index ---------------------------------------------------------------------
    Private Function p_Index(ByVal Index As Integer) As String
        ' Eight digits so that indexes compare correctly as text. For example, 9 gives '00000009',
        ' which sorts before '00000010'.
        Return Index.ToString.PadLeft(8, "0"c)
    End Function

    'TextTrimedOrNothing -------------------------------------------------------
    Private Function p_TextTrimedOrNothing(ByVal Text As String) As String
        ' Only trailing spaces are removed; leading spaces stay. Nothing, empty and all-space
        ' input all give Nothing, which the readers treat as 'field not set'.
        If Not String.IsNullOrEmpty(Text) Then
            Dim strText As String = Text.TrimEnd
            If Not String.IsNullOrEmpty(strText) Then
                Return strText
            End If
        End If
        Return Nothing
    End Function

    'Zahl ----------------------------------------------------------------------
    Private Function p_Zahl(ByVal Text As String) As Integer
        Try
            ' Blank gives 0. Non-numeric text and Nothing also give 0 through the Catch, so
            ' missing numbers read as zero.
            If String.IsNullOrEmpty(Text.Trim()) Then
                Return 0
            Else
                Return CInt(Text)
            End If
        Catch
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Inverse of the fixed-point writer. The digits are read as a whole number and divided by 10
    ''' per decimal place, e.g. '000000125075' with 2 gives 1250.75. Blank or non-numeric text gives
    ''' 0.
    ''' </summary>
    Private Function p_Zahl(ByVal Text As String, ByVal Nachkommastellen As Integer) As Double
        Try
            If String.IsNullOrEmpty(Text.Trim()) Then
                Return 0
            Else
                Dim Value As Double = Val(CLng(Text))
                For i As Integer = 1 To Nachkommastellen
                    Value /= 10
                Next
                Return Value
            End If
        Catch
        End Try
        Return 0
    End Function

    'Universalschlüssel der SIA451-Zeile ---------------------------------------
    Private Function p_UniversalschlüsselSIA451(ByVal SIA451Zeile As String) As String
        ' Padding to 256 gives every part its full width even for trimmed lines, so two keys line
        ' up field by field. The key joins type, area or chapter, position, the KAG, OGL, PSL,
        ' EGL, ET, AV group and variant codes, column 42, variable group, line number and price
        ' link.
        Dim strSIA As String = SIA451Zeile.PadRight(256)
        Return "" _
               & Mid(strSIA, FP1, FL1) _
               & Mid(strSIA, FP2a, FL2a) _
               & Mid(strSIA, FP3, FL3) _
               & Mid(strSIA, FP21, FL21) _
               & Mid(strSIA, FP6, FL6) _
               & Mid(strSIA, FP7, FL7) _
               & Mid(strSIA, FP22, FL22) _
               & Mid(strSIA, FP24b, FL24b) _
               & Mid(strSIA, FP8, FL8) _
               & Mid(strSIA, FP9, FL9) _
               & Mid(strSIA, FP11, FL11) _
               & Mid(strSIA, FP4, FL4) _
               & Mid(strSIA, FP5, FL5) _
               & Mid(strSIA, FP24a, FL24a)
    End Function

#Region "Export"

    ''' <summary>
    ''' Starts an export. With the count at 0, the first append shrinks the arrays to one element.
    ''' The A line therefore lands at index 0 and the Z line at index 1, where Export_SIA451String
    ''' fills them. These two lines are 256 characters wide; the lines appended later by the Export_
    ''' methods are 167.
    ''' </summary>
    Public Sub Export_Initialize(ByVal MitPreisen As Boolean)

        Dim strZeile As String

        'Mit Preisen ja/nein
        mExport_MitPreisen = MitPreisen

        'Keine SIA451-Zeilen
        SIA451ZeilenAnz = 0

        'Kopfzeile einfügen ----------------------------------------------------
        strZeile = Space(256)
        Mid(strZeile, FP1, FL1) = "A"
        Mid(strZeile, FP3, FL3) = Schnittstellenversion
        Mid(strZeile, FP4, FL4) = Schnittstellenrevision
        ' Value 1 as twelve digits in columns 63-74, i.e. '000000000001'. The Z line gets the
        ' same.
        Mid(strZeile, FP19, FL19) = p_Zahl(1, FL19)
        p_SIA451ZeileHinzufügen(strZeile)

        'Schlusszeile einfügen -------------------------------------------------
        strZeile = Space(256)
        ' The Z line carries '-' in column 62. Export_SIA451String later adds the line count in
        ' columns 46-58.
        Mid(strZeile, FP1, FL1) = "Z"
        Mid(strZeile, FP18, FL18) = "-"
        Mid(strZeile, FP19, FL19) = p_Zahl(1, FL19)
        p_SIA451ZeileHinzufügen(strZeile)

        'Zurücksetzen der Fehler
        mLetzterFehler = 0
        mLetzterFehlertext = ""

    End Sub

    ''' <summary>
    ''' Appends a G1 chapter line and remembers chapter, year and language for later lines. Like
    ''' every Boolean Export_ method it returns False in every case, so the result carries no
    ''' success information.
    ''' </summary>
    Public Function Export_Kapitel(ByVal KapNr As Integer, ByVal VersJahr As Integer, ByVal Text As String) As Boolean

        Dim strZeile As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        'Merken der Informationen für spätere Exporte
        KapNrAktuell = KapNr
        KapVersAktuell = VersJahr
        KapSprAktuell = Info.Sprachcode

        'Vorbereiten der Gliederungszeile
        Dim Gliederungsart As String = "G"
        Dim Gliederungsnummer As String = "1"
        Dim KapitelnummerPNr As String = p_Zahl(KapNr, 3)
        ' Only the last two digits are written, e.g. 2019 gives '19'. Import_Kapitel restores the
        ' century through its 89 window.
        Dim Versionsjahr As String = p_Zahl(VersJahr Mod 100, 2)

        'Einfügen der Gliederungszeile
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = Gliederungsart
        Mid(strZeile, FP11, FL11) = Gliederungsnummer
        ' FP2 with length FL2a covers columns 2-4, the same columns as FP2a.
        Mid(strZeile, FP2, FL2a) = KapitelnummerPNr
        Mid(strZeile, FP2c, FL2c) = Versionsjahr
        ' The text goes into two 30-character fields at columns 93 and 138, split by modLANLAVIK.
        p_Set_Text2x30(strZeile, Text)
        p_SIA451ZeileHinzufügen(strZeile)

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' Appends a G2 position line. PosNrAktuell is kept for the variable lines written next for
    ''' this position.
    ''' </summary>
    Public Function Export_Position(ByVal KapNr As Integer, ByVal PosNr As Integer, ByVal Suchtitel As String) As Boolean

        Dim strZeile As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        'Merken der Informationen für spätere Exporte
        KapNrAktuell = KapNr
        PosNrAktuell = PosNr

        'Vorbereiten der Gliederungszeile
        Dim Gliederungsart As String = "G"
        Dim Gliederungsnummer As String = "2"
        Dim KapitelnummerPNr As String = p_Zahl(KapNrAktuell, 3)
        Dim Positionsnummer As String = p_Zahl(PosNr, 6)
        Suchtitel = p_Text(Suchtitel)

        'Einfügen der Gliederungszeile: Gliederungsart, Gliederungsnummer, Kapitelnummer, Positionsnummer, Suchtitel
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = Gliederungsart
        Mid(strZeile, FP11, FL11) = Gliederungsnummer
        Mid(strZeile, FP2, FL2a) = KapitelnummerPNr
        ' Six-digit position in columns 8-13, e.g. 12300 gives '012300'.
        Mid(strZeile, FP3, FL3) = Positionsnummer
        ' Search title in columns 93-122. The Mid statement cuts anything beyond 30 characters.
        Mid(strZeile, FP23, FL23) = Suchtitel
        p_SIA451ZeileHinzufügen(strZeile)

        'Ergebnis
        Return False

    End Function

    Public Function Export_Variable(ByVal KapNr As Integer, ByVal PosNr As Integer,
                                    ByVal VarNr As Integer, ByVal TextML As String,
                                    ByVal EinfügepunktUnternehmertext As Integer,
                                    ByVal Alternativgruppe As Integer,
                                    ByVal Alternativvariablenauswahl As Boolean,
                                    ByVal NPKeZeile As Integer, ByVal NPKeSpalte As Integer) As Boolean

        Dim aryText() As String
        Dim UnterneZeile As Integer = 0
        Dim UntersCol As Integer = 0
        Dim UntertextZeile As Boolean

        'Merken der Informationen für spätere Exporte
        KapNrAktuell = KapNr
        PosNrAktuell = PosNr
        VarNrAktuell = VarNr

        'Hat die Variable einen Text?
        If Not TextML Is Nothing Then
            ' Text lines are separated by LF. A Nothing text has no lines here; the helper below
            ' gives it one.
            aryText = Split(TextML, vbLf)
        Else
            aryText = Nothing
        End If

        'Bestimmung der Zeilennummer, in der der Cursor stehen soll
        Call p_ExportVariable_Text_und_EPktUnternehmer(aryText, NPKeZeile, NPKeSpalte, EinfügepunktUnternehmertext, UnterneZeile, UntersCol)

        'Hat der Unternehmertext eine Einfügemarke?
        UntertextZeile = False
        ' The point is kept only if it fits the fields: a two-digit line number (1-99) and the
        ' 30-character text width (column 1-30). Otherwise no point is written.
        If UnterneZeile >= 1 And UnterneZeile <= 99 And UntersCol >= 1 And UntersCol <= 30 Then
            UntertextZeile = True
        Else
            UnterneZeile = 0
            UntersCol = 0
        End If

        'Einfügen der Variablenzeile
        Dim ZeileSpalte As Integer
        Dim ErsteZeile As String
        ZeileSpalte = 0
        If UnterneZeile = 1 Then
            ZeileSpalte = UntersCol
            UntertextZeile = False
        End If
        If aryText IsNot Nothing AndAlso aryText.Length > 0 Then
            ErsteZeile = aryText(0)
        Else
            ErsteZeile = ""
        End If
        p_ExportVariable(VarNr, ErsteZeile, ZeileSpalte, Alternativgruppe, Alternativvariablenauswahl)

        'Einfügen der Variablentextzeilen
        If Not aryText Is Nothing AndAlso aryText.Length > 1 Then
            ' File line numbers start at 1 and the array at 0, hence aryText(intZi - 1).
            For intZi As Integer = 2 To aryText.Length
                ZeileSpalte = 0
                ' Only the line that holds the point gets the column; the flag is cleared after
                ' it.
                If UntertextZeile And (UnterneZeile = intZi) Then
                    ZeileSpalte = UntersCol
                    UntertextZeile = False
                End If
                p_ExportVariableText(intZi, aryText(intZi - 1), NPKeZeile, NPKeSpalte, ZeileSpalte)
            Next
        End If

        'Liegt der Einfügepunkt hinter den Textzeilen? (Wenn ja: eine leere Zeile mit dem Einfügepunkt einfügen)
        If UntertextZeile Then
            p_ExportVariableText(UnterneZeile, "", NPKeZeile, NPKeSpalte, UntersCol)
        End If

        'Ergebnis
        Return False

    End Function

    'Einfügen der Variablenzeile -----------------------------------------------
    Private Function p_ExportVariable(ByVal VarNr As Integer, ByVal Text As String, ByVal EinfügepunktUText As Integer, ByVal Alternativgruppe As Integer, ByVal Alternativvariablenauswahl As Boolean) As Boolean

        ' Writes the variable's first text line with line number '01', using the stored chapter
        ' and position. The insertion column goes to columns 136-137 and the alternative selection
        ' to column 135.
        Dim strZeile As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        'Vorbereiten der Gliederungszeile
        Dim Gliederungsart As String = "G"
        Dim Gliederungsnummer As String = "3"
        Dim KapitelnummerPNr As String = p_Zahl(KapNrAktuell, 3)
        Dim Positionsnummer As String = p_Zahl(PosNrAktuell, 6)
        Dim Variantengruppennummer As String = p_Zahl(VarNr, 2)
        Dim Folgenummer As String = p_Zahl(1, 2)      'Folgenummer der Textzeile
        Text = p_Text(Text)

        'Einfügen der Gliederungszeile
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = Gliederungsart
        Mid(strZeile, FP11, FL11) = Gliederungsnummer
        Mid(strZeile, FP2, FL2a) = KapitelnummerPNr
        Mid(strZeile, FP3, FL3) = Positionsnummer
        Mid(strZeile, FP4, FL4) = Variantengruppennummer
        Mid(strZeile, FP5, FL5) = Folgenummer
        Mid(strZeile, FP23, FL23) = Text
        If EinfügepunktUText > 0 Then
            Mid(strZeile, FP24d, FL24d) = p_Zahl(EinfügepunktUText, FL24d)
        End If
        If Alternativvariablenauswahl Then
            Mid(strZeile, FP24c, FL24c) = "+"
        End If
        If Alternativgruppe > 0 Then
            ' Group 1 to 26 as the letter "A" to "Z" in column 43, as Import_Variable reads it.
            Mid(strZeile, FP12, FL12) = Chr(64 + Alternativgruppe)
        End If
        p_SIA451ZeileHinzufügen(strZeile)

        'Ergebnis
        Return False

    End Function

    'Einfügen einer Variablentextzeile -----------------------------------------
    Private Function p_ExportVariableText(ByVal ZeiNr As Integer, ByVal Text As String,
                                          ByVal NPKeZeile As Integer, ByVal NPKeSpalte As Integer,
                                          ByVal EinfügepunktUText As Integer) As Boolean

        Dim strZeile As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        'Leerzeilen vor der NP-Key-Cursor-Zeile auslassen
        If ZeiNr > 1 AndAlso String.IsNullOrEmpty(Text) And EinfügepunktUText = 0 AndAlso ZeiNr < NPKeZeile Then
            ' Empty lines above the cursor line come only from the shift in
            ' p_ExportVariable_Text_und_EPktUnternehmer and are not written. On import,
            ' p_ImportVariable gets them back as Nothing entries for the missing line numbers and
            ' then removes them again.
            Return False
        End If

        'Vorbereiten der Gliederungszeile
        Dim Gliederungsart As String = "G"
        Dim Gliederungsnummer As String = "3"
        Dim KapitelnummerPNr As String = p_Zahl(KapNrAktuell, 3)
        Dim Positionsnummer As String = p_Zahl(PosNrAktuell, 6)
        Dim Variantengruppennummer As String = p_Zahl(VarNrAktuell, 2)
        ' Line number as two digits, e.g. 3 gives '03'. It orders the text lines of one variable
        ' in the sort key.
        Dim Variantenzeilennummer As String = p_Zahl(ZeiNr, 2)
        Text = p_Text(Text)

        'Einfügen der Gliederungszeile: Gliederungsart, Gliederungsnummer, Kapitelnummer, Positionsnummer...
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = Gliederungsart
        Mid(strZeile, FP11, FL11) = Gliederungsnummer
        Mid(strZeile, FP2, FL2a) = KapitelnummerPNr
        Mid(strZeile, FP3, FL3) = Positionsnummer
        Mid(strZeile, FP4, FL4) = Variantengruppennummer
        Mid(strZeile, FP5, FL5) = Variantenzeilennummer
        Mid(strZeile, FP23, FL23) = Text

        'Einfügepunkt Unternehmertext
        If EinfügepunktUText > 0 Then
            Mid(strZeile, FP24d, FL24d) = p_Zahl(EinfügepunktUText, FL24d)
        End If
        p_SIA451ZeileHinzufügen(strZeile)

        'Ergebnis
        Return False

    End Function

    'Export_Variable, Textanpassung und Einfügepunkt Unternehmertext -----------
    Private Sub p_ExportVariable_Text_und_EPktUnternehmer(ByRef Texte() As String, ByVal NPKeZeile As Integer, ByVal NPKeSpalte As Integer, ByVal EinfügepunktUnternehmertext As Integer,
                                                          ByRef EinfügepunktUnternehmertextZeileNr As Integer, ByRef EinfügepunktUnternehmertextSpalteNr As Integer)

        ' Moves the text so it starts at the cursor point, and turns the Unternehmertext offset
        ' into a line and column. The offset counts characters from the cursor through the text,
        ' with each line end as one character: 1 is the cursor itself, 2 the next character, and 0
        ' means no point. An exception leaves both outputs unchanged, i.e. 0 for the caller.
        Try
            'Leerer Variablentext
            If Texte Is Nothing OrElse Texte.Length = 0 Then
                ' A Nothing or empty text becomes one Nothing line, so the indexing below has an
                ' element.
                ReDim Preserve Texte(0)
            End If

            'Einfügen der Zeilen vor dem NP-Key-Cursor
            If NPKeZeile > 1 Then

                'Anzahl der leeren Zeilen
                Dim Anz As Integer = NPKeZeile - 1

                'Zeilen am Ende des Arrays hinzufügen, in die die Texte verschoben werden können
                ReDim Preserve Texte(Texte.Length + Anz - 1)

                'Zeilen verschieben
                For intNeueZeile As Integer = Texte.Length - 1 To Anz Step -1     'die Verschiebung von unten nach oben starten
                    ' With NPKeZeile 2 the array grows by one and every line moves down one place,
                    ' so ['abc'] becomes [Nothing, 'abc']. Copying from the bottom up avoids
                    ' overwriting lines not yet moved.
                    Texte(intNeueZeile) = Texte(intNeueZeile - Anz)
                Next

                'Hinzufügen der neuen leeren Zeilen am Anfang des Arrays
                For intNeueZeile As Integer = 0 To (Anz - 1)
                    ' The freed leading lines become Nothing; they are the empty lines above the
                    ' cursor.
                    Texte(intNeueZeile) = Nothing
                Next
            End If

            'Einfügen von Leerschlägen vor der NP-Key-Spalte
            If NPKeSpalte > 1 Then
                ' Indents the cursor line, e.g. NPKeSpalte 5 puts four spaces before 'abc', so the
                ' text starts at the cursor column.
                Texte(NPKeZeile - 1) = Space(NPKeSpalte - 1) & Texte(NPKeZeile - 1)
            End If

            '=== Bestimmung der Zeilennummer, in der der Unternehmertext-Cursor stehen soll
            If EinfügepunktUnternehmertext = 0 Then '--------------------------------------- Kein Einfügekennzeichen 
                ' Offset 0: no point, and Texte keeps only the shift made above.
                EinfügepunktUnternehmertextZeileNr = 0
                EinfügepunktUnternehmertextSpalteNr = 0
                Exit Sub

            ElseIf EinfügepunktUnternehmertext = 1 Then '----------------------------------- Einfügepunkt am NP-Key-Cursor
                ' Offset 1 is the cursor point itself, so no counting is needed.
                EinfügepunktUnternehmertextZeileNr = NPKeZeile
                EinfügepunktUnternehmertextSpalteNr = NPKeSpalte
                Exit Sub
            End If

            'Textzeilen ergänzen, sodass mindestens NPKeZeile vorhanden ist
            Dim intAnzZeilen As Integer = 0
            ' The working copy gets at least NPKeZeile lines so that the cursor line exists.
            If Texte Is Nothing Then
                intAnzZeilen = NPKeZeile
            Else
                intAnzZeilen = Texte.Length
                If NPKeZeile > intAnzZeilen Then
                    intAnzZeilen = NPKeZeile
                End If
            End If

            Dim aryTexte(intAnzZeilen - 1) As String

            'Alle Textzeilen mit Leerschlägen verlängern
            For Zeilennummer As Integer = 0 To intAnzZeilen - 1
                If Not Texte Is Nothing AndAlso Zeilennummer < Texte.Length Then
                    ' Each line is padded with 30 spaces so a marker can go at any column up to
                    ' the text width.
                    aryTexte(Zeilennummer) = Texte(Zeilennummer) & Space(30)
                Else
                    aryTexte(Zeilennummer) = Space(30)
                End If
            Next

            '--- Zeichen am NP-Key-Cursor einsetzen und die Zeilen zu einem String zusammenfügen
            Mid(aryTexte(NPKeZeile - 1), NPKeSpalte, 1) = ChrW(1)
            ' The cursor marker ChrW(1) sits at the cursor point. Trailing spaces are then cut and
            ' the lines joined with LF, so counting through this string passes each line end as
            ' one character.
            Dim TzStr As String = ""
            For intI As Integer = 0 To aryTexte.Length - 1
                If intI < aryTexte.Length - 1 Then
                    TzStr = TzStr & RTrim(aryTexte(intI)) & vbLf
                Else
                    TzStr &= RTrim(aryTexte(intI))
                End If
            Next

            'Bestimmen der Position des Einfügepunkts
            Dim intNPK As Integer = InStr(TzStr, ChrW(1))
            ' Target position counted from the cursor. For example, a cursor at position 6 of the
            ' joined string with offset 3 gives position 8, two characters later.
            Dim intCur As Integer = intNPK + EinfügepunktUnternehmertext - 1

            ' A point past the end of the text is reached by padding with spaces, so it lands on
            ' the last line.
            If Len(TzStr) < intCur Then
                TzStr &= Space(intCur)
            End If

            ' ChrW(2) marks the point. After splitting, its line and column are searched for.
            Mid(TzStr, intCur, 1) = ChrW(2)

            'Textstring wieder in ein Textarray zerlegen
            aryTexte = Split(TzStr, vbLf)

            '--- Zeile und Spalte des Einfügekennzeichens suchen
            For intZi As Integer = 0 To aryTexte.Length - 1

                For intSp As Integer = 0 To aryTexte(intZi).Length - 1

                    If Mid(aryTexte(intZi), 1 + intSp, 1) = ChrW(2) Then

                        ' Converted to a 1-based line and column.
                        EinfügepunktUnternehmertextZeileNr = 1 + intZi
                        EinfügepunktUnternehmertextSpalteNr = 1 + intSp
                        Exit Sub

                    End If
                Next
            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Appends the G5 line of a position: unit in columns 59-60, price type in column 61, and the
    ''' price only when it belongs to the position rather than to its quantities.
    ''' </summary>
    Public Function Export_Leistungsposition(ByVal KapNr As Integer, ByVal PosNr As Integer, ByVal Mengeneinheit As String, ByVal PreisBeiTeilmengen As Boolean, ByVal Preis As Double, ByVal Preisart As String) As Boolean

        Dim strZeile As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        'Merken der Informationen für spätere Exporte
        KapNrAktuell = KapNr
        PosNrAktuell = PosNr

        'Vorbereiten der Gliederungszeile
        Dim Gliederungsart As String = "G"
        Dim Gliederungsnummer As String = "5"
        Dim KapitelnummerPNr As String = p_Zahl(KapNrAktuell, 3)
        Dim Positionsnummer As String = p_Zahl(PosNr, 6)
        Dim strMengeneinheit As String = p_Text(Mengeneinheit)

        'Einfügen der Gliederungszeile: Gliederungsart, Gliederungsnummer, KapitelnummerPNr, Positionsnummer, Mengeneinheit
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = Gliederungsart
        Mid(strZeile, FP11, FL11) = Gliederungsnummer
        Mid(strZeile, FP2, FL2a) = KapitelnummerPNr
        Mid(strZeile, FP3, FL3) = Positionsnummer
        Mid(strZeile, FP16, FL16) = strMengeneinheit
        Mid(strZeile, FP17, FL17) = Preisart

        'Leistungsposition ohne Teilmengen: Preis
        If Not PreisBeiTeilmengen Then
            ' With prices, the sign goes to column 62 and the amount to columns 63-74 as twelve
            ' digits with two decimals; the amount stays blank for 0. Without prices only '+' is
            ' written. Import_Leistungsposition reads a blank sign as 'price at the quantities',
            ' which is what a quantity-priced position leaves here.
            If mExport_MitPreisen Then
                Mid(strZeile, FP18, FL18) = p_ZahlVorzeichen(Preis)
                If Preis <> 0 Then
                    Mid(strZeile, FP19, FL19) = p_Zahl(Math.Abs(Preis), FL19, 2)
                End If
            Else
                Mid(strZeile, FP18, FL18) = "+"
            End If
        End If
        p_SIA451ZeileHinzufügen(strZeile)

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' Appends a G6 quantity line with quantity, optional price, structure codes, price link,
    ''' calculation values and running number. The ordering number 1 + Index keeps the quantities of
    ''' one position in the caller's order, since their keys are otherwise equal.
    ''' </summary>
    Public Function Export_Teilmenge(ByVal KapNr As Integer, ByVal PosNr As Integer, ByVal Index As Integer, ByVal PreisBeiTeilmengen As Boolean, ByVal Menge As Double, ByVal Mengenart As String, ByVal Preis As Double, ByVal Preisart As String, ByVal OGLCode As String, ByVal PSLCode As String, ByVal KAGCode As String, ByVal EGLCode As String, ByVal AVGrCode As String, ByVal AVarCode As String, ByVal ETCode As String, ByVal PrVB As Integer, ByVal VK As String, ByVal Laufnummer As Integer) As Boolean

        Dim strZeile As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        'Merken der Informationen für spätere Exporte
        KapNrAktuell = KapNr
        PosNrAktuell = PosNr

        'Vorbereiten der Gliederungszeile
        Dim Gliederungsart As String = "G"
        Dim Gliederungsnummer As String = "6"
        Dim KapitelnummerPNr As String = p_Zahl(KapNrAktuell, 3)
        Dim Positionsnummer As String = p_Zahl(PosNrAktuell, 6)
        ' An empty quantity type is written as 'A'; Import_Teilmenge turns 'A' back into Nothing.
        Dim strMengenart As String = "A"
        If Not String.IsNullOrEmpty(Mengenart) Then
            strMengenart = Mengenart
        End If

        'Einfügen der Gliederungszeile
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = Gliederungsart
        Mid(strZeile, FP11, FL11) = Gliederungsnummer
        Mid(strZeile, FP2, FL2a) = KapitelnummerPNr
        Mid(strZeile, FP3, FL3) = Positionsnummer
        Mid(strZeile, FP13, FL13) = strMengenart
        ' The quantity sign goes to column 45, and 13 digits with three decimals go to columns
        ' 46-58, e.g. 12.5 gives '0000000012500'. A quantity of 0 leaves both blank.
        If Menge <> 0 Then
            Mid(strZeile, FP14, FL14) = p_ZahlVorzeichen(Menge)
            Mid(strZeile, FP15, FL15) = p_Zahl(Math.Abs(Menge), FL15, 3)
        End If

        'Preis bei Teilmengen
        If PreisBeiTeilmengen AndAlso mExport_MitPreisen AndAlso Preis <> 0 Then
            ' Written only for a price kept at the quantities, with prices enabled and a non-zero
            ' value: price type, sign and a twelve-digit amount with two decimals.
            Mid(strZeile, FP17, FL17) = Preisart
            Mid(strZeile, FP18, FL18) = p_ZahlVorzeichen(Preis)
            Mid(strZeile, FP19, FL19) = p_Zahl(Math.Abs(Preis), FL19, 2)
        End If

        'Gliederungsangaben
        Mid(strZeile, FP6, FL6) = p_Text(OGLCode)
        Mid(strZeile, FP7, FL7) = p_Text(PSLCode)
        Mid(strZeile, FP21, FL21) = p_Text(KAGCode)
        Mid(strZeile, FP22, FL22) = p_Text(EGLCode)
        Mid(strZeile, FP8, FL8) = p_Text(AVGrCode)
        Mid(strZeile, FP9, FL9) = p_Text(AVarCode)

        'Weitere Gliederungsangaben
        Mid(strZeile, FP24b, FL24b) = p_Text(ETCode)

        'Preisverbindung
        If PrVB <> 0 Then
            ' Price link as six digits in columns 123-128, left blank for 0.
            Mid(strZeile, FP24a, FL24a) = p_Zahl(PrVB, FL24a)
        End If

        'Angaben für Kalkulation
        Mid(strZeile, FP10, FL10) = p_Text(VK)

        'Angaben für LANLAVIK-Kalkulation
        If Laufnummer <> 0 Then
            ' Running number as seven digits in columns 75-81, left blank for 0.
            Mid(strZeile, FP20, FL20) = p_Zahl(Laufnummer, FL20)
        End If
        p_SIA451ZeileHinzufügen(strZeile)
        ' 0 is reserved for 'no index', hence the + 1.
        SIA451GldIndex(SIA451ZeilenAnz - 1) = 1 + Index

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' Appends a G4 line with the structure codes of a position. ESpez puts '*' in column 135,
    ''' which p_ImportSIA451ZeileIstVorbemerkung reads as a special entry.
    ''' </summary>
    Public Function Export_VBGliederung(ByVal KapNr As Integer, ByVal PosNr As Integer, ByVal Index As Integer, ByVal OGLCode As String, ByVal PSLCode As String, ByVal KAGCode As String, ByVal EGLCode As String, ByVal AVGrCode As String, ByVal AVarCode As String, ByVal ETCode As String, ByVal ESpez As Boolean) As Boolean

        Dim strZeile As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        'Merken der Informationen für spätere Exporte
        KapNrAktuell = KapNr
        PosNrAktuell = PosNr

        'Vorbereiten der Gliederungszeile
        Dim Gliederungsart As String = "G"
        Dim Gliederungsnummer As String = "4"
        Dim KapitelnummerPNr As String = p_Zahl(KapNrAktuell, 3)
        Dim Positionsnummer As String = p_Zahl(PosNrAktuell, 6)

        'Einfügen der Gliederungszeile
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = Gliederungsart
        Mid(strZeile, FP11, FL11) = Gliederungsnummer
        Mid(strZeile, FP2, FL2a) = KapitelnummerPNr
        Mid(strZeile, FP3, FL3) = Positionsnummer
        Mid(strZeile, FP6, FL6) = p_Text(OGLCode)
        Mid(strZeile, FP7, FL7) = p_Text(PSLCode)
        Mid(strZeile, FP21, FL21) = p_Text(KAGCode)
        Mid(strZeile, FP22, FL22) = p_Text(EGLCode)
        Mid(strZeile, FP8, FL8) = p_Text(AVGrCode)
        Mid(strZeile, FP9, FL9) = p_Text(AVarCode)
        Mid(strZeile, FP24b, FL24b) = p_Text(ETCode)
        'Zusätzliche Gliederungsangaben
        If ESpez Then Mid(strZeile, FP24c, FL24c) = "*"

        p_SIA451ZeileHinzufügen(strZeile)
        ' The ordering number keeps several G4 lines of one position in the caller's order.
        SIA451GldIndex(SIA451ZeilenAnz - 1) = 1 + Index

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' Appends the C0 total line with condition ID '000'. With prices and a non-zero total, the
    ''' sign goes to column 45 and 15 digits with five decimals to columns 46-60, e.g. 1000.5 gives
    ''' '000000100050000'.
    ''' </summary>
    Public Function Export_Total(ByVal Totalbetrag As Double, ByVal Auszahlungsbetrag As Double) As Boolean

        Dim strZeile As String

        'Vorbereiten der Gliederungszeile
        Dim Gliederungsart As String = "C"
        Dim Gliederungsnummer As String = "0"
        Dim KondID As String = "000"

        'Einfügen der Gliederungszeile
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = Gliederungsart
        Mid(strZeile, FP11, FL11) = Gliederungsnummer
        Mid(strZeile, FP2, FL2a) = KondID
        If mExport_MitPreisen AndAlso Totalbetrag <> 0 Then
            'Totalbetrag
            Mid(strZeile, FP14, FL14) = p_ZahlVorzeichen(Totalbetrag)
            ' The amount field is 15 wide, starting at the same column as the 13-wide quantity
            ' field.
            Mid(strZeile, FP15, 15) = p_Zahl(Math.Abs(Totalbetrag), 15, 5)
        End If

        p_SIA451ZeileHinzufügen(strZeile)

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' Appends a C1 condition line: ID in columns 2-4, type digit in column 5, level in 6-7,
    ''' reference level in 16-17, then text, calculation type, value, payment term, the 'not
    ''' considered' flag and the reference amount.
    ''' </summary>
    Public Function Export_Kondition(ByVal KonditionsID As Integer, ByVal Stufe As Integer, ByVal Bezugsstufe As Integer, ByVal Konditionsart As Integer, ByVal Text As String, ByVal Berechnungsart As String, ByVal Konditionswert As Double, ByVal Zahlungsfrist As Integer, ByVal Bezugsbetrag As Double, ByVal NichtBerücksichtigt As Boolean) As Boolean

        Dim strZeile As String
        Dim arKonditionsart As Konditionsarten = CType(Konditionsart, Konditionsarten)
        Dim iPos As Integer

        'Vorbereiten der Gliederungszeile
        strZeile = Space(167)
        'Einfügen der Gliederungszeile: Gliederungsart, Gliederungsnummer, Stufe, Bezugsstufe, Konditionsart, KondID
        Mid(strZeile, FP1, FL1) = "C"
        Mid(strZeile, FP11, FL11) = "1"
        Mid(strZeile, FP2c, FL2c) = p_Zahl(Stufe, FL2c)
        Mid(strZeile, FP5, FL5) = p_Zahl(Bezugsstufe, FL5)
        ' The enum value is written as one digit, e.g. Skonto gives '3'.
        Mid(strZeile, FP2b, FL2b) = p_Zahl(CInt(arKonditionsart), FL2b)
        Mid(strZeile, FP2, FL2a) = p_Zahl(KonditionsID, FL2a)

        'Text und Suchtitel
        iPos = InStr(Text, vbTab)
        ' A tab splits the text: the part before it goes to columns 93-122 and the part after it
        ' to 138-167. Import_Kondition joins them back with a tab.
        If iPos = 0 Then
            Mid(strZeile, FP23, FL23) = p_Text(Text)
        Else
            Mid(strZeile, FP23, FL23) = p_Text(Left(Text, iPos - 1))
            Mid(strZeile, FP24e, FL24e) = p_Text(Mid(Text, iPos + 1))
        End If

        'Berechnungsart
        Mid(strZeile, FP13, FL13) = Berechnungsart 'von LANLAVIK her nicht von Beschreibungssprache abhängig
        ' For '%' or an empty type, the percentage goes out as a sign in column 75 and six digits
        ' with two decimals in 76-81, e.g. 2.5 gives '000250'. Any other type is an amount in
        ' columns 62-74.
        If Berechnungsart = "%" Or String.IsNullOrEmpty(Berechnungsart) Then
            'Konditionswert in Prozent
            Mid(strZeile, FP20, 1) = p_ZahlVorzeichen(Konditionswert)
            Mid(strZeile, FP20 + 1, 6) = p_Zahl(Math.Abs(Konditionswert), 6, 2)
        Else
            'Konditionswert als Betrag
            Mid(strZeile, FP18, FL18) = p_ZahlVorzeichen(Konditionswert)
            Mid(strZeile, FP19, FL19) = p_Zahl(Math.Abs(Konditionswert), FL19, 2)
        End If

        'Zahlungsfrist
        If arKonditionsart = Konditionsarten.Skonto Then
            ' Only discounts carry a payment term, as six digits in columns 36-41.
            Mid(strZeile, FP10, FL10) = p_Zahl(Math.Abs(Zahlungsfrist), FL10)
        End If

        'Nicht berücksichtigt
        If NichtBerücksichtigt Then
            ' '-' in column 61 marks a condition that is not taken into account; '+' marks the
            ' others.
            Mid(strZeile, FP17, FL17) = "-"
        Else
            Mid(strZeile, FP17, FL17) = "+"
        End If

        'Bezugsbetrag
        If mExport_MitPreisen AndAlso Bezugsbetrag <> 0 Then
            ' Reference amount written as in the total line: sign in column 45, 15 digits with
            ' five decimals from column 46.
            Mid(strZeile, FP14, FL14) = p_ZahlVorzeichen(Bezugsbetrag)
            Mid(strZeile, FP15, 15) = p_Zahl(Math.Abs(Bezugsbetrag), 15, 5)
        End If

        'Einfügen der Gliederungszeile
        p_SIA451ZeileHinzufügen(strZeile)

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' Appends a C5 line with the structure codes of a condition. The chapter number goes to
    ''' columns 8-10, and the ordering number keeps several C5 lines of one condition in the
    ''' caller's order.
    ''' </summary>
    Public Function Export_KonditionGliederung(ByVal KonditionsID As Integer, ByVal Index As Integer, ByVal OGLCode As String, ByVal PSLCode As String, ByVal KAGCode As String, ByVal EGLCode As String, ByVal AVGrCode As String, ByVal AVarCode As String, ByVal ETCode As String, ByVal Kapitelnummer As String) As Boolean

        'Vorbereiten der Gliederungszeile
        Dim strZeile As String = Space(167)
        'Einfügen der Gliederungszeile: Gliederungsart, Gliederungsnummer, KondID, OGL, PSL, KAG, EGL, AVGr, AVar, ET, Kapitelnummer
        Mid(strZeile, FP1, FL1) = "C"
        Mid(strZeile, FP11, FL11) = "5"
        Mid(strZeile, FP2, FL2a) = p_Zahl(KonditionsID, FL2a)
        Mid(strZeile, FP6, FL6) = p_Text(OGLCode)
        Mid(strZeile, FP7, FL7) = p_Text(PSLCode)
        Mid(strZeile, FP21, FL21) = p_Text(KAGCode)
        Mid(strZeile, FP22, FL22) = p_Text(EGLCode)
        Mid(strZeile, FP8, FL8) = p_Text(AVGrCode)
        Mid(strZeile, FP9, FL9) = p_Text(AVarCode)
        Mid(strZeile, FP24b, FL24b) = p_Text(ETCode)
        Mid(strZeile, FP3, 3) = p_Text(Kapitelnummer)
        p_SIA451ZeileHinzufügen(strZeile)
        SIA451GldIndex(SIA451ZeilenAnz - 1) = 1 + Index

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' B0 header of structure area '002' with the administrator in columns 63-74. Column 42 is part
    ''' of the sort key, so '0' places the header ahead of its area's entries.
    ''' </summary>
    Public Function Export_Gld_OGL(ByVal Verwalter As String) As Boolean

        Dim strZeile As String

        'Einfügen der B0-Zeile: Gliederungsart, Gliederungsnummer, Gliederungsbereich, Verwalter
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = "B"
        Mid(strZeile, FP11, FL11) = "0"
        Mid(strZeile, FP2, FL2a) = "002"
        Mid(strZeile, FP19, FL19) = p_Text(Verwalter)
        p_SIA451ZeileHinzufügen(strZeile)

        Return False

    End Function

    ''' <summary>
    ''' B2 entry of area '002': OGL code in columns 18-23, PSL code in 24-29 and a two-part text.
    ''' The ordering number keeps the caller's order of entries.
    ''' </summary>
    Public Function Export_Gld_OGLPos(ByVal Index As Integer, ByVal CodeOGL As String, ByVal CodePSL As String, ByVal Text As String) As Boolean

        Dim strZeile As String

        'Einfügen der B2-Zeile: Gliederungsart, Gliederungsnummer, Gliederungsbereich, CodeOGL, CodePSL, Text
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = "B"
        Mid(strZeile, FP11, FL11) = "2"
        Mid(strZeile, FP2, FL2a) = "002"
        Mid(strZeile, FP6, FL6) = p_Text(CodeOGL)
        Mid(strZeile, FP7, FL7) = p_Text(CodePSL)
        p_Set_Text2x30(strZeile, Text)

        p_SIA451ZeileHinzufügen(strZeile)
        SIA451GldIndex(SIA451ZeilenAnz - 1) = 1 + Index

        Return False

    End Function

    ''' <summary>
    ''' B0 header of area '001' with administrator, standard in columns 36-41 and two-digit year in
    ''' 6-7. The year is left blank when it is 0.
    ''' </summary>
    Public Function Export_Gld_KAG(ByVal Verwalter As String, ByVal Standard As String, ByVal Ausgabejahr As Integer) As Boolean

        Dim strZeile As String

        'Einfügen der B0-Zeile: Kopf Kostenartengliederung: Art, Nummer, Bereich, Verwalter, Standard, Ausgabejahr
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = "B"
        Mid(strZeile, FP11, FL11) = "0"
        Mid(strZeile, FP2, FL2a) = "001"
        Mid(strZeile, FP19, FL19) = p_Text(Verwalter)
        Mid(strZeile, FP10, FL10) = p_Text(Standard)
        If Ausgabejahr <> 0 Then
            Mid(strZeile, FP2c, FL2c) = p_Zahl(Ausgabejahr Mod 100, FL2c)
        End If
        p_SIA451ZeileHinzufügen(strZeile)

        Return False

    End Function

    ''' <summary>
    ''' B1 entry of area '001' with its code in columns 82-86 and a two-part text.
    ''' </summary>
    Public Function Export_Gld_KAGPos(ByVal Index As Integer, ByVal Code As String, ByVal Text As String) As Boolean

        Dim strZeile As String

        'Einfügen der B1-Zeile: Gliederungsangabe: Art, Nummer, Bereich, Code, Text
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = "B"
        Mid(strZeile, FP11, FL11) = "1"
        Mid(strZeile, FP2, FL2a) = "001"
        Mid(strZeile, FP21, FL21) = p_Text(Code)
        p_Set_Text2x30(strZeile, Text)
        p_SIA451ZeileHinzufügen(strZeile)
        SIA451GldIndex(SIA451ZeilenAnz - 1) = 1 + Index

        Return False

    End Function

    ''' <summary>
    ''' Same header layout as for area '001', but for area '003'.
    ''' </summary>
    Public Function Export_Gld_EGL(ByVal Verwalter As String, ByVal Standard As String, ByVal Ausgabejahr As Integer) As Boolean

        Dim strZeile As String

        'Einfügen der B0-Zeile: Kopf Elementgliederung: Art, Nummer, Bereich, Verwalter, Standard, Ausgabejahr
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = "B"
        Mid(strZeile, FP11, FL11) = "0"
        Mid(strZeile, FP2, FL2a) = "003"
        Mid(strZeile, FP19, FL19) = p_Text(Verwalter)
        Mid(strZeile, FP10, FL10) = p_Text(Standard)
        If Ausgabejahr <> 0 Then
            Mid(strZeile, FP2c, FL2c) = p_Zahl(Ausgabejahr Mod 100, FL2c)
        End If
        p_SIA451ZeileHinzufügen(strZeile)

        Return False

    End Function

    ''' <summary>
    ''' B3 entry of area '003': code in columns 87-92, two-part text, and unit in 59-60.
    ''' </summary>
    Public Function Export_Gld_EGLPos(ByVal Index As Integer, ByVal Code As String, ByVal Text As String, ByVal Mengeneinheit As String) As Boolean

        Dim strZeile As String

        'Einfügen der B3-Zeile: Gliederungsangabe: Art, Nummer, Bereich, Code, Text, Mengeneinheit
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = "B"
        Mid(strZeile, FP11, FL11) = "3"
        Mid(strZeile, FP2, FL2a) = "003"
        Mid(strZeile, FP22, FL22) = p_Text(Code)
        p_Set_Text2x30(strZeile, Text)
        Mid(strZeile, FP16, FL16) = p_Text(Mengeneinheit)

        p_SIA451ZeileHinzufügen(strZeile)
        SIA451GldIndex(SIA451ZeilenAnz - 1) = 1 + Index

        Return False

    End Function

    ''' <summary>
    ''' B0 header of area '005' with the administrator only.
    ''' </summary>
    Public Function Export_Gld_AV(ByVal Verwalter As String) As Boolean

        Dim strZeile As String

        '--- Einfügen der B0-Zeile: Art, Nummer, Bereich, Verwalter
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = "B"
        Mid(strZeile, FP11, FL11) = "0"
        Mid(strZeile, FP2, FL2a) = "005"
        Mid(strZeile, FP19, FL19) = p_Text(Verwalter)
        p_SIA451ZeileHinzufügen(strZeile)

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' Area '005' has two kinds of entry. Without a variant code, a B5 group line is written with
    ''' its primary variant in columns 135-137. With a variant code, a B6 variant line carries both
    ''' group and variant code. Both kinds take the ordering number.
    ''' </summary>
    Public Function Export_Gld_AVPos(ByVal Index As Integer, ByVal CodeGr As String, ByVal CodeVar As String, ByVal Text As String, ByVal CodePrimärvariante As String) As Boolean

        Dim strZeile As String

        strZeile = Space(167)
        If String.IsNullOrEmpty(CodeVar) Then

            'Einfügen der B5-Zeile: Art, Nummer, Bereich, CodeGr, Text, Primärvariante
            Mid(strZeile, FP1, FL1) = "B"
            Mid(strZeile, FP11, FL11) = "5"
            Mid(strZeile, FP2, FL2a) = "005"
            Mid(strZeile, FP8, FL8) = p_Text(CodeGr)
            p_Set_Text2x30(strZeile, Text)
            Mid(strZeile, FP24c, 3) = p_Text(CodePrimärvariante)

        Else

            'Einfügen der B6-Zeile: Art, Nummer, Bereich, CodeGr, CodeVar, Text
            Mid(strZeile, FP1, FL1) = "B"
            Mid(strZeile, FP11, FL11) = "6"
            Mid(strZeile, FP2, FL2a) = "005"
            Mid(strZeile, FP8, FL8) = p_Text(CodeGr)
            Mid(strZeile, FP9, FL9) = p_Text(CodeVar)
            p_Set_Text2x30(strZeile, Text)
        End If

        p_SIA451ZeileHinzufügen(strZeile)
        SIA451GldIndex(SIA451ZeilenAnz - 1) = 1 + Index

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' B0 header of area '004' with the administrator only.
    ''' </summary>
    Public Function Export_Gld_ET(ByVal Verwalter As String) As Boolean

        Dim strZeile As String

        '--- Einfügen der B0-Zeile: Art, Nummer, Bereich, Verwalter
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = "B"
        Mid(strZeile, FP11, FL11) = "0"
        Mid(strZeile, FP2, FL2a) = "004"
        Mid(strZeile, FP19, FL19) = p_Text(Verwalter)
        p_SIA451ZeileHinzufügen(strZeile)

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' B4 entry of area '004' with its code in columns 129-134 and a two-part text.
    ''' </summary>
    Public Function Export_Gld_ETPos(ByVal Index As Integer, ByVal Code As String, ByVal Text As String) As Boolean

        Dim strZeile As String

        'Einfügen der B4-Zeile: Art, Nummer, Bereich, Code, Text
        strZeile = Space(167)
        Mid(strZeile, FP1, FL1) = "B"
        Mid(strZeile, FP11, FL11) = "4"
        Mid(strZeile, FP2, FL2a) = "004"
        Mid(strZeile, FP24b, FL24b) = p_Text(Code)
        p_Set_Text2x30(strZeile, Text)
        p_SIA451ZeileHinzufügen(strZeile)
        SIA451GldIndex(SIA451ZeilenAnz - 1) = 1 + Index

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' Completes and returns the export. It fills the A and Z lines from Info, sorts all lines by a
    ''' key built from their fields and joins them with CRLF. The result ends with a CRLF, which
    ''' Import_Initialize strips again.
    ''' </summary>
    Public Function Export_SIA451String() As String

        Dim sortString As String()        'Universalschlüssel je SIA451-Zeile, bestimmt die Reihenfolge der Zeilen
        Dim Info As ProjektDokumentenInfos = Me.Info

        'Infosatz: A --------------------------------------------------------------------------------------------------------------
        Dim zA As String = SIA451Zeilen(0)
        ' Dates go out as DDMMYY through p_Datum.
        Mid(zA, FP2, FL2) = p_Datum(Info.DokumentBezugsdatum)
        Mid(zA, FP6, FL19) = p_Text(Info.Bauherr)
        Mid(zA, FP8, FL19) = p_Text(Info.DokumentUrheber)
        Mid(zA, FP11, FL11) = p_Zahl(Info.Sprachcode, FL11)
        Mid(zA, FP12, FL12) = p_Text(Info.StellungZurVorversion)
        Mid(zA, FP13, FL13) = p_Text(Info.DokumentTyp)
        Mid(zA, FP14, FL14) = p_Text(Info.DokumentStatus)
        Mid(zA, FP15, FL15) = p_Text(Info.VergabeeinheitCode)
        ' Some fields are wider than their FL constant: four digits from column 59, eleven
        ' characters from 82, fifteen from 123. Import_Initialize reads the same widths.
        Mid(zA, FP16, 4) = p_Zahl(Info.Hilfsnummerierung, 4)
        Mid(zA, FP20, FL20) = p_Zahl(Info.DokumentVersion, FL20)
        Mid(zA, FP21, 11) = p_Text(Info.ProjektIdentifikation)
        Mid(zA, FP23, FL23) = p_Text(Info.ProjektBezeichnung)
        Mid(zA, FP24a, 15) = p_Text(Info.DokumentIdentifikation)
        Mid(zA, FP24e, FL24e) = p_Text(Info.VergabeeinheitBezeichnung)
        Mid(zA, FP24f, FL24f) = p_Text(Info.SWHerstellerName)
        Mid(zA, FP24g, FL24g) = p_Text(Info.SWHerstellerTelefon)
        Mid(zA, FP24h, FL24h) = p_Text(Info.ProgrammVersion)
        Mid(zA, FP24i, FL24i) = p_Text(Info.ProgrammExtraInfo)

        'Abschlusssatz: Z ---------------------------------------------------------------------------------------------------------
        Dim zZ As String = SIA451Zeilen(1)
        Mid(zZ, FP2, FL2) = p_Datum(Info.ExportDatum)
        Mid(zZ, FP3, FL3) = p_Datum(Info.DokumentErstellungsdatum)
        Mid(zZ, FP6, FL19) = p_Text(Info.AbsenderIdentifikation)
        Mid(zZ, FP8, FL19) = p_Text(Info.BezugsdokumentUrheber)
        ' Val reads the leading number of the stored text, so a non-numeric version becomes 0.
        Mid(zZ, FP20, FL20) = p_Zahl(CInt(Val(Info.BezugsdokumentVersion)), FL20)
        Mid(zZ, FP21, 11) = p_Text(Info.ProjektIdentifikation)
        Mid(zZ, FP23, FL23) = p_Text(Info.ProjektBezeichnung)
        Mid(zZ, FP24a, 15) = p_Text(Info.BezugsdokumentIdentifikation)
        Mid(zZ, FP24e, FL24e) = p_Text(Info.AbsenderName)
        Mid(zZ, FP24f, FL24f) = p_Text(Info.AbsenderTelefon)
        Mid(zZ, FP24g, FL24g) = p_Text(Info.AbsenderSachbearbeiter)
        ' The e-mail uses both the 30 and the 19 columns from 208, 49 in all.
        Mid(zZ, FP24h, FL24h + FL24i) = p_Text(Info.AbsenderEMail)
        ' Line count of the whole output, A and Z included, as 13 digits in columns 46-58.
        Mid(zZ, FP15, FL15) = p_Zahl(SIA451Zeilen.Length, FL15)

        ' The Mid statements changed only the local variables; storing them back puts the filled
        ' lines into the array.
        SIA451Zeilen(0) = zA
        SIA451Zeilen(1) = zZ

        '-- Zurücksetzen von Variablen
        Info = Nothing

        'SIA451-Zeilen sortieren ========================================================================================================================
        'Universalschlüssel-String-Array laden - - - - - - - - - - - - - - - - -
        ReDim sortString(SIA451ZeilenAnz - 1)
        ' Key: the type letter, then columns 2-4, 8-13, 42, 14-15 and 16-17, then the 8-digit
        ' ordering number when one is set. For a G3 line that is 'G', chapter, position, '3',
        ' variable group and line number, so the text lines of one variable follow each other in
        ' line order.
        For Zeilenindex As Integer = 0 To SIA451ZeilenAnz - 1
            Dim z As String = SIA451Zeilen(Zeilenindex)
            ' U lines get 'U', 14 spaces and their own index, so they keep their order of
            ' appending.
            If Mid(z, FP1, FL1) = "U" Then
                'U-Zeilen: Keine Universalschlüssel vorhanden
                sortString(Zeilenindex) = Mid(z, FP1, FL1) & Space(FP4) & p_Index(Zeilenindex)
            Else
                'Gliederungszeilen
                sortString(Zeilenindex) = Mid(z, FP1, FL1) _
                                & Mid(z, FP2a, FL2a) _
                                & Mid(z, FP3, FL3) _
                                & Mid(z, FP11, FL11) _
                                & Mid(z, FP4, FL4) _
                                & Mid(z, FP5, FL5)
                'Falls ein Gliederungsindex bekannt ist, wird er in den Sortierschlüssel gesetzt
                If SIA451GldIndex(Zeilenindex) > 0 Then
                    sortString(Zeilenindex) &= p_Index(SIA451GldIndex(Zeilenindex))
                End If
            End If

            ' Lines are trimmed after the key is built. The readers pad them again before taking
            ' fields.
            SIA451Zeilen(Zeilenindex) = SIA451Zeilen(Zeilenindex).TrimEnd
        Next

        '-- SIA451-Array nach Universalschlüssel sortieren
        Array.Sort(sortString, SIA451Zeilen)

        'SIA451-String erstellen
        Return Join(SIA451Zeilen, vbCrLf) & vbCrLf

    End Function

    ''' <summary>
    ''' Counterpart of p_Get_Text60_2x30: modLANLAVIK splits the text into the two 30-character fields.
    ''' </summary>
    Private Sub p_Set_Text2x30(ByRef Zeile As String, ByVal Text60 As String)
        Dim strText30_1 As String = Nothing
        Dim strText30_2 As String = Nothing
        Call modLANLAVIK.Text_60_nach_2x30(Text60, strText30_1, strText30_2)

        'Zeile ergänzen
        Mid(Zeile, FP23, FL23) = p_Text(strText30_1)
        Mid(Zeile, FP24e, FL24e) = p_Text(strText30_2)
    End Sub

#End Region

#Region "Import"

    ''' <summary>
    ''' Loads an exchange text for reading. It checks the structure, sorts the lines, finds the B,
    ''' C, G and U ranges, notes which structures are used, reads Info from the A and Z lines, sets
    ''' the language and resets the read cursors. It returns True only when every check passed;
    ''' False leaves error code 1 and its message.
    ''' </summary>
    Public Function Import_Initialize(ByVal SIA451String As String) As Boolean

        Dim strKY As String
        Dim strKZ As String

        'Ungültiger Aufbau ---------------------------------------------------------
        SIA451Zeilen = Nothing
        ' The error is set first so every early return below leaves it; only the success path
        ' clears it.
        SIA451ZeilenAnz = 0
        mLetzterFehler = 1
        mLetzterFehlertext = modDialogsprache.Txt("Kein SIA451-Protokoll")

        'Prüfen des Strings und Aufteilen in Einzelzeilen --------------------------
        If String.IsNullOrEmpty(SIA451String) Then
            Return False
        End If

        'Wenn der String mit CrLf endet, dann entferne diese 2 Zeichen
        If SIA451String.EndsWith(vbCrLf) Then
            ' The trailing CRLF that export adds would otherwise give an empty last element, and
            ' the Z check below needs the Z line last.
            SIA451String = SIA451String.Substring(0, SIA451String.Length - vbCrLf.Length)
        End If

        'Umbruch in SIA451-Zeilen
        SIA451Zeilen = Split(SIA451String, vbCrLf)
        SIA451ZeilenAnz = SIA451Zeilen.Length

        ' At least the A and the Z line are required.
        If SIA451ZeilenAnz < 2 Then
            Return False
        End If

        'Gliederungsindex
        ReDim Preserve SIA451GldIndex(SIA451ZeilenAnz - 1)
        ' File position + 1 becomes each line's ordering number, so lines with equal keys keep
        ' their file order in the sort.
        For I As Integer = 0 To SIA451ZeilenAnz - 1
            SIA451GldIndex(I) = 1 + I
        Next

        'Gemäss SIA Norm ist Infosatz erster Datensatz und Abschlussatz letzter Datensatz-----------------------------------------------------
        strKY = SIA451Zeilen(0).PadRight(256)
        ' Padding to 256 lets Mid return full-width fields even from short, trimmed lines.
        strKZ = SIA451Zeilen(SIA451ZeilenAnz - 1).PadRight(256)
        If Mid(strKY, FP1, FL1) <> "A" Then                                        'A-Satz als erster Satz ist Pflicht
            Return False
        End If

        ' The version in columns 8-13 must match exactly; the revision in columns 14-15 is not
        ' checked.
        If Mid(strKY, FP3, FL3) <> Schnittstellenversion Then                       'Schnittstellenversion prüfen
            Return False
        End If

        If Mid(strKZ, FP1, FL1) <> "Z" Then                                        'Abschlusssatz ist letzter Satz
            Return False
        End If

        'SIA451-Zeilen sortieren ---------------------------------------------------------------------------------------------------------------
        p_ImportSIA451String_Sortieren(p_TextTrimedOrNothing(Mid(strKY, FP24f, FL24f)))

        '- SIA451-Zeilen prüfen auf vorhandene Gliederungen
        Vorh_OGL = False
        Vorh_KAG = False
        Vorh_EGL = False
        Vorh_AV = False
        Vorh_ET = False

        Dim strZeile As String

        'Vorhandene Gliederungsbereiche -------------------------------------------------------------------------------------
        For Index As Integer = 1 To SIA451ZeilenAnz - 2
            ' Covers the lines between the first and the last one, i.e. all but A and Z after
            ' sorting. Padding to 167 gives every field its full width.
            strZeile = SIA451Zeilen(Index).PadRight(167)

            Select Case Mid(strZeile, FP1, FL1) & Mid(strZeile, FP11, FL11)
                ' In G4 and C5 lines '*' is a placeholder and does not count as a used structure.
                ' Each flag is examined only until it is first set.
                Case "G4", "C5"
                    '-- G4- und C5-Zeilen: "*" gilt als nicht vorhanden
                    If Not Vorh_OGL Then
                        Dim s As String = p_TextTrimedOrNothing(Mid(strZeile, FP6, FL6))
                        Vorh_OGL = (Not String.IsNullOrEmpty(s)) AndAlso s <> "*"
                    End If
                    If Not Vorh_KAG Then
                        Dim s As String = p_TextTrimedOrNothing(Mid(strZeile, FP21, FL21))
                        Vorh_KAG = (Not String.IsNullOrEmpty(s)) AndAlso s <> "*"
                    End If
                    If Not Vorh_EGL Then
                        Dim s As String = p_TextTrimedOrNothing(Mid(strZeile, FP22, FL22))
                        Vorh_EGL = (Not String.IsNullOrEmpty(s)) AndAlso s <> "*"
                    End If
                    If Not Vorh_AV Then
                        Dim s As String = p_TextTrimedOrNothing(Mid(strZeile, FP8, FL8))
                        Vorh_AV = (Not String.IsNullOrEmpty(s)) AndAlso s <> "*"
                    End If
                    If Not Vorh_ET Then
                        Dim s As String = p_TextTrimedOrNothing(Mid(strZeile, FP24b, FL24b))
                        Vorh_ET = (Not String.IsNullOrEmpty(s)) AndAlso s <> "*"
                    End If

                ' In G6 quantity lines any non-blank code counts, '*' included.
                Case "G6"
                    '-- G6
                    If Not Vorh_OGL Then
                        Dim s As String = p_TextTrimedOrNothing(Mid(strZeile, FP6, FL6))
                        Vorh_OGL = Not String.IsNullOrEmpty(s)
                    End If
                    If Not Vorh_KAG Then
                        Dim s As String = p_TextTrimedOrNothing(Mid(strZeile, FP21, FL21))
                        Vorh_KAG = Not String.IsNullOrEmpty(s)
                    End If
                    If Not Vorh_EGL Then
                        Dim s As String = p_TextTrimedOrNothing(Mid(strZeile, FP22, FL22))
                        Vorh_EGL = Not String.IsNullOrEmpty(s)
                    End If
                    If Not Vorh_AV Then
                        Dim s As String = p_TextTrimedOrNothing(Mid(strZeile, FP8, FL8))
                        Vorh_AV = Not String.IsNullOrEmpty(s)
                    End If
                    If Not Vorh_ET Then
                        Dim s As String = p_TextTrimedOrNothing(Mid(strZeile, FP24b, FL24b))
                        Vorh_ET = Not String.IsNullOrEmpty(s)
                    End If
            End Select
        Next

        'Fehler zurücksetzen
        mLetzterFehler = 0
        mLetzterFehlertext = ""

        With Me.Info
            'Infosatz: A --------------------------------------------------------------------------------------------------------------
            .DokumentBezugsdatum = p_Datum(Mid(strKY, FP2, FL2))                        'Bezugsdatum
            ' Blank text fields become Nothing, blank or non-numeric numbers 0, and blank or
            ' unreadable dates the default Date.
            .Bauherr = p_TextTrimedOrNothing(Mid(strKY, FP6, FL19))                     'Vergabestelle
            .DokumentUrheber = p_TextTrimedOrNothing(Mid(strKY, FP8, FL19))             'Autor
            .Sprachcode = p_Zahl(Mid(strKY, FP11, FL11))                                'Sprachcode
            .StellungZurVorversion = p_TextTrimedOrNothing(Mid(strKY, FP12, FL12))
            .DokumentTyp = p_TextTrimedOrNothing(Mid(strKY, FP13, FL13))
            .DokumentStatus = p_TextTrimedOrNothing(Mid(strKY, FP14, FL14))
            .VergabeeinheitCode = p_TextTrimedOrNothing(Mid(strKY, FP15, FL15))
            .Hilfsnummerierung = p_Zahl(Mid(strKY, FP16, 4))
            .DokumentVersion = p_Zahl(Mid(strKY, FP20, FL20))
            ' Project ID is 11 characters from column 82 and document ID 15 from column 123, wider
            ' than their FL constants, matching Export_SIA451String.
            .ProjektIdentifikation = p_TextTrimedOrNothing(Mid(strKY, FP21, 11))
            .ProjektBezeichnung = p_TextTrimedOrNothing(Mid(strKY, FP23, FL23))
            .DokumentIdentifikation = p_TextTrimedOrNothing(Mid(strKY, FP24a, 15))
            .VergabeeinheitBezeichnung = p_TextTrimedOrNothing(Mid(strKY, FP24e, FL24e))
            .SWHerstellerName = p_TextTrimedOrNothing(Mid(strKY, FP24f, FL24f))
            .SWHerstellerTelefon = p_TextTrimedOrNothing(Mid(strKY, FP24g, FL24g))
            .ProgrammVersion = p_TextTrimedOrNothing(Mid(strKY, FP24h, FL24h))
            .ProgrammExtraInfo = p_TextTrimedOrNothing(Mid(strKY, FP24i, FL24i))

            'Abschlusssatz: Z ---------------------------------------------------------------------------------------------------------
            .ExportDatum = p_Datum(Mid(strKZ, FP2, FL2))
            .DokumentErstellungsdatum = p_Datum(Mid(strKZ, FP3, FL3))
            .AbsenderIdentifikation = p_TextTrimedOrNothing(Mid(strKZ, FP6, FL19))
            .BezugsdokumentUrheber = p_TextTrimedOrNothing(Mid(strKZ, FP8, FL19))
            ' The reference document version stays text here; Export_SIA451String turns it back
            ' into a number with Val.
            .BezugsdokumentVersion = p_TextTrimedOrNothing(Mid(strKZ, FP20, FL20))
            .BezugsdokumentIdentifikation = p_TextTrimedOrNothing(Mid(strKZ, FP24a, 15))
            .AbsenderName = p_TextTrimedOrNothing(Mid(strKZ, FP24e, FL24e))
            .AbsenderTelefon = p_TextTrimedOrNothing(Mid(strKZ, FP24f, FL24f))
            .AbsenderSachbearbeiter = p_TextTrimedOrNothing(Mid(strKZ, FP24g, FL24g))
            ' Same 49 columns from 208 as the writer uses.
            .AbsenderEMail = p_TextTrimedOrNothing(Mid(strKZ, FP24h, FL24h + FL24i))
        End With

        'Sprache ------------------------------------------------------------------------------------------------------------------------
        mLANLAVIKSpr = Info.Sprachcode
        ' After clamping, one of the three cases below always sets the search titles.
        If mLANLAVIKSpr < 1 Or mLANLAVIKSpr > 3 Then mLANLAVIKSpr = 1

        'Suchtitelbezeichnungen setzen --------------------------------------------------------------------------------------------------
        Select Case mLANLAVIKSpr
            ' Generic search titles per language code 1, 2 and 3. Import_Position compares the
            ' description's title with these.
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

        'NR zurücksetzen --------------------------------------------------------------------------------------------------------------
        KapNrAktuell = -1
        ' -1 makes the first Import_Kapitel, Import_Position, Import_Variable, Import_VBGliederung
        ' or Import_Teilmenge, and Import_Kondition start at the beginning of their range.
        PosNrAktuell = -1
        VarNrAktuell = -1
        GldNrAktuell = -1
        KondStufeAktuell = -1

        'Ergebnis
        Return True

    End Function

    'SIA451-Zeilen ordnen und Bereiche bestimmen
    Private Sub p_ImportSIA451String_Sortieren(ByVal SWHaus As String)

        'Sortieren nach Universalschlüssel
        p_ImportSIA451String_SortierenX()

        'Bereiche bestimmen
        p_ImportSIA451String_SortierenBereich("B", SIA451zi_Bvon, SIA451zi_Bbis)
        ' The ranges are taken after sorting, when each letter's lines form one block. The C block
        ' is then re-sorted on its own below.
        p_ImportSIA451String_SortierenBereich("C", SIA451zi_Cvon, SIA451zi_Cbis)
        p_ImportSIA451String_SortierenBereich("G", SIA451zi_Gvon, SIA451zi_Gbis)
        p_ImportSIA451String_SortierenBereich("U", SIA451zi_Uvon, SIA451zi_Ubis)

        'Andere Sortierung für die C-Zeilen
        If SIA451zi_Cvon > 0 And SIA451zi_Cvon < SIA451zi_Cbis Then
            ' Second key for the C block, used when it has at least two lines. The total line C0
            ' gets '' and goes first. A C1 line sorts by level, then ID. A C5 line takes the level
            ' of the C1 line seen last before it, and '5' follows '1', so it stays right behind
            ' its condition.
            Dim s() As String = New String(SIA451ZeilenAnz - 1) {}
            Dim StufeAktuell As String = ""
            For ZIurs As Integer = SIA451zi_Cvon To SIA451zi_Cbis
                Dim z As String = SIA451Zeilen(ZIurs).PadRight(167)
                Dim Gliederungsnummer As String = Mid(z, FP11, FL11)
                Dim Stufe As String = Mid(z, FP2c, FL2c)
                Dim KondID As String = Mid(z, FP2a, FL2a)
                Select Case Gliederungsnummer
                    Case "0"
                        'Total zuerst
                        s(ZIurs) = ""

                    Case "1"
                        '-- C1-Satz: nach Stufe
                        s(ZIurs) = Stufe & KondID & Gliederungsnummer & p_Index(ZIurs)
                        StufeAktuell = Stufe

                    Case "5"
                        '-- C5-Satz: nach der zugehörigen C1-Zeile
                        s(ZIurs) = StufeAktuell & KondID & Gliederungsnummer & p_Index(ZIurs)
                End Select
            Next
            ' Sorts only the C block in place. For example, C1 lines at levels '02' and '01' swap,
            ' so the '01' condition and its C5 lines come first.
            Array.Sort(s, SIA451Zeilen, SIA451zi_Cvon, SIA451zi_Cbis - SIA451zi_Cvon + 1)
        End If

    End Sub

    ''' <summary>
    ''' Finds the first run of lines starting with the letter, searching after the A line. von is
    ''' its first index and bis the line before the first non-matching line; both stay 0 when no
    ''' line starts with the letter. It relies on the sort having put each letter's lines together.
    ''' </summary>
    Private Sub p_ImportSIA451String_SortierenBereich(ByVal Bereich As String, ByRef von As Integer, ByRef bis As Integer)
        von = 0
        bis = 0
        For Index As Integer = 1 To SIA451ZeilenAnz - 1
            If SIA451Zeilen(Index).StartsWith(Bereich) Then
                von = Index
                For Index2 As Integer = Index + 1 To SIA451ZeilenAnz - 1
                    If Not SIA451Zeilen(Index2).StartsWith(Bereich) Then
                        bis = Index2 - 1
                        Exit Sub
                    End If
                Next
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the same sort key as Export_SIA451String and sorts SIA451Zeilen by it, so imported
    ''' lines end up in the order an export produces.
    ''' </summary>
    Private Sub p_ImportSIA451String_SortierenX()
        'Sortieren der Zeilen mittels Universalschlüssel
        Dim s() As String = New String(SIA451ZeilenAnz - 1) {}
        For Index As Integer = 0 To SIA451ZeilenAnz - 1

            Dim strZeile As String = SIA451Zeilen(Index)
            ' U lines get 'U', 14 spaces and their own index, so they keep their file order.
            If Mid(strZeile, FP1, FL1) = "U" Then
                'U-Zeilen: Keine Universalschlüssel vorhanden
                s(Index) = Mid(strZeile, FP1, FL1) & Space(FP4) & p_Index(Index)
            Else
                'Gliederungszeilen
                s(Index) = Mid(strZeile, FP1, FL1) _
                           & Mid(strZeile, FP2a, FL2a) _
                           & Mid(strZeile, FP3, FL3) _
                           & Mid(strZeile, FP11, FL11) _
                           & Mid(strZeile, FP4, FL4) _
                           & Mid(strZeile, FP5, FL5)
                'Gliederungsindex bekannt?
                If SIA451GldIndex(Index) > 0 Then
                    ' Import_Initialize sets an ordering number for every line, so each key gets
                    ' one here.
                    s(Index) &= p_Index(SIA451GldIndex(Index))
                End If
            End If
        Next

        Array.Sort(s, SIA451Zeilen)
    End Sub


    ''' <summary>
    ''' Returns the next chapter to process and sets its line range. The first call starts after the
    ''' A line, later calls after the previous chapter's last line. Reserve chapters come back with
    ''' their text from the file and year 0; other chapters come back only when the SME reports them
    ''' present, otherwise the search goes on. False means no further G1 line follows.
    ''' </summary>
    Public Function Import_Kapitel(ByRef KapNr As Integer, ByRef VersJahr As Integer, ByRef Text As String) As Boolean

        Dim strZeile As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Bestimmung des SIA451-Zeilenindexes --------------------------------------------------------------------------------------------------
        If KapNrAktuell = -1 Then

            'Erste Kapitelzeile
            SIA451zi = 1
        Else

            'Alle Sätze des letzten Kapitels überspringen
            SIA451zi = SIA451zi_KapBis + 1
        End If

        'Suchen der Kapitelzeile --------------------------------------------------------------------------------------------------------------
        Try

            'Setzen der Suchgliederung: Kapitel
            Dim Gliederungsart As String = "G"
            Dim Gliederungsnummer As String = "1"

            Do
                'Stoppen, sobald alle SIA451-Zeilen verarbeitet sind
                If SIA451zi >= SIA451ZeilenAnz Then
                    Return False
                End If

                'Suchen der Kapitelzeile
                If Mid(SIA451Zeilen(SIA451zi), FP1, FL1) = Gliederungsart AndAlso Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Gliederungsnummer Then

                    'Laden der Kapitelinformationen
                    strZeile = SIA451Zeilen(SIA451zi).PadRight(167)
                    KapNr = p_Zahl(Mid(strZeile, FP2, FL2a))
                    ' Window 89: '05' gives 2005 and '95' gives 1995.
                    VersJahr = 2000 + p_Zahl(Mid(strZeile, FP2c, FL2c))
                    If VersJahr >= 2089 Then
                        VersJahr -= 100
                    End If

                    Dim boolVerarbeitung As Boolean
                    If modLANLAVIK.IstReserveposition(KapNr, 0) Then
                        '-- Reservekapitel: Text aus der Zeile lesen
                        Text = p_Get_Text60_2x30(strZeile, mLANLAVIKSpr)
                        VersJahr = 0

                        '-- Reservekapitel verarbeiten
                        boolVerarbeitung = True
                    Else
                        '-- Text löschen
                        Text = Nothing

                        '-- Nur verarbeiten, wenn das Kapitel vorhanden ist
                        Dim boolKapVorhanden As Boolean = mSME.KapitelVorhanden(KapNr)
                        ' Chapters the SME does not know are passed over; the loop moves on line
                        ' by line to the next G1 line.
                        boolVerarbeitung = boolKapVorhanden
                    End If

                    If boolVerarbeitung Then
                        'Merken des Kapitels
                        KapNrAktuell = KapNr
                        KapVersAktuell = VersJahr
                        KapSprAktuell = Me.Info.Sprachcode
                        ' -1 lets the next Import_Position start at the chapter's first line.
                        PosNrAktuell = -1

                        'Merken, in welcher Zeile das Kapitel beginnt
                        SIA451zi_Kap = SIA451zi

                        'Suchen der letzten Zeile dieses Kapitels
                        Dim Kapitelnummer As String = Mid(strZeile, FP2, FL2a)
                        ' Ends at the first line that is not a G line of this chapter. If the loop
                        ' runs to the end, the For counter finishes one past the last index, so
                        ' the -1 below gives the chapter's last line in both cases.
                        For SIA451zi_KapBis = SIA451zi + 1 To SIA451ZeilenAnz - 1
                            If Mid(SIA451Zeilen(SIA451zi_KapBis), FP1, FL1) <> Gliederungsart OrElse Mid(SIA451Zeilen(SIA451zi_KapBis), FP2a, FL2a) <> Kapitelnummer Then

                                'Ende des Kapitelbereiches
                                Exit For
                            End If

                        Next
                        SIA451zi_KapBis -= 1

                        'Ergebnis
                        Return True
                    End If
                End If
                SIA451zi += 1
            Loop
        Catch
        End Try

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' Returns the next position of the current chapter and sets its line range. The search stays
    ''' within the chapter. The search title is returned only under the rule below.
    ''' </summary>
    Public Function Import_Position(ByRef PosNr As Integer, ByRef Suchtitel As String) As Boolean

        Dim strZeile As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Bestimmung des SIA451-Zeilenindexes --------------------------------------------------------------------------------------------------
        If PosNrAktuell = -1 Then

            'Erste Positionszeile
            SIA451zi = SIA451zi_Kap + 1
        Else

            'Alle Sätze der letzten Position überspringen
            SIA451zi = SIA451zi_PosBis + 1
        End If

        'Suchen der Positionszeile ------------------------------------------------------------------------------------------------------------
        Try

            'Setzen der Suchgliederung: Position
            Dim Gliederungsnummer As String = "2"

            Do
                If SIA451zi > SIA451zi_KapBis Then
                    Return False
                End If

                'Suchen der Positionszeile
                If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Gliederungsnummer Then

                    'Laden der Positionsinformationen
                    strZeile = SIA451Zeilen(SIA451zi).PadRight(167)
                    PosNr = p_Zahl(Mid(strZeile, FP3, FL3))
                    Suchtitel = p_TextTrimedOrNothing(Mid(strZeile, FP23, FL23))

                    'Suchtitel nur übernehmen, wenn er vom Suchtitel der Beschreibung abweicht
                    Dim strSuchtitel As String
                    ' Non-reserve positions: if the description's title is one of the two generic
                    ' titles, an identical imported title is dropped; for any other description
                    ' title the imported title is dropped. Reserve positions keep the imported
                    ' title.
                    If Not String.IsNullOrEmpty(Suchtitel) AndAlso Not modLANLAVIK.IstReserveposition(KapNrAktuell, PosNr) Then
                        'Suchtitel aus der Beschreibung
                        strSuchtitel = mSME.Suchtitel(KapNrAktuell, PosNr)

                        If strSuchtitel = mSuchtitelSpezifikation OrElse strSuchtitel = mSuchtitelUebrige Then
                            'Gleicher Suchtitel wie in der Beschreibung: nicht übernehmen
                            If Suchtitel = strSuchtitel Then
                                Suchtitel = Nothing
                            End If
                        Else
                            Suchtitel = Nothing
                        End If
                    End If

                    'Variablen- und Gliederungsnummer initialisieren
                    PosNrAktuell = PosNr
                    ' Reset so that the next variable, structure and quantity readers start at
                    ' this position's first line.
                    VarNrAktuell = -1
                    GldNrAktuell = -1

                    'Gefunden: Zeilenindex merken
                    SIA451zi_Pos = SIA451zi

                    'Suchen der letzten Zeile dieser Position
                    Dim PosnrS As String = Mid(strZeile, FP3, FL3)
                    ' Ends at the first line whose columns 8-13 differ. By the same For-counter
                    ' rule as in Import_Kapitel, a position running to the chapter's end gets
                    ' SIA451zi_KapBis.
                    For SIA451zi_PosBis = SIA451zi + 1 To SIA451zi_KapBis
                        If Mid(SIA451Zeilen(SIA451zi_PosBis), FP3, FL3) <> PosnrS Then

                            'Ende des Positionsbereiches
                            Exit For
                        End If
                    Next
                    SIA451zi_PosBis -= 1

                    'Ergebnis
                    Return True

                End If
                SIA451zi += 1
            Loop
        Catch
        End Try

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' Returns the next variable of the current position: the first G3 line with a higher variable
    ''' number than the last one read. Its text lines are joined with LF, and the group letter
    ''' 'A'..'Z' becomes 1..26, anything else 0.
    ''' </summary>
    Public Function Import_Variable(ByRef VarNr As Integer, ByRef TextML As String, ByRef EinfügepunktUnternehmertext As Integer, ByRef Alternativgruppe As Integer, ByRef Alternativvariablenauswahl As Boolean) As Boolean

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Bestimmung des SIA451-Zeilenindexes --------------------------------------------------------------------------------------------------
        If VarNrAktuell = -1 Then

            'Erste Variablenzeile
            SIA451zi = SIA451zi_Pos + 1
        Else
            ' SIA451zi still points at the first line of the previous variable. Its other text
            ' lines are skipped by the number comparison below.
            SIA451zi += 1
        End If

        'Suchen der Variablenzeilen ---------------------------------------------------------------------------------------------------
        Try

            'Setzen der Suchgliederung: Variable
            Dim Gliederungsnummer As String = "3"

            'Variable suchen, die im Folgenden geladen wird
            Do
                If SIA451zi > SIA451zi_PosBis Then
                    Return False
                End If

                'Suchen der Variablenzeile
                If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Gliederungsnummer Then

                    'Nächste Variable?
                    Dim VarNrZeile As Integer = p_Zahl(Mid(SIA451Zeilen(SIA451zi), FP4, FL4))
                    ' Lower or equal numbers belong to variables already read.
                    If VarNrZeile > VarNrAktuell Then

                        'SIA451-Zeile gefunden
                        VarNrAktuell = VarNrZeile

                        '-- Laden der Variablentexte
                        Dim aryTexte() As String = Nothing
                        EinfügepunktUnternehmertext = 0
                        Dim strAlternativgruppe As String = Nothing
                        Alternativvariablenauswahl = False
                        p_ImportVariable(aryTexte, EinfügepunktUnternehmertext, strAlternativgruppe, Alternativvariablenauswahl)

                        'Ergebnis
                        VarNr = VarNrAktuell

                        'Text
                        If Not aryTexte Is Nothing Then
                            TextML = Join(aryTexte, vbLf)
                        Else
                            TextML = Nothing
                        End If

                        'Alternativgruppe
                        If strAlternativgruppe >= "A" And strAlternativgruppe <= "Z" Then
                            ' For example, 'C' gives 3. A blank group is Nothing, which compares
                            ' as empty text and gives 0.
                            Alternativgruppe = Asc(strAlternativgruppe) - 64
                        Else
                            Alternativgruppe = 0
                        End If

                        'Ergebnis
                        Return True
                    End If
                End If
                SIA451zi += 1
            Loop
        Catch
        End Try

        'Ergebnis
        Return False

    End Function

    'SIA451-Texte einlesen; 0-basierter Index in SIA451Zeilen()
    Private Function p_ImportVariable(ByRef Texte() As String, ByRef EinfügepunktUnternehmertext As Integer, ByRef Alternativgruppe As String, ByRef Alternativvariablenauswahl As Boolean) As Boolean

        'Setzen der Suchgliederung: Variable
        Dim Gliederungsnummer As String = "3"

        Dim strZeile As String
        Dim strText As String

        '--- Ermitteln des NP-Key-Cursors ----------------------------------------------------------------------------------------------------
        Dim NPKeZeile As Integer
        Dim NPKeSpalte As Integer

        ' Reserve positions use cursor 1,1, so no shift is undone. The same fallback applies when
        ' the SME has no point for the variable.
        If modLANLAVIK.IstReserveposition(KapNrAktuell, PosNrAktuell) Then
            NPKeZeile = 1                           'keine Cursorposition vorhanden
            NPKeSpalte = 1
        Else
            If Not mSME.Einfügepunkt(KapNrAktuell, PosNrAktuell, VarNrAktuell, NPKeZeile, NPKeSpalte) Then
                NPKeZeile = 1
                NPKeSpalte = 1
            End If
        End If

        '--- Laden der Variablentexte in das Text-Array -------------------------------------------------------------------------------------
        For intZi As Integer = SIA451zi To SIA451zi_PosBis
            ' Stops at the first line that is not a G3 line of this variable.
            If Mid(SIA451Zeilen(intZi), FP11, FL11) <> Gliederungsnummer OrElse p_Zahl(Mid(SIA451Zeilen(intZi), FP4, FL4)) <> VarNrAktuell Then

                'Keine weiteren Textzeilen
                Exit For
            End If

            '-- Textzeile laden
            Dim ZeiNr As Integer = p_Zahl(Mid(SIA451Zeilen(intZi), FP5, FL5))
            strZeile = SIA451Zeilen(intZi).PadRight(167)
            strText = p_TextTrimedOrNothing(Mid(strZeile, FP23, FL23))
            Dim EinfügepunktUText As Integer = p_Zahl(Mid(strZeile, FP24d, FL24d))

            'Variablentextarray
            Dim TextArAnz As Integer = 0
            If Not Texte Is Nothing Then
                TextArAnz = Texte.Length
            End If
            If ZeiNr > TextArAnz Then
                ReDim Preserve Texte(ZeiNr - 1)
            End If
            Texte(ZeiNr - 1) = strText

            'Einfügepunkt Unternehmertext definiert?
            If EinfügepunktUText > 0 Then
                ' Uses the lines read up to and including this one, which hold the point's line.
                EinfügepunktUnternehmertext = p_ImportVariable_EinfügepunktUnternehmertext(Texte, ZeiNr, EinfügepunktUText, NPKeZeile, NPKeSpalte)
            End If

            'Alternativvariablenauswahl (Nur erste Zeile!)
            If ZeiNr = 1 Then

                '-- Alternativvariablenauswahl
                Dim ActVa As String = p_TextTrimedOrNothing(Mid(strZeile, FP24c, FL24c))
                If Not String.IsNullOrEmpty(ActVa) AndAlso ActVa = "+" Then
                    Alternativvariablenauswahl = True
                Else
                    Alternativvariablenauswahl = False
                End If

                'Alternativgruppe
                Alternativgruppe = p_TextTrimedOrNothing(Mid(strZeile, FP12, FL12))
            End If
        Next

        '--- Leerzeilen vor der NP-Key-Cursor-Zeile löschen ----------------------------------------------------------------------------------------
        If NPKeZeile > 1 Then

            'Erste Zeilen wegnehmen
            Dim Anz As Integer = NPKeZeile - 1
            ' If the text has no more lines than the shift, nothing is left and Texte becomes
            ' Nothing.
            If Anz >= Texte.Length Then
                Texte = Nothing
                Return False
            Else
                'Im Textarray nach vorne schieben
                For intZi As Integer = 0 To Texte.Length - 1 - Anz
                    ' For example, NPKeZeile 2 turns [Nothing, 'abc'] back into ['abc'].
                    Texte(intZi) = Texte(intZi + Anz)
                Next
                ReDim Preserve Texte(Texte.Length - Anz - 1)
            End If
        End If

        '-- Präfix-Leerzeichen in der NP-Key-Cursor-Zeile löschen ----------------------------------------------------------------------------------------
        If NPKeSpalte > 1 AndAlso Not String.IsNullOrEmpty(Texte(0)) Then
            ' Removes the indentation, e.g. NPKeSpalte 5 cuts four characters. A line shorter than
            ' that becomes Nothing.
            If NPKeSpalte <= Texte(0).Length Then
                Texte(0) = Texte(0).Substring(NPKeSpalte - 1)
            Else
                Texte(0) = Nothing
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Inverse of the export conversion. It builds the text with ChrW(2) at the point and ChrW(1)
    ''' at the cursor, joins the trimmed lines with LF, and returns the distance from cursor to
    ''' point plus 1. A point at or before the cursor, or any failure, gives 1.
    ''' </summary>
    Private Function p_ImportVariable_EinfügepunktUnternehmertext(ByVal Texte() As String, ByVal EZeile As Integer, ByVal ESpalte As Integer, ByVal NPKeZeile As Integer, ByVal NPKeSpalte As Integer) As Integer
        '-- Einfügepunkt berechnen
        Try
            'Prüfen, ob das Kennzeichen an der gleichen Stelle wie der Cursor ist
            If EZeile = NPKeZeile And ESpalte = NPKeSpalte Then
                Return 1
            End If

            Dim intpo As Integer
            Dim intKe As Integer

            '-- Einfügekennzeichen und Cursor in die Textzeilen einsetzen
            Dim Tis(Texte.Length - 1) As String
            For ZeiInd As Integer = 0 To Tis.Length - 1
                ' Lines are padded with 30 spaces so both markers fit at any column up to the text
                ' width. Nothing lines become spaces.
                Tis(ZeiInd) = Texte(ZeiInd) & Space(30)
            Next
            Mid(Tis(EZeile - 1), ESpalte, 1) = ChrW(2) 'Einfügekennzeichen
            Mid(Tis(NPKeZeile - 1), NPKeSpalte, 1) = ChrW(1) 'Cursor

            'Zu einem String zusammenfügen
            Dim TzStr As String = ""
            For ZzInd As Integer = 0 To Tis.Length - 1
                TzStr &= RTrim(Tis(ZzInd)) & vbLf
            Next

            intpo = InStr(TzStr, ChrW(1)) 'Position Cursor
            intKe = InStr(TzStr, ChrW(2)) 'Position Einfügekennzeichen
            If intKe < intpo Then
                Return 1
            End If
            Return (intKe - intpo + 1)

        Catch ex As Exception
        End Try

        Return 1

    End Function

    ''' <summary>
    ''' Next G4 line of the current position that p_ImportSIA451ZeileIstVorbemerkung accepts. Shares
    ''' SIA451zi and GldNrAktuell with Import_Teilmenge; both restart after Import_Position, and
    ''' Import_Teilmenge also once this has returned False.
    ''' </summary>
    Public Function Import_VBGliederung(ByRef OGLCode As String, ByRef PSLCode As String, ByRef KAGCode As String, ByRef EGLCode As String, ByRef AVGrCode As String, ByRef AVarCode As String, ByRef ETCode As String, ByRef ESpez As Boolean) As Boolean

        Dim strZeile As String
        Dim Gliederungsnummer As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Bestimmung des SIA451-Zeilenindexes --------------------------------------------------------------------------------------------------
        If GldNrAktuell = -1 Then

            'Erste Gliederungszeile
            SIA451zi = SIA451zi_Pos + 1
            ' Only -1 versus any other value matters for where the search starts; the count itself
            ' is not read.
            GldNrAktuell = 1
        Else
            SIA451zi += 1
            GldNrAktuell += 1
        End If

        Try

            'Setzen der Suchgliederung: Vorbemerkung
            Gliederungsnummer = "4"

            Do
                If SIA451zi > SIA451zi_PosBis Then
                    ' Import_Teilmenge then starts again at the position's first line.
                    GldNrAktuell = -1
                    Return False
                End If

                'Suchen der Gliederungszeile
                If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Gliederungsnummer AndAlso p_ImportSIA451ZeileIstVorbemerkung(SIA451zi) Then
                    strZeile = SIA451Zeilen(SIA451zi).PadRight(167)
                    OGLCode = p_TextTrimedOrNothing(Mid(strZeile, FP6, FL6))
                    PSLCode = p_TextTrimedOrNothing(Mid(strZeile, FP7, FL7))
                    KAGCode = p_TextTrimedOrNothing(Mid(strZeile, FP21, FL21))
                    EGLCode = p_TextTrimedOrNothing(Mid(strZeile, FP22, FL22))
                    AVGrCode = p_TextTrimedOrNothing(Mid(strZeile, FP8, FL8))
                    AVarCode = p_TextTrimedOrNothing(Mid(strZeile, FP9, FL9))
                    ETCode = p_TextTrimedOrNothing(Mid(strZeile, FP24b, FL24b))
                    ' With '*' in column 135 only the ET code is kept and the other codes become
                    ' Nothing; without it the ET code is dropped.
                    ESpez = (p_TextTrimedOrNothing(Mid(strZeile, FP24c, FL24c)) = "*")
                    If ESpez = False Then
                        ETCode = Nothing
                    Else
                        OGLCode = Nothing
                        PSLCode = Nothing
                        KAGCode = Nothing
                        EGLCode = Nothing
                        AVGrCode = Nothing
                        AVarCode = Nothing
                    End If

                    'SIA451-Zeile gefunden
                    Return True
                End If
                SIA451zi += 1
            Loop
        Catch
        End Try

        'Ergebnis: keine weiteren Vorbemerkungen gefunden
        Return False

    End Function

    ''' <summary>
    ''' Decides whether a G4 line counts as a preliminary note. With '*' in column 135 it counts
    ''' unless its ET code is '*'. Otherwise it is rejected when OGL, KAG, EGL and AV group are all
    ''' '*' and PSL and AV variant are blank or '*'. Any other G4 line counts.
    ''' </summary>
    Private Function p_ImportSIA451ZeileIstVorbemerkung(ByVal SIA451ZeilenIndex As Integer) As Boolean

        Dim strZeile As String
        Dim OGLCode As String
        Dim PSLCode As String
        Dim KAGCode As String
        Dim EGLCode As String
        Dim AVGrCode As String
        Dim AVarCode As String
        Dim ETCode As String

        strZeile = SIA451Zeilen(SIA451ZeilenIndex).PadRight(167)
        If Mid(strZeile, FP1, FL1) = "G" And Mid(strZeile, FP11, FL11) = "4" Then
            OGLCode = p_TextTrimedOrNothing(Mid(strZeile, FP6, FL6))
            PSLCode = p_TextTrimedOrNothing(Mid(strZeile, FP7, FL7))
            KAGCode = p_TextTrimedOrNothing(Mid(strZeile, FP21, FL21))
            EGLCode = p_TextTrimedOrNothing(Mid(strZeile, FP22, FL22))
            AVGrCode = p_TextTrimedOrNothing(Mid(strZeile, FP8, FL8))
            AVarCode = p_TextTrimedOrNothing(Mid(strZeile, FP9, FL9))
            ETCode = p_TextTrimedOrNothing(Mid(strZeile, FP24b, FL24b))

            'Spezielle Gliederung
            If p_TextTrimedOrNothing(Mid(strZeile, FP24c, FL24c)) = "*" Then
                If ETCode = "*" Then
                    Return False
                Else
                    Return True
                End If
            End If

            ' VB's = treats Nothing like '', so a blank PSL or AV variant field, read as Nothing,
            ' matches ''.
            If ((OGLCode = "*" And PSLCode = "") Or (OGLCode = "*" And PSLCode = "*")) AndAlso KAGCode = "*" AndAlso EGLCode = "*" AndAlso ((AVGrCode = "*" And AVarCode = "") Or (AVGrCode = "*" And AVarCode = "*")) Then
                Return False
            End If
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Reads the position's G5 line. A blank sign in column 62 means the price belongs to the
    ''' quantities, and Preis and Preisart are then left as passed in. False means the position has
    ''' no G5 line.
    ''' </summary>
    Public Function Import_Leistungsposition(ByRef Mengeneinheit As String, ByRef PreisBeiTeilmengen As Boolean, ByRef Preis As Double, ByRef Preisart As String) As Boolean

        Dim strZeile As String

        Try
            Dim Gliederungsnummer As String = "5"

            'Leistungspositionszeile suchen
            For intZi As Integer = SIA451zi_Pos + 1 To SIA451zi_PosBis
                If Mid(SIA451Zeilen(intZi), FP11, FL11) = Gliederungsnummer Then

                    'SIA451-Zeile gefunden
                    strZeile = SIA451Zeilen(intZi).PadRight(167)
                    Mengeneinheit = p_TextTrimedOrNothing(Mid(strZeile, FP16, FL16))
                    ' The unit is returned only for reserve positions; for other positions it is
                    ' Nothing.
                    If Not modLANLAVIK.IstReserveposition(KapNrAktuell, PosNrAktuell) Then
                        Mengeneinheit = Nothing
                    End If

                    'Preis bei der Leistungsposition oder bei den Teilmengen
                    Dim strVorzeichen As String = p_TextTrimedOrNothing(Mid(strZeile, FP18, FL18))
                    PreisBeiTeilmengen = String.IsNullOrEmpty(strVorzeichen)
                    If Not PreisBeiTeilmengen Then
                        'Preis der Leistungsposition
                        Preisart = p_TextTrimedOrNothing(Mid(strZeile, FP17, FL17))
                        ' Twelve digits with two decimals, e.g. '000000125075' gives 1250.75; a
                        ' '-' sign then makes it negative.
                        Preis = p_Zahl(Mid(strZeile, FP19, FL19), 2)
                        If strVorzeichen = "-" Then
                            Preis = -Preis
                        End If
                    End If

                    'Ergebnis
                    Return True
                End If
            Next

        Catch
        End Try

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' Returns the next G6 quantity line of the current position. It shares SIA451zi and
    ''' GldNrAktuell with Import_VBGliederung, which resets GldNrAktuell to -1 when it runs out, so
    ''' this reader then starts at the position's first line. Price fields are read only when the
    ''' caller passes PreisBeiTeilmengen.
    ''' </summary>
    Public Function Import_Teilmenge(ByVal PreisBeiTeilmengen As Boolean, ByRef Menge As Double, ByRef Mengenart As String, ByRef Preis As Double, ByRef Preisart As String, ByRef OGLCode As String, ByRef PSLCode As String, ByRef KAGCode As String, ByRef EGLCode As String, ByRef AVGrCode As String, ByRef AVarCode As String, ByRef ETCode As String, ByRef PrVB As Integer, ByRef VK As String, ByRef Laufnummer As Integer) As Boolean

        Dim strZeile As String
        Dim Gliederungsnummer As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Bestimmung des SIA451-Zeilenindexes --------------------------------------------------------------------------------------------------
        If GldNrAktuell = -1 Then

            'Erste Teilmengenzeile
            SIA451zi = SIA451zi_Pos + 1
            GldNrAktuell = 1
        Else
            SIA451zi += 1
            GldNrAktuell += 1
        End If

        Try

            'Setzen der Suchgliederung: Teilmenge
            Gliederungsnummer = "6"

            Do
                If SIA451zi > SIA451zi_PosBis Then
                    Return False
                End If

                'Suchen der Teilmengenzeile
                If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Gliederungsnummer Then
                    'Gefunden
                    strZeile = SIA451Zeilen(SIA451zi).PadRight(167)
                    Mengenart = p_TextTrimedOrNothing(Mid(strZeile, FP13, FL13))
                    ' 'A' is the default that Export_Teilmenge writes for an empty type, and it
                    ' comes back as Nothing.
                    If Not String.IsNullOrEmpty(Mengenart) AndAlso Mengenart = "A" Then
                        Mengenart = Nothing
                    End If

                    '- Menge
                    Dim strMengeVorzeichen As String = p_TextTrimedOrNothing(Mid(strZeile, FP14, FL14))
                    ' Three decimals, e.g. '0000000012500' gives 12.5.
                    Menge = p_Zahl(Mid(strZeile, FP15, FL15), 3)
                    If strMengeVorzeichen = "-" Then
                        Menge = -Menge
                    End If

                    'Preis
                    If PreisBeiTeilmengen Then
                        'Preisart
                        Preisart = p_TextTrimedOrNothing(Mid(strZeile, FP17, FL17))
                        ' A price type 'A' also comes back as Nothing.
                        If Not String.IsNullOrEmpty(Preisart) AndAlso Preisart = "A" Then
                            Preisart = Nothing
                        End If
                        'Preis
                        Dim strPreisVorzeichen As String = p_TextTrimedOrNothing(Mid(strZeile, FP18, FL18))
                        Preis = p_Zahl(Mid(strZeile, FP19, FL19), 2)
                        If strPreisVorzeichen = "-" Then
                            Preis = -Preis
                        End If
                    End If

                    'Gliederungsangaben
                    OGLCode = p_TextTrimedOrNothing(Mid(strZeile, FP6, FL6))
                    PSLCode = p_TextTrimedOrNothing(Mid(strZeile, FP7, FL7))
                    KAGCode = p_TextTrimedOrNothing(Mid(strZeile, FP21, FL21))
                    EGLCode = p_TextTrimedOrNothing(Mid(strZeile, FP22, FL22))
                    AVGrCode = p_TextTrimedOrNothing(Mid(strZeile, FP8, FL8))
                    AVarCode = p_TextTrimedOrNothing(Mid(strZeile, FP9, FL9))
                    ETCode = p_TextTrimedOrNothing(Mid(strZeile, FP24b, FL24b))
                    ' Price link and running number read as 0 when blank.
                    PrVB = p_Zahl(Mid(strZeile, FP24a, FL24a))
                    VK = p_TextTrimedOrNothing(Mid(strZeile, FP10, FL10))
                    Laufnummer = p_Zahl(Mid(strZeile, FP20, FL20))

                    '-- SIA451-Zeile gefunden
                    Return True
                End If
                SIA451zi += 1
            Loop
        Catch
        End Try

        'Keine Teilmenge gefunden
        Return False

    End Function

    ''' <summary>
    ''' Finds the C0 total line anywhere after the A line and reads its amount with five decimals,
    ''' e.g. '000000100050000' gives 1000.5. It also resets KondStufeAktuell, so the next
    ''' Import_Kondition starts from the top.
    ''' </summary>
    Public Function Import_Total(ByRef Totalbetrag As Double, ByRef Auszahlungsbetrag As Double) As Boolean

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        'Konditionen beginnen danach von vorne
        KondStufeAktuell = -1

        '--- C0-Zeile suchen
        For SIA451zi = 1 To SIA451ZeilenAnz - 1
            If Mid(SIA451Zeilen(SIA451zi), FP1, FL1) = "C" AndAlso Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = "0" Then
                'Gefunden
                Dim strZeile As String = SIA451Zeilen(SIA451zi).PadRight(167)
                Dim strVorzeichen As String = p_TextTrimedOrNothing(Mid(strZeile, FP14, FL14))
                Totalbetrag = p_Zahl(Mid(strZeile, FP15, 15), 5)
                If strVorzeichen = "-" Then
                    Totalbetrag = -Totalbetrag
                End If

                'Ergebnis
                Return True
            End If
        Next

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' Returns the next C1 condition, searching from the line after the last one reached. Text and
    ''' search title are joined with a tab, undoing the split made by Export_Kondition. A blank
    ''' calculation type comes back as '%'.
    ''' </summary>
    Public Function Import_Kondition(ByRef KonditionsID As Integer, ByRef Bezugsstufe As Integer, ByRef Konditionsart As Integer, ByRef Text As String, ByRef Berechnungsart As String, ByRef Konditionswert As Double, ByRef Zahlungsfrist As Integer, ByRef Bezugsbetrag As Double, ByRef NichtBerücksichtigt As Boolean, ByRef Nettobetrag As Double, ByRef ZahlungsValuta As Date) As Boolean

        Dim intKondStufe As Integer
        Dim Gliederungsart As String
        Dim Gliederungsnummer As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Bestimmung des SIA451-Zeilenindexes --------------------------------------------------------------------------------------------------
        If KondStufeAktuell = -1 Then

            'Erste Zeile
            SIA451zi = 1
        Else
            ' SIA451zi points at the last condition found or, after Import_KonditionGliederung, at
            ' its last C5 line, so those lines are not read again.
            SIA451zi += 1
        End If

        'Suchen der nächsten Konditionszeile ----------------------------------------------------------------------------------------------
        Try

            'Setzen der Suchgliederung: Kondition
            Gliederungsart = "C"
            Gliederungsnummer = "1"

            Do
                If SIA451zi >= SIA451ZeilenAnz Then
                    Return False
                End If

                'Suchen der Konditionszeile
                If Mid(SIA451Zeilen(SIA451zi), FP1, FL1) = Gliederungsart AndAlso Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Gliederungsnummer Then

                    'Laden der Konditionsinformationen
                    Dim strZeile As String = SIA451Zeilen(SIA451zi).PadRight(167)
                    KonditionsID = p_Zahl(Mid(strZeile, FP2, FL2a))
                    intKondStufe = p_Zahl(Mid(strZeile, FP2c, FL2c))
                    Bezugsstufe = p_Zahl(Mid(strZeile, FP5, FL5))

                    '-- Zeile gefunden
                    KondStufeAktuell = intKondStufe

                    '--- Konditionsart laden --------------------------------------------------------------------------------------
                    Try
                        Konditionsart = p_Zahl(Mid(strZeile, FP2b, FL2b))
                    Catch
                        Konditionsart = Konditionsarten.Übrige
                    End Try

                    '--- Text und Suchtitel laden -----------------------------------------------------------------------------------
                    Dim strKondBeschreibung As String = p_TextTrimedOrNothing(Mid(strZeile, FP23, FL23))
                    Dim strKondSuchtitel As String = p_TextTrimedOrNothing(Mid(strZeile, FP24e, FL24e))
                    If String.IsNullOrWhiteSpace(strKondSuchtitel) Then
                        'nur Text
                        Text = strKondBeschreibung
                    Else
                        Text = strKondBeschreibung & vbTab & strKondSuchtitel
                    End If

                    '--- Berechnungsart laden -----------------------------------------------------------------------------------
                    Berechnungsart = p_TextTrimedOrNothing(Mid(strZeile, FP13, FL13))
                    If String.IsNullOrEmpty(Berechnungsart) Then
                        Berechnungsart = "%"
                    End If
                    If Berechnungsart = "%" Then
                        '-- Konditionswert in % ------------------------------------------------------
                        Dim strVorzeichen As String = p_TextTrimedOrNothing(Mid(strZeile, FP20, 1))
                        ' Percentage: sign in column 75 and six digits with two decimals, e.g.
                        ' '000250' gives 2.5.
                        Konditionswert = p_Zahl(Mid(strZeile, FP20 + 1, 6), 2)
                        If strVorzeichen = "-" Then
                            Konditionswert = -Konditionswert
                        End If
                    Else
                        '-- Konditionswert als Betrag --------------------------------------
                        Dim strVorzeichen As String = p_TextTrimedOrNothing(Mid(strZeile, FP18, FL18))
                        ' Amount: sign in column 62 and twelve digits with two decimals from
                        ' column 63.
                        Konditionswert = p_Zahl(Mid(strZeile, FP19, FL19), 2)
                        If strVorzeichen = "-" Then
                            Konditionswert = -Konditionswert
                        End If
                    End If

                    '--- Zahlungsfrist laden
                    If Konditionsart = Konditionsarten.Skonto Then
                        ' Only discounts read a payment term; other types get 0.
                        Zahlungsfrist = p_Zahl(Mid(strZeile, FP10, FL10))
                    Else
                        Zahlungsfrist = 0
                    End If

                    'Nicht berücksichtigt
                    NichtBerücksichtigt = (p_TextTrimedOrNothing(Mid(strZeile, FP17, FL17)) = "-")

                    '--- Bezugsbetrag ------------------------------------------------------------------------------------------
                    Dim strBezugsbetrag As String = p_TextTrimedOrNothing(Mid(strZeile, FP14, FL14))
                    ' Fifteen digits with five decimals from column 46, as Export_Kondition writes
                    ' them.
                    Bezugsbetrag = p_Zahl(Mid(strZeile, FP15, 15), 5)

                    If strBezugsbetrag = "-" Then
                        Bezugsbetrag = -Bezugsbetrag
                    End If

                    'Ergebnis
                    Return True
                End If

                SIA451zi += 1
            Loop


        Catch
        End Try

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' Reads the C5 structure line right after the current line, if there is one, and moves the
    ''' cursor onto it. Repeated calls therefore return a condition's C5 lines one after the other.
    ''' The C block re-sort in Import_Initialize places these lines right behind their C1 line.
    ''' </summary>
    Public Function Import_KonditionGliederung(ByRef OGLCode As String, ByRef PSLCode As String, ByRef KAGCode As String, ByRef EGLCode As String, ByRef AVGrCode As String, ByRef AVarCode As String, ByRef ETCode As String, ByRef Kapitel As String) As Boolean

        Dim strZeile As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Prüfen, ob die nächste Zeile eine Konditionsgliederung (C5) ist -----------------------------------------------------------------------------------
        If Mid(SIA451Zeilen(SIA451zi + 1), FP1, FL1) <> "C" OrElse Mid(SIA451Zeilen(SIA451zi + 1), FP11, FL11) <> "5" Then
            Return False
        End If

        '--- Konditions-Gliederung laden ----------------------------------------------------------------------------------------------------------
        SIA451zi += 1
        Try
            strZeile = SIA451Zeilen(SIA451zi).PadRight(167)
            OGLCode = p_TextTrimedOrNothing(Mid(strZeile, FP6, FL6))
            PSLCode = p_TextTrimedOrNothing(Mid(strZeile, FP7, FL7))
            KAGCode = p_TextTrimedOrNothing(Mid(strZeile, FP21, FL21))
            EGLCode = p_TextTrimedOrNothing(Mid(strZeile, FP22, FL22))
            AVGrCode = p_TextTrimedOrNothing(Mid(strZeile, FP8, FL8))
            AVarCode = p_TextTrimedOrNothing(Mid(strZeile, FP9, FL9))
            ETCode = p_TextTrimedOrNothing(Mid(strZeile, FP24b, FL24b))
            ' Chapter number in columns 8-10.
            Kapitel = p_TextTrimedOrNothing(Mid(strZeile, FP3, 3))

            'Ergebnis
            Return True

        Catch
        End Try

        'Ergebnis
        Return False

    End Function

    ''' <summary>
    ''' Finds the B0 header of area '002' within the B block and leaves SIA451zi on it, so that
    ''' Import_Gld_OGLPos reads the entries after it. False means the area has no header.
    ''' </summary>
    Public Function Import_Gld_OGL(ByRef Verwalter As String) As Boolean

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Suchen der Kopfzeile mit Verwalter

        Dim Gliederungsnummer As String = "0"

        For SIA451zi = SIA451zi_Bvon To SIA451zi_Bbis
            If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Gliederungsnummer AndAlso Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) = "002" Then
                Verwalter = p_TextTrimedOrNothing(Mid(SIA451Zeilen(SIA451zi).PadRight(167), FP19, FL19))
                Return True
            End If
        Next

        'Es liegt keine Objektgliederung vor
        Return False

    End Function

    Public Function Import_Gld_OGLPos(ByRef CodeOGL As String, ByRef CodePSL As String, ByRef Text As String) As Boolean

        Dim Gliederungsnummer As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Nächste Codezeile -----------------------------------------------------------------------------------------------
        SIA451zi += 1
        ' Each call reads the next line. The walk ends at the end of the B block or at the first
        ' line that is not a B2 line of area '002'.
        If SIA451zi > SIA451zi_Bbis Then
            Return False
        End If

        'B2-Zeile zu Gliederungsbereich '002'
        Gliederungsnummer = "2"
        If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) <> Gliederungsnummer Then
            Return False
        End If

        If Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) <> "002" Then
            Return False
        End If

        '--- Code, Untercode und Text lesen
        Dim strZeile As String = SIA451Zeilen(SIA451zi).PadRight(167)
        CodeOGL = p_TextTrimedOrNothing(Mid(strZeile, FP6, FL6))
        CodePSL = p_TextTrimedOrNothing(Mid(strZeile, FP7, FL7))
        Text = p_Get_Text60_2x30(strZeile, mLANLAVIKSpr)

        Return True

    End Function

    ''' <summary>
    ''' Header of area '001'. The two-digit year uses the 89 window, e.g. '05' gives 2005, and a
    ''' blank year gives 0. SIA451zi stays on the header for Import_Gld_KAGPos.
    ''' </summary>
    Public Function Import_Gld_KAG(ByRef Verwalter As String, ByRef Standard As String, ByRef Ausgabejahr As Integer) As Boolean

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Suchen der Kopfzeile mit Verwalter, Standard und Ausgabejahr

        Dim Gliederungsnummer As String = "0"

        For SIA451zi = SIA451zi_Bvon To SIA451zi_Bbis
            If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Gliederungsnummer AndAlso Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) = "001" Then
                Dim strZeile As String = SIA451Zeilen(SIA451zi).PadRight(167)
                Verwalter = p_TextTrimedOrNothing(Mid(strZeile, FP19, FL19))
                Standard = p_TextTrimedOrNothing(Mid(strZeile, FP10, FL10))
                Dim strAusgabejahr As String = p_TextTrimedOrNothing(Mid(strZeile, FP2c, FL2c))
                If String.IsNullOrEmpty(strAusgabejahr) Then
                    Ausgabejahr = 0
                Else
                    Ausgabejahr = p_Zahl(strAusgabejahr)
                    If Ausgabejahr < 89 Then
                        Ausgabejahr += 2000
                    Else
                        Ausgabejahr += 1900
                    End If
                End If
                Return True
            End If
        Next


        'Es liegt keine Kostenartengliederung vor
        Return False

    End Function

    ''' <summary>
    ''' Next B1 entry of area '001' after the header or the previous entry, with code and joined
    ''' text.
    ''' </summary>
    Public Function Import_Gld_KAGPos(ByRef Code As String, ByRef Text As String) As Boolean

        Dim Gliederungsnummer As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Nächste Codezeile ----------------------------------------------------------------------------------------------
        SIA451zi += 1
        If SIA451zi > SIA451zi_Bbis Then
            Return False
        End If

        'B1-Zeile zu Gliederungsbereich '001'
        Gliederungsnummer = "1"
        If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) <> Gliederungsnummer Then
            Return False
        End If

        If Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) <> "001" Then
            Return False
        End If

        '--- Code und Text lesen
        Dim strZeile As String = SIA451Zeilen(SIA451zi).PadRight(167)

        Code = p_TextTrimedOrNothing(Mid(strZeile, FP21, FL21))
        Text = p_Get_Text60_2x30(strZeile, mLANLAVIKSpr)

        Return True

    End Function

    ''' <summary>
    ''' Header of area '003', read like the area '001' header and leaving SIA451zi on it for
    ''' Import_Gld_EGLPos.
    ''' </summary>
    Public Function Import_Gld_EGL(ByRef Verwalter As String, ByRef Standard As String, ByRef Ausgabejahr As Integer) As Boolean

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Suchen der Kopfzeile mit Verwalter, Standard und Ausgabejahr

        Dim Gliederungsnummer As String = "0"

        For SIA451zi = SIA451zi_Bvon To SIA451zi_Bbis
            If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Gliederungsnummer AndAlso Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) = "003" Then
                Dim strZeile As String = SIA451Zeilen(SIA451zi).PadRight(167)
                Verwalter = p_TextTrimedOrNothing(Mid(strZeile, FP19, FL19))
                Standard = p_TextTrimedOrNothing(Mid(strZeile, FP10, FL10))
                Dim strAusgabejahr As String = p_TextTrimedOrNothing(Mid(strZeile, FP2c, FL2c))
                If String.IsNullOrEmpty(strAusgabejahr) Then
                    Ausgabejahr = 0
                Else
                    Ausgabejahr = p_Zahl(strAusgabejahr)
                    If Ausgabejahr < 89 Then
                        Ausgabejahr += 2000
                    Else
                        Ausgabejahr += 1900
                    End If
                End If
                Return True
            End If
        Next

        'Es liegt keine Elementgliederung vor
        Return False

    End Function

    ''' <summary>
    ''' Next B3 entry of area '003' with code, joined text and unit.
    ''' </summary>
    Public Function Import_Gld_EGLPos(ByRef Code As String, ByRef Text As String, ByRef Mengeneinheit As String) As Boolean

        Dim Gliederungsnummer As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Nächste Codezeile ----------------------------------------------------------------------------------------------
        SIA451zi += 1
        If SIA451zi > SIA451zi_Bbis Then
            Return False
        End If

        'B3-Zeile zu Gliederungsbereich '003'
        Gliederungsnummer = "3"
        If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) <> Gliederungsnummer Then
            Return False
        End If

        If Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) <> "003" Then
            Return False
        End If

        '--- Code, Text und Mengeneinheit lesen
        Dim strZeile As String = SIA451Zeilen(SIA451zi).PadRight(167)
        Code = p_TextTrimedOrNothing(Mid(strZeile, FP22, FL22))
        Text = p_Get_Text60_2x30(strZeile, mLANLAVIKSpr)
        Mengeneinheit = p_TextTrimedOrNothing(Mid(strZeile, FP16, FL16))

        Return True

    End Function

    ''' <summary>
    ''' Header of area '005'. It leaves SIA451zi on the header for Import_Gld_AVPos.
    ''' </summary>
    Public Function Import_Gld_AV(ByRef Verwalter As String) As Boolean

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Suchen der Kopfzeile mit Verwalter

        Dim Gliederungsnummer As String = "0"

        For SIA451zi = SIA451zi_Bvon To SIA451zi_Bbis
            If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Gliederungsnummer AndAlso Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) = "005" Then
                Dim strZeile As String = SIA451Zeilen(SIA451zi).PadRight(167)
                Verwalter = p_TextTrimedOrNothing(Mid(strZeile, FP19, FL19))
                Return True
            End If
        Next

        'Es liegt keine Ausführungsvariantengliederung vor
        Return False

    End Function

    ''' <summary>
    ''' Next B5 group line or B6 variant line of area '005'. Both kinds are read with the same
    ''' fields; a group line has a blank variant code, which comes back as Nothing.
    ''' </summary>
    Public Function Import_Gld_AVPos(ByRef CodeGr As String, ByRef CodeVar As String,
                                    ByRef Text As String, ByRef Primärvariante As String) As Boolean

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Nächste Codezeile ----------------------------------------------------------------------------------------------
        SIA451zi += 1
        If SIA451zi > SIA451zi_Bbis Then
            Return False
        End If

        Dim GrGruNr As String = "5"
        Dim GrVarNr As String = "6"

        Dim Gliederungsnummer As String = Mid(SIA451Zeilen(SIA451zi), FP11, FL11)

        'B5- oder B6-Zeile
        If Gliederungsnummer <> GrGruNr AndAlso Gliederungsnummer <> GrVarNr Then
            Return False
        End If

        '-- zu Gliederungsbereich '005'
        If Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) <> "005" Then
            Return False
        End If

        '--- Codes und Text lesen
        Dim strZeile As String = SIA451Zeilen(SIA451zi).PadRight(167)

        CodeGr = p_TextTrimedOrNothing(Mid(strZeile, FP8, FL8))
        CodeVar = p_TextTrimedOrNothing(Mid(strZeile, FP9, FL9))
        Text = p_Get_Text60_2x30(strZeile, mLANLAVIKSpr)
        Primärvariante = p_TextTrimedOrNothing(Mid(strZeile, FP24c, 3))

        Return True

    End Function

    ''' <summary>
    ''' Header of area '004'. It leaves SIA451zi on the header for Import_Gld_ETPos.
    ''' </summary>
    Public Function Import_Gld_ET(ByRef Verwalter As String) As Boolean

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Suchen der Kopfzeile mit Verwalter

        Dim Gliederungsnummer As String = "0"

        For SIA451zi = SIA451zi_Bvon To SIA451zi_Bbis
            If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) = Gliederungsnummer AndAlso Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) = "004" Then
                Dim strZeile As String = SIA451Zeilen(SIA451zi).PadRight(167)
                Verwalter = p_TextTrimedOrNothing(Mid(strZeile, FP19, FL19))
                Return True
            End If
        Next

        '--- Es liegt keine Gliederung vor
        Return False

    End Function

    ''' <summary>
    ''' Next B4 entry of area '004', with its code in columns 129-134 and joined text.
    ''' </summary>
    Public Function Import_Gld_ETPos(ByRef Code As String, ByRef Text As String) As Boolean

        Dim Gliederungsnummer As String

        'Zurücksetzen der Fehler
        mLetzterFehler = 0

        '--- Nächste Codezeile ----------------------------------------------------------------------------------------------
        SIA451zi += 1
        If SIA451zi > SIA451zi_Bbis Then
            Return False
        End If

        'B4-Zeile zu Gliederungsbereich '004'
        Gliederungsnummer = "4"
        If Mid(SIA451Zeilen(SIA451zi), FP11, FL11) <> Gliederungsnummer Then
            Return False
        End If

        If Mid(SIA451Zeilen(SIA451zi), FP2, FL2a) <> "004" Then
            Return False
        End If

        '--- Code und Text lesen
        Dim strZeile As String = SIA451Zeilen(SIA451zi).PadRight(167)

        Code = p_TextTrimedOrNothing(Mid(strZeile, FP24b, FL24b))
        Text = p_Get_Text60_2x30(strZeile, mLANLAVIKSpr)
        Return True

    End Function

    ''' <summary>
    ''' Looks in the U block for a line that, after its first character, starts with UZeilenCode and
    ''' whose rest has the same universal key as the given line. It returns that rest, or '' when
    ''' there is no U block or no match.
    ''' </summary>
    Private Function p_ImportUZeile(ByVal SIA451ZeilenIndex As Integer, ByVal UZeilenCode As String) As String

        'Keine Kopiervorlage
        If SIA451zi_Uvon <= 0 Then
            Return ""
        End If

        'Alle relevanten Kopiervorlagen durchgehen
        For kv_zi As Integer = SIA451zi_Uvon To SIA451zi_Ubis
            If String.Compare(SIA451Zeilen(kv_zi), 1, UZeilenCode, 0, UZeilenCode.Length) = 0 Then

                'Kopiervorlage mit gleichem Universalschlüssel wie die Zielzeile?
                Dim strVorlage As String = SIA451Zeilen(kv_zi).Substring(1 + UZeilenCode.Length)
                If p_UniversalschlüsselSIA451(SIA451Zeilen(SIA451ZeilenIndex)) = p_UniversalschlüsselSIA451(strVorlage) Then

                    'Kopiervorlage gefunden
                    Return strVorlage
                End If
            End If
        Next

        '--- Es liegt keine Kopiervorlage vor
        Return ""

    End Function

    ''' <summary>
    ''' Joins the two 30-character fields (columns 93-122 and 138-167) into one text through modLANLAVIK,
    ''' which also gets the language code.
    ''' </summary>
    Private Function p_Get_Text60_2x30(ByVal Zeile As String, ByVal LANLAVIKSpr As Integer) As String
        Dim strText30_1 As String = p_TextTrimedOrNothing(Mid(Zeile, FP23, FL23))
        Dim strText30_2 As String = p_TextTrimedOrNothing(Mid(Zeile, FP24e, FL24e))
        Dim strText60 As String = Nothing
        Call modLANLAVIK.Text_2x30_nach_60(strText30_1, strText30_2, strText60, LANLAVIKSpr)
        Return strText60
    End Function

#End Region

    ''' <summary>
    ''' Plain data holder for the A and Z line fields. Blank dates stay at the default Date and
    ''' blank texts stay Nothing after import.
    ''' </summary>
    Public Class ProjektDokumentenInfos
        Public DokumentBezugsdatum As Date
        Public Bauherr As String
        Public DokumentUrheber As String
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
        Public BezugsdokumentVersion As String
        Public BezugsdokumentIdentifikation As String
        Public AbsenderName As String
        Public AbsenderTelefon As String
        Public AbsenderSachbearbeiter As String
        Public AbsenderEMail As String

        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Condition types, written as one digit in column 5 of C1 lines. Only Skonto changes the
    ''' layout, adding the payment term in columns 36-41.
    ''' </summary>
    Public Enum Konditionsarten
        Rabatt = 1
        MWST = 2
        Skonto = 3
        Rückbehalt = 4
        Übrige = 5
    End Enum

End Class
