''' <summary>
''' Converts between the clsPBXF.DokPBXF document model and the .CRBX container: a zip whose .E1S
''' entry holds the SIA 451 text handled by clsIfA18_SIA451 (UTF-8). Each conversion keeps its
''' working state in the fields of this instance, so one instance must not run two conversions at
''' the same time.
''' </summary>
Public Class clsIfA18

    ''' <summary>
    ''' Exporter for one Save_Dok_to_CRBX run. It is created fresh after the document type has been
    ''' accepted and is set to Nothing in the Finally block, so it exists only while an export runs.
    ''' </summary>
    Private exp As clsIfA18_SIA451
    ''' <summary>
    ''' Importer for one Load_Dok_from_CRBX run. It holds the read position in the specification, so
    ''' every Import_* call below moves on from where the previous one stopped. The Finally block
    ''' sets it to Nothing.
    ''' </summary>
    Private imp As clsIfA18_SIA451

    ''' <summary>
    ''' Document being exported, set at the start of Save_Dok_to_CRBX and cleared in its Finally
    ''' block. All _DokData_Save_* helpers read it instead of taking it as a parameter, so they must
    ''' only be called from inside that method.
    ''' </summary>
    Private mDok As clsPBXF.DokPBXF
    ''' <summary>
    ''' Passed to Export_Initialize. True for types C and D, and for A when the document names an
    ''' exporting contractor.
    ''' </summary>
    Private mMitPreisen As Boolean
    ''' <summary>
    ''' Contractor whose texts, prices, quantities and conditions replace the document's own during
    ''' export. Nothing when the document type names no contractor or when no contractor in the list
    ''' has that address number. The export then uses the document's values.
    ''' </summary>
    Private mUnt As clsPBXF.DokPBXF.E_Body.E_Unternehmerliste.E_Unternehmer
    ''' <summary>
    ''' Created once and reloaded by every conversion from the given standard-unit file, or set
    ''' empty when the file is missing.
    ''' </summary>
    Private mSME As New clsIfA18_SME

    ' Alle vorhandenen Gliederungen
    Private mAlleOGL() As String, mAlleOGLAnz As Integer
    ''' <summary>
    ''' Entries have the form OGL, tab, PSL. The position-layer export looks them up in this form.
    ''' </summary>
    Private mAllePSL() As String, mAllePSLAnz As Integer
    ''' <summary>
    ''' mAlleKAG_Text runs parallel to mAlleKAG, with the same index and, after sorting, the same
    ''' order.
    ''' </summary>
    Private mAlleKAG() As String, mAlleKAGAnz As Integer, mAlleKAG_Text() As String
    ''' <summary>
    ''' mAlleEGL_Text runs parallel to mAlleEGL, with the same index and the same order.
    ''' </summary>
    Private mAlleEGL() As String, mAlleEGLAnz As Integer, mAlleEGL_Text() As String
    ''' <summary>
    ''' Codes of the ET structure in use, filled by p_Add_Code. Only the first mAlleETAnz entries
    ''' count, because the array may still be larger from an earlier export.
    ''' </summary>
    Private mAlleET() As String, mAlleETAnz As Integer
    ''' <summary>
    ''' Codes of the NGL structure in use. Only subquantities and variable structure rows add to it,
    ''' not the condition assignments.
    ''' </summary>
    Private mAlleNGL() As String, mAlleNGLAnz As Integer
    Private mAlleRGL() As String, mAlleRGLAnz As Integer
    ''' <summary>
    ''' Group codes of the AV structure in use. p_GliederungenSuchen also adds the primary variant
    ''' of each of these groups to mAlleAVV.
    ''' </summary>
    Private mAlleAVG() As String, mAlleAVGAnz As Integer
    ''' <summary>
    ''' Entries have the form group code, tab, variant code. The AV variant export looks them up in
    ''' that form.
    ''' </summary>
    Private mAlleAVV() As String, mAlleAVVAnz As Integer   ' Kombination AVGr + AVAr
    ''' <summary>
    ''' Lines read from the auxiliary files, each with code and text separated by a tab. They are
    ''' empty when the file is missing.
    ''' </summary>
    Private sgKAG() As String, sgKAGAnz As Integer
    ''' <summary>
    ''' Same form as sgKAG. During import a code found here with the same text is not stored in the
    ''' document.
    ''' </summary>
    Private sgEGL() As String, sgEGLAnz As Integer
    ''' <summary>
    ''' Detail-quantity groups to export, e.g. "1-99" or "1,3-5". Empty exports none.
    ''' </summary>
    Private mDetailmengen As String
    ''' <summary>
    ''' Import: chapter * 1000000 + position of each subquantity row (G6 with columns 14 to 17
    ''' blank). Import_Teilmenge returns them first, then the position's detail rows.
    ''' </summary>
    Private mTMKPosNr() As Integer, mTMKPosNrAnz As Integer
    ''' <summary>
    ''' Import: the subquantities with detail rows as Importdatei_AlleDetailmengen lists them,
    ''' keyed by chapter * 1000000 + position, a tab and the codes of that listing.
    ''' mDetailTM_Zeilen runs parallel to mDetailTM and holds each detail line after a vbLf.
    ''' </summary>
    Private mDetailTM() As String, mDetailTMAnz As Integer, mDetailTM_Zeilen() As String



    ''' <summary>
    ''' Überträgt Dokument in CRBX-Datei (Spezifikation als .E1S-Eintrag des Zip-Archivs)
    ''' </summary>
    Public Function Save_Dok_to_CRBX(Dok As clsPBXF.DokPBXF, Detailmengen As String, SMEDatei As String, KAGDatei As String, EGLDatei As String, CRBXDatei As String) As Boolean

        ' Any exception in the steps below ends in the Catch, so the caller only sees True or
        ' False.
        Try

            ' The auxiliary files are read again on every call, so changes to them take effect on
            ' the next export without creating a new instance.
            p_HilfsdateienLesen(SMEDatei, KAGDatei, EGLDatei)


            ' The working fields are set before anything is written, because every following
            ' helper reads them instead of taking parameters.
            mDok = Dok
            mMitPreisen = False
            mUnt = Nothing
            mDetailmengen = Detailmengen

            ' Address number of the contractor whose data is exported. 0 means the document's own
            ' values. Type A uses 0 even when it exports prices, so its prices come from the
            ' document itself.
            Dim lngExportUntAdrNr As Integer = 0
            Select Case Dok.Head.Dokument.Dokumententyp
                Case "A"
                    '   Anfrageabgabe
                    If Dok.Head.Dokument.ExportUntAdrNr <> 0 Then mMitPreisen = True
                    lngExportUntAdrNr = 0

                Case "B"
                    '   AnfrageBearbeitung
                    lngExportUntAdrNr = 0

                Case "C"
                    '   Angebot
                    lngExportUntAdrNr = Dok.Head.Dokument.ExportUntAdrNr
                    mMitPreisen = True

                Case "D"
                    '   Auftrag
                    lngExportUntAdrNr = Dok.Head.Dokument.WerkvertragUntAdrNr
                    mMitPreisen = True

                ' For a type other than A to D nothing is written and False is returned. The
                ' Finally block still clears the working fields.
                Case Else
                    Return False

            End Select

            ' The first contractor whose address number matches wins. If none matches, mUnt stays
            ' Nothing and the export silently falls back to the document's own texts and prices.
            If lngExportUntAdrNr > 0 Then
                With Dok.Body.Unternehmer
                    If .Unternehmer IsNot Nothing Then
                        For n As Integer = 0 To .Unternehmer.Length - 1
                            If .Unternehmer(n).UntAdresse.AdrNr = lngExportUntAdrNr Then
                                mUnt = .Unternehmer(n)
                                Exit For
                            End If
                        Next
                    End If
                End With
            End If

            '   Export Initialisieren
            exp = New clsIfA18_SIA451
            ' Export_Initialize must come before every other exp call. The following steps then
            ' fill exp in a fixed order: info, structures, positions, conditions.
            exp.Export_Initialize(mMitPreisen)

            '   Dokumenten-Info übertragen
            Call _DokData_Save_SIA451__Info()

            '   Gliederungs-Infos übertragen
            Call _DokData_Save_SIA451__Gliederungen()

            '   Positionen übertragen
            Call _DokData_Save_SIA451__Positionen()

            '   Total und Konditionen übertragen
            Call _DokData_Save_SIA451__Konditionen()

            '   Spezifikation als einzigen Eintrag ins Zip-Archiv schreiben
            Dim Spezifikation As String = exp.Export_SIA451String()
            ' The entry is named after the target file. For example, "Projekt.crbx" gives the
            ' entry "Projekt.E1S". ChangeExtension replaces only the last extension.
            Dim Dateiname As String = IO.Path.ChangeExtension(IO.Path.GetFileName(CRBXDatei), ".E1S")
            ' ZipArchiveMode.Create makes a new archive file. If the target already exists, Open
            ' throws and the method returns False, so the caller must remove an old file first.
            Using archive As IO.Compression.ZipArchive = IO.Compression.ZipFile.Open(CRBXDatei, IO.Compression.ZipArchiveMode.Create)
                ' UTF-8 without a byte order mark. Disposing the writer also closes the entry
                ' stream, and that must happen before the archive is disposed so the entry is
                ' complete.
                Using sw As New IO.StreamWriter(archive.CreateEntry(Dateiname).Open(), New Text.UTF8Encoding(False))
                    sw.Write(Spezifikation)
                End Using
            End Using
            ' True is returned only after the archive has been closed by the Using block, so a
            ' write error while closing still ends in the Catch.
            Return True


        Catch ex As Exception
            ' Any error in any step returns False.
            Return False

        Finally
            '   muss abgeräumt werden, damit nicht unnötige Ressourcen belegt sind
            exp = Nothing
            ' Only exp, mDok and mUnt are released. The code lists, auxiliary lines and mSME stay
            ' filled until the next call overwrites or resets them.
            mDok = Nothing
            mUnt = Nothing

        End Try

    End Function
    ''' <summary>
    ''' Each auxiliary file holds one entry per line, with code and text separated by a tab. A
    ''' missing file is treated as empty, not as an error.
    ''' </summary>
    Private Sub p_HilfsdateienLesen(SMEDatei As String, KAGDatei As String, EGLDatei As String)

        '   Standard-Mengeneinheiten
        If IO.File.Exists(SMEDatei) Then
            ' mSME is reloaded on each call, so an instance never keeps standard units from an
            ' earlier file.
            mSME.Setzen(IO.File.ReadAllLines(SMEDatei))
        Else
            mSME.Setzen(Nothing)
        End If

        '   KAG-Sachgruppen einlesen
        If IO.File.Exists(KAGDatei) Then
            sgKAG = IO.File.ReadAllLines(KAGDatei)
            sgKAGAnz = sgKAG.Length
        Else
            ' ReDim to -1 gives an empty array rather than Nothing. The lookups that loop to
            ' Length - 1 or to sgKAGAnz - 1 then simply do nothing.
            ReDim sgKAG(-1)
            sgKAGAnz = 0
        End If

        '   EG-Sachgruppen einlesen
        If IO.File.Exists(EGLDatei) Then
            sgEGL = IO.File.ReadAllLines(EGLDatei)
            sgEGLAnz = sgEGL.Length
        Else
            ReDim sgEGL(-1)
            sgEGLAnz = 0
        End If

    End Sub
    Private Sub _DokData_Save_SIA451__Info()

        ' The nested With blocks only set context. Every source value is written out in full, and
        ' only the target fields use the innermost With on exp.Info.
        With mDok.Head.Projekt
            With mDok.Head.Dokument
                With mDok.Head.Dokument.Infos
                    With exp.Info
                        .ProjektIdentifikation = mDok.Head.Projekt.Identifikation
                        .ProjektBezeichnung = mDok.Head.Projekt.Bezeichnung
                        .Bauherr = mDok.Head.Projekt.BauherrschaftID
                        .DokumentIdentifikation = mDok.Head.Dokument.Identifikation
                        .VergabeeinheitBezeichnung = mDok.Head.Dokument.Bezeichnung
                        .VergabeeinheitCode = ""
                        .DokumentTyp = mDok.Head.Dokument.Dokumententyp
                        .Sprachcode = mDok.Head.Dokument.LANLAVIKSpr
                        ' The dates are stored as strings in the document and converted here. An
                        ' empty string is replaced by the current date further down.
                        .DokumentBezugsdatum = clsIfA92.p_CDate_NoErr(mDok.Head.Dokument.Infos.S451_Datum)
                        .DokumentErstellungsdatum = clsIfA92.p_CDate_NoErr(mDok.Head.Dokument.Infos.S451_DatumSp)
                        .DokumentUrheber = mDok.Head.Dokument.Infos.S451_Urheber
                        .DokumentStatus = mDok.Head.Dokument.Infos.S451_Status
                        .DokumentVersion = clsIfA92.p_CInt_NoErr(mDok.Head.Dokument.Infos.S451_Version)
                        .StellungZurVorversion = mDok.Head.Dokument.Infos.S451_Vorversion
                        .Hilfsnummerierung = clsIfA92.p_CInt_NoErr(mDok.Head.Dokument.Infos.S451_HilfsNr)
                        .BezugsdokumentIdentifikation = mDok.Head.Dokument.Infos.BD_ID
                        .BezugsdokumentVersion = mDok.Head.Dokument.Infos.BD_Ver
                        .BezugsdokumentUrheber = mDok.Head.Dokument.Infos.BD_Urh
                        .AbsenderIdentifikation = mDok.Head.Dokument.Infos.S451_A_ID
                        .AbsenderName = mDok.Head.Dokument.Infos.S451_A_Name
                        .AbsenderTelefon = mDok.Head.Dokument.Infos.S451_A_Tel
                        .AbsenderSachbearbeiter = mDok.Head.Dokument.Infos.S451_A_Sachb
                        .AbsenderEMail = mDok.Head.Dokument.Infos.S451_A_Email
                        ' The export date is always the moment of this run, not a value from the
                        ' document.
                        .ExportDatum = Now
                        ' The manufacturer name and phone number are fixed strings written into
                        ' every export. Only the program version and extra info come from the
                        ' document.
                        .SWHerstellerName = "Valdalor Informatik"
                        .SWHerstellerTelefon = "+41 00 000 00 00"
                        .ProgrammVersion = mDok.App.AppVersion
                        .ProgrammExtraInfo = mDok.App.AppInfo

                        '   Defaultwerte setzen
                        If String.IsNullOrEmpty(mDok.Head.Dokument.Infos.S451_Datum) Then _
                            .DokumentBezugsdatum = Date.Now

                        ' The defaults are applied after the conversion above, so they override
                        ' what p_CDate_NoErr returned for an empty date. A missing status becomes
                        ' "A".
                        If String.IsNullOrEmpty(mDok.Head.Dokument.Infos.S451_DatumSp) Then _
                            .DokumentErstellungsdatum = Date.Now

                        If String.IsNullOrEmpty(mDok.Head.Dokument.Infos.S451_Status) Then _
                           .DokumentStatus = "A"

                    End With

                End With

            End With

        End With

    End Sub
    ''' <summary>
    ''' Collects the codes in use first. Only OGL, AV and ET entries are filtered by use. KAG and
    ''' EGL export exactly the collected codes and their parents, with texts completed from the
    ''' document or the auxiliary files.
    ''' </summary>
    Private Sub _DokData_Save_SIA451__Gliederungen()

        '   Alle verwendeten Gliederungen suchen
        Call p_GliederungenSuchen()

        ' A structure is written only when at least one of its codes is used by an active position
        ' or a condition. A structure defined in the head but never used is left out completely.
        If mAlleOGLAnz > 0 Then
            With mDok.Head.Gliederungen
                If .OGL IsNot Nothing Then
                    ' One running number per structure, shared by objects and their position
                    ' layers, so each Export_Gld_OGLPos call gets the next index. For example,
                    ' object X with two used layers gives 0, 1 and 2.
                    Dim intVonPosNr As Integer = 0
                    With .OGL
                        '   Gliederungs-Verwalter-Daten exportieren
                        Call exp.Export_Gld_OGL(.Gliederungsverwalter, 0)

                        '   Positions-Datens exportieren
                        For n As Integer = 0 To .Objekt.Length - 1
                            With .Objekt(n)
                                ' Array.IndexOf compares exactly, while p_Add_OGL collected the
                                ' codes ignoring case. An object whose code differs only in case
                                ' from the used code is therefore not exported.
                                Dim strTemp As String = .Code
                                '   Objekt nur dann übertragen, wenn es im Leistungsverzeichnis überhaupt verwendet wird
                                If Array.IndexOf(mAlleOGL, strTemp) >= 0 Then
                                    ' den Objekt-Code mit exportieren
                                    exp.Export_Gld_OGLPos(intVonPosNr, strTemp, Nothing, .Text)
                                    ' The object itself is written with Nothing as sub-code. Its
                                    ' position layers follow directly after it with the same
                                    ' object code, which is how the import attaches them again.
                                    intVonPosNr += 1

                                    '   Positionslagen
                                    If mAllePSLAnz > 0 AndAlso .Positionslage IsNot Nothing Then
                                        For i As Integer = 0 To .Positionslage.Length - 1
                                            ' The key is built as object code, tab, layer code,
                                            ' the same form p_Add_OGL stores in mAllePSL.
                                            With .Positionslage(i)
                                                '   Positionslage nur dann übertragen, wenn sie im verwendet wird
                                                If Array.IndexOf(mAllePSL, strTemp & vbTab & .Code) >= 0 Then
                                                    exp.Export_Gld_OGLPos(intVonPosNr, strTemp, .Code, .Text)
                                                    intVonPosNr += 1
                                                End If
                                            End With
                                        Next
                                    End If
                                End If
                            End With
                        Next
                    End With
                End If
            End With
        End If

        '   Kostenart exportieren, alle in der Gliederung werden exportiert
        If mAlleKAGAnz > 0 Then
            ' KAG positions get their own running number starting at 0, independent of the OGL
            ' numbering.
            Dim intVonPosNr As Integer = 0
            With mDok.Head.Gliederungen
                If .KAG IsNot Nothing Then
                    ' Choose maps Standardgliederung 1 to "BKP" and 2 to "SKP". Any other value
                    ' gives Nothing. The import maps these names back to the same numbers.
                    With .KAG
                        '   Gliederungs-Verwalter-Daten exportieren
                        Dim strGliederung As String = Choose(.Standardgliederung, "BKP", "SKP")
                        Call exp.Export_Gld_KAG(.Gliederungsverwalter, strGliederung, .Ausgabejahr, 0)

                        ' The text array is sized to exactly the number of collected codes. It
                        ' runs parallel to mAlleKAG until the sort below reorders both together.
                        ReDim mAlleKAG_Text(mAlleKAGAnz - 1)

                        '   Sachgruppen-Text aus der Gliederung in die all-Gruppen-Codes übertragen
                        If .Kostenart IsNot Nothing Then
                            For n As Integer = 0 To .Kostenart.Length - 1
                                With .Kostenart(n)
                                    Dim strTemp As String = .Code
                                    For m As Integer = 0 To mAlleKAGAnz - 1
                                        ' Matching ignores case. The collected code then takes the
                                        ' spelling used in the document's structure, so the export
                                        ' writes the structure's spelling.
                                        If String.Compare(mAlleKAG(m), strTemp, True) = 0 Then
                                            mAlleKAG(m) = strTemp
                                            mAlleKAG_Text(m) = .Text
                                        End If
                                    Next
                                End With
                            Next
                        End If

                        '   Text suchen in Datei
                        For n As Integer = 0 To mAlleKAGAnz - 1
                            ' Texts are searched in the order structure, auxiliary file, fallback.
                            ' A code added only as a parent by p_Add_KAG often has no entry in the
                            ' document and gets its text from the file.
                            If String.IsNullOrEmpty(mAlleKAG_Text(n)) Then
                                Dim strTemp As String = mAlleKAG(n) & vbTab
                                ' The file line must start with the code followed by a tab. For
                                ' example, code "21" matches "21<tab>Rohbau" but not "211<tab>…".
                                ' The first matching line wins.
                                For m As Integer = 0 To sgKAG.Length - 1
                                    If sgKAG(m).StartsWith(strTemp) Then
                                        mAlleKAG_Text(n) = sgKAG(m).Substring(strTemp.Length)
                                        Exit For
                                    End If
                                Next
                                If String.IsNullOrEmpty(mAlleKAG_Text(n)) Then
                                    ' The fallback keeps every exported code with a non-empty
                                    ' text. For example, code "29" with no text anywhere is
                                    ' written as "Text [29]".
                                    mAlleKAG_Text(n) = "Text [" & mAlleKAG(n) & "]"
                                End If
                            End If
                        Next

                        '   Sortieren
                        If mAlleKAGAnz > 1 Then
                            ' Array.Sort with two arrays sorts by code and moves each text along
                            ' with its code. Parents therefore come before their children, because
                            ' a shorter prefix sorts first.
                            Array.Sort(mAlleKAG, mAlleKAG_Text)
                        End If

                        '   Positionen exportieren
                        For n As Integer = 0 To mAlleKAGAnz - 1
                            ' den Objekt-Code mit exportieren
                            Call exp.Export_Gld_KAGPos(intVonPosNr, mAlleKAG(n), Nothing, mAlleKAG_Text(n))
                            intVonPosNr += 1
                        Next
                    End With
                End If

            End With
        End If

        '   EG-Gliederung exportieren, alle in der Gliederung werden exportiert
        If mAlleEGLAnz > 0 Then
            Dim intVonPosNr As Integer = 0
            With mDok.Head.Gliederungen
                If .EGL IsNot Nothing Then
                    ' Choose maps 1 to "EKG", 2 to "eBKP-H" and 3 to "eBKP-T". Any other value
                    ' gives Nothing. This is the inverse of the mapping in
                    ' _DokData_Load_SIA451__Gliederungen_EGL.
                    With .EGL
                        '   Gliederungs-Verwalter-Daten exportieren
                        Dim strGliederung As String = Choose(.Standardgliederung, "EKG", "eBKP-H", "eBKP-T")
                        Call exp.Export_Gld_EGL(.Gliederungsverwalter, strGliederung, .Ausgabejahr, 0)

                        ' Same order as for KAG: texts from the structure, then from the EGL
                        ' auxiliary file, then a fallback. Each code's text ends at the same index
                        ' as its code after the sort.
                        ReDim mAlleEGL_Text(mAlleEGLAnz - 1)

                        '   Sachgruppen-Text aus der Gliederung in die all-Gruppen-Codes übertragen
                        If .Element IsNot Nothing Then
                            For n As Integer = 0 To .Element.Length - 1
                                With .Element(n)
                                    Dim strTemp As String = .Code
                                    For m As Integer = 0 To mAlleEGLAnz - 1
                                        If String.Compare(mAlleEGL(m), strTemp, True) = 0 Then
                                            mAlleEGL(m) = strTemp
                                            mAlleEGL_Text(m) = .Text
                                        End If
                                    Next
                                End With
                            Next
                        End If

                        '   Text suchen in Datei
                        For n As Integer = 0 To mAlleEGLAnz - 1
                            ' Only codes still without text are looked up in the file, so a text
                            ' from the document's structure always takes precedence.
                            If String.IsNullOrEmpty(mAlleEGL_Text(n)) Then
                                Dim strTemp As String = mAlleEGL(n) & vbTab
                                For m As Integer = 0 To sgEGL.Length - 1
                                    If sgEGL(m).StartsWith(strTemp) Then
                                        mAlleEGL_Text(n) = sgEGL(m).Substring(strTemp.Length)
                                        Exit For
                                    End If
                                Next
                                If String.IsNullOrEmpty(mAlleEGL_Text(n)) Then
                                    mAlleEGL_Text(n) = "Text [" & mAlleEGL(n) & "]"
                                End If
                            End If
                        Next

                        '   Sortieren
                        If mAlleEGLAnz > 1 Then
                            ' Codes and texts are sorted together, so index n of both arrays still
                            ' belongs to the same element after the sort.
                            Array.Sort(mAlleEGL, mAlleEGL_Text)
                        End If

                        '   Positionen exportieren
                        For n As Integer = 0 To mAlleEGLAnz - 1
                            ' den Objekt-Code mit exportieren
                            Call exp.Export_Gld_EGLPos(intVonPosNr, mAlleEGL(n), Nothing, mAlleEGL_Text(n), Nothing)
                            intVonPosNr += 1
                        Next
                    End With
                End If
            End With
        End If

        '   AV-Gliederung exportieren, alle in der Gliederung werden exportiert
        If mAlleAVGAnz > 0 Then
            Dim intVonPosNr As Integer = 0
            With mDok.Head.Gliederungen
                If .AV IsNot Nothing Then
                    With .AV
                        '   Gliederungs-Verwalter-Daten exportieren
                        Call exp.Export_Gld_AV(.Gliederungsverwalter)

                        '   Sachgruppen-Text aus der Gliederung in die all-Gruppen-Codes übertragen
                        If .Gruppe IsNot Nothing Then
                            For n As Integer = 0 To .Gruppe.Length - 1
                                With .Gruppe(n)
                                    ' Only groups listed in mAlleAVG are written. Because
                                    ' p_GliederungenSuchen adds each used group's primary variant,
                                    ' that variant is in mAlleAVV even when no position refers to
                                    ' it.
                                    Dim strTemp As String = .Code
                                    '   Objekt nur dann übertragen, wenn es im Leistungsverzeichnis überhaupt verwendet wird
                                    If Array.IndexOf(mAlleAVG, strTemp) >= 0 Then
                                        ' den Objekt-Code mit exportieren
                                        Call exp.Export_Gld_AVPos(intVonPosNr, strTemp, Nothing, .Text, .Primärvariante)
                                        intVonPosNr += 1

                                        '   Varianten-Elemente
                                        If mAlleAVVAnz > 0 AndAlso .Variante IsNot Nothing Then
                                            ' Variants follow their group directly with the
                                            ' group's code and share the group's running number.
                                            ' The group row passes the primary variant, and the
                                            ' variant rows pass Nothing for it.
                                            For i As Integer = 0 To .Variante.Length - 1
                                                With .Variante(i)
                                                    '   Eintrag nur dann übertragen, wenn es im verwendet wird
                                                    If Array.IndexOf(mAlleAVV, strTemp & vbTab & .Code) >= 0 Then
                                                        Call exp.Export_Gld_AVPos(intVonPosNr, strTemp, .Code, .Text, Nothing)
                                                        intVonPosNr += 1
                                                    End If
                                                End With
                                            Next
                                        End If
                                    End If
                                End With
                            Next
                        End If
                    End With
                End If

            End With
        End If

        '   ET-Gliederung exportieren, alle in der Gliederung werden exportiert
        '   die Texte werden hier ebenfalls separat geführt
        If mAlleETAnz > 0 Then
            Dim intVonPosNr As Integer = 0
            With mDok.Head.Gliederungen
                If .ET IsNot Nothing Then
                    With .ET
                        '   Gliederungs-Verwalter-Daten exportieren
                        Call exp.Export_Gld_ET(.Gliederungsverwalter, 0)

                        If .Einrichtungstyp IsNot Nothing Then
                            For n As Integer = 0 To .Einrichtungstyp.Length - 1
                                With .Einrichtungstyp(n)
                                    ' ET is a flat list: each used type is written once, with no
                                    ' sub-entries, in the order of the document's structure.
                                    Dim strTemp As String = .Code
                                    '   Objekt nur dann übertragen, wenn es im Leistungsverzeichnis überhaupt verwendet wird
                                    If Array.IndexOf(mAlleET, strTemp) >= 0 Then
                                        ' den Objekt-Code mit exportieren
                                        Call exp.Export_Gld_ETPos(intVonPosNr, strTemp, .Text)
                                        intVonPosNr += 1
                                    End If
                                End With
                            Next
                        End If
                    End With
                End If

            End With
        End If

        '   Nutzungs-Gliederung exportieren, nur die verwendeten Einträge
        If mAlleNGLAnz > 0 AndAlso mDok.Head.Gliederungen.NGL IsNot Nothing Then
            ' Unlike the structures above, NGL and RGL test for the structure inside the If
            ' condition. Codes used by positions but missing from the structure write nothing.
            Dim intVonPosNr As Integer = 0
            With mDok.Head.Gliederungen.NGL
                Call exp.Export_Gld_NGL(.Gliederungsverwalter, 0)
                If .Nutzung IsNot Nothing Then
                    For Each Eintrag As clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_NGL.E_G_Nutzung In .Nutzung
                        If Array.IndexOf(mAlleNGL, Eintrag.Code) >= 0 Then
                            Call exp.Export_Gld_NGLPos(intVonPosNr, Eintrag.Code, Eintrag.Text)
                            intVonPosNr += 1
                        End If
                    Next
                End If
            End With
        End If

        '   Raum-Gliederung exportieren, nur die verwendeten Einträge
        If mAlleRGLAnz > 0 AndAlso mDok.Head.Gliederungen.RGL IsNot Nothing Then
            ' The room structure is handled exactly like the usage structure, with its own running
            ' number.
            Dim intVonPosNr As Integer = 0
            With mDok.Head.Gliederungen.RGL
                Call exp.Export_Gld_RGL(.Gliederungsverwalter, 0)
                If .Raum IsNot Nothing Then
                    For Each Eintrag As clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_RGL.E_G_Raum In .Raum
                        If Array.IndexOf(mAlleRGL, Eintrag.Code) >= 0 Then
                            Call exp.Export_Gld_RGLPos(intVonPosNr, Eintrag.Code, Eintrag.Text)
                            intVonPosNr += 1
                        End If
                    Next
                End If
            End With
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the used-code lists from scratch on each export. The counts are reset but the
    ''' arrays are not, so only the first Anz entries of each array are valid.
    ''' </summary>
    Private Sub p_GliederungenSuchen()

        '   Alle vorhandenen Gliederungen suchen
        mAlleOGLAnz = 0
        mAllePSLAnz = 0
        mAlleKAGAnz = 0
        mAlleEGLAnz = 0
        mAlleAVGAnz = 0
        mAlleAVVAnz = 0
        mAlleETAnz = 0
        mAlleNGLAnz = 0
        mAlleRGLAnz = 0

        With mDok.Body

            '------------------------------------------------------------------------------
            '   Gliederung aller Positionen und Varianten analysieren und Übersichten erstellen
            '------------------------------------------------------------------------------
            If .Kapitel IsNot Nothing Then
                For Each Kap As clsPBXF.DokPBXF.E_Body.E_Kapitel In .Kapitel
                    ' Inactive chapters and positions add no codes. This differs from
                    ' _DokData_Save_SIA451__Positionen, which still exports some inactive
                    ' positions, so their codes may be missing from the structures.
                    If Kap.Inaktiv Then Continue For
                    If Kap.Position Is Nothing Then Continue For
                    With Kap
                        For Each Pos As clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position In Kap.Position
                            If Pos.Inaktiv Then Continue For

                            ' A position number that is not a multiple of 10 is a service
                            ' position, whose codes sit in its subquantities. Numbers like 110 or
                            ' 200 carry structure rows on the position itself. For example, 111
                            ' reads Teilmenge and 110 reads Gliederung.
                            If Pos.PosNr Mod 10 <> 0 Then
                                '------------------------------------------------------------------------------
                                '   LPos
                                '------------------------------------------------------------------------------
                                If Pos.Leistungsposition IsNot Nothing Then
                                    With Pos.Leistungsposition
                                        '------------------------------------------------------------------------------
                                        '   Teilmengen
                                        '------------------------------------------------------------------------------
                                        If .Teilmenge IsNot Nothing Then
                                            For Each Tm As clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position.E_LP.E_LP_Teilmenge In .Teilmenge
                                                With Tm.Gliederung

                                                    ' Each call adds a code only once, ignoring case.
                                                    ' KAG and EGL also add all their shorter parent
                                                    ' codes.
                                                    Call p_Add_OGL(.OGL, .PSL)
                                                    Call p_Add_KAG(.KAG)
                                                    Call p_Add_EGL(.EGL)
                                                    Call p_Add_AV(.AVGR, .AVAR)
                                                    Call p_Add_Code(.ET, mAlleET, mAlleETAnz)
                                                    Call p_Add_Code(.NGL, mAlleNGL, mAlleNGLAnz)
                                                    Call p_Add_Code(.RGL, mAlleRGL, mAlleRGLAnz)
                                                End With
                                            Next

                                        End If

                                    End With
                                End If

                            Else
                                ' These rows are what _DokData_Save_SIA451__Positionen writes with
                                ' Export_VBGliederung for the same positions.
                                If Pos.Gliederung IsNot Nothing Then
                                    For Each Varlfd As clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position.E_VB_Gliederung In Pos.Gliederung
                                        With Varlfd
                                            Call p_Add_OGL(.OGL, .PSL)
                                            Call p_Add_KAG(.KAG)
                                            Call p_Add_EGL(.EGL)
                                            Call p_Add_AV(.AVGR, .AVAR)
                                            Call p_Add_Code(.ET, mAlleET, mAlleETAnz)
                                            Call p_Add_Code(.NGL, mAlleNGL, mAlleNGLAnz)
                                            Call p_Add_Code(.RGL, mAlleRGL, mAlleRGLAnz)
                                        End With
                                    Next
                                End If

                            End If

                        Next

                    End With

                Next

            End If

            '------------------------------------------------------------------------------
            '   konditionen mit Kapitel-Yuordnungen
            '------------------------------------------------------------------------------
            If .Konditionen IsNot Nothing Then
                ' Condition assignments add OGL, PSL, KAG, EGL, AV and ET codes, but no NGL or RGL
                ' codes, because the assignments carry none.
                With .Konditionen
                    If .Kondition IsNot Nothing Then
                        For Each Kond As clsPBXF.DokPBXF.E_Body.E_Konditionen.E_Kondition In .Kondition
                            With Kond
                                If .Konditionszuordnung IsNot Nothing Then
                                    For Each uidg As clsPBXF.DokPBXF.E_Body.E_Konditionen.E_Kondition.E_K_Gliederung In .Konditionszuordnung
                                        With uidg
                                            Call p_Add_OGL(.OGL, .PSL)
                                            Call p_Add_KAG(.KAG)
                                            Call p_Add_EGL(.EGL)
                                            Call p_Add_AV(.AVGR, .AVAR)
                                            Call p_Add_Code(.ET, mAlleET, mAlleETAnz)
                                        End With
                                    Next
                                End If
                            End With
                        Next
                    End If

                End With
            End If

        End With

        '--------------------------------------------------------------------------------
        '   alle AV-Varianten durchführen
        '--------------------------------------------------------------------------------
        If mAlleAVGAnz > 0 AndAlso mDok.Head.Gliederungen.AV IsNot Nothing AndAlso mDok.Head.Gliederungen.AV.Gruppe IsNot Nothing Then
            With mDok.Head.Gliederungen.AV
                For Each AVGr As String In mAlleAVG
                    For Each Grp As clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_AV.E_G_AVGr In .Gruppe
                        If Grp.Code = AVGr Then
                            ' p_Add_AV finds the group already present, so only the variant part
                            ' can add a new entry. An empty or "*"-ending primary variant adds
                            ' nothing.
                            Call p_Add_AV(AVGr, Grp.Primärvariante)
                        End If
                    Next
                Next
            End With
        End If

    End Sub
    ''' <summary>
    ''' Codes ending in "*" are skipped, both for the object and for its position layer.
    ''' </summary>
    Private Sub p_Add_OGL(OGL As String, PSL As String)
        '------------------------------------------------------------------------------
        '   Gliederung ankerkennen
        '------------------------------------------------------------------------------
        If String.IsNullOrEmpty(OGL) Then Exit Sub
        ' A wildcard object also stops the layer, because the method exits before the layer part.
        If OGL.EndsWith("*") Then Exit Sub

        '------------------------------------------------------------------------------
        '   OGL-Code noch nicht vorhanden? --> nachtragen
        '------------------------------------------------------------------------------
        Dim blnGefunden As Boolean = False
        ' The search ignores case, so "a1" and "A1" count as one object. The first spelling met is
        ' kept.
        For n As Integer = 0 To mAlleOGLAnz - 1
            If String.Compare(mAlleOGL(n), OGL, True) = 0 Then
                blnGefunden = True
                Exit For
            End If
        Next

        ' The array grows by one element per new code. ReDim Preserve copies the array each time,
        ' which is acceptable for the small number of codes per document.
        If Not blnGefunden Then
            mAlleOGLAnz += 1
            ReDim Preserve mAlleOGL(mAlleOGLAnz - 1)
            mAlleOGL(mAlleOGLAnz - 1) = OGL
        End If

        '------------------------------------------------------------------------------
        '   PSL-Eintrag  - noch nicht vorhanden? --> nachtragen
        '------------------------------------------------------------------------------
        If String.IsNullOrEmpty(PSL) Then Exit Sub
        If PSL.EndsWith("*") Then Exit Sub

        ' The layer is stored together with its object, so the same layer code under two objects
        ' gives two entries.
        Dim strPSL As String = OGL & vbTab & PSL
        For n As Integer = 0 To mAllePSLAnz - 1
            If String.Compare(mAllePSL(n), strPSL, True) = 0 Then
                '   bereits vorhanden
                Exit Sub
            End If
        Next

        mAllePSLAnz += 1
        ReDim Preserve mAllePSL(mAllePSLAnz - 1)
        mAllePSL(mAllePSLAnz - 1) = strPSL

    End Sub
    ''' <summary>
    ''' Collects a cost-type code and then, through recursion, every shorter prefix of it as its
    ''' parent groups.
    ''' </summary>
    Private Sub p_Add_KAG(KAG As String)
        '------------------------------------------------------------------------------
        '   Gliederung ankerkennen
        '------------------------------------------------------------------------------
        If String.IsNullOrEmpty(KAG) Then Exit Sub
        ' The "*" check also applies to each parent produced by the recursion, so a prefix ending
        ' in "*" stops the chain there.
        If KAG.EndsWith("*") Then Exit Sub

        '------------------------------------------------------------------------------
        '   KAG-Code noch nicht vorhanden? --> nachtragen
        '------------------------------------------------------------------------------
        For n As Integer = 0 To mAlleKAGAnz - 1
            ' An existing code ends the method before the recursion. Its parents were added when
            ' it was first added, so the chain is not walked again.
            If String.Compare(mAlleKAG(n), KAG, True) = 0 Then
                Exit Sub
            End If
        Next

        ' The code is stored with the spelling the caller passed in.
        ' _DokData_Save_SIA451__Gliederungen may later replace it with the structure's spelling.
        mAlleKAGAnz += 1
        ReDim Preserve mAlleKAG(mAlleKAGAnz - 1)
        mAlleKAG(mAlleKAGAnz - 1) = KAG

        '------------------------------------------------------------------------------
        '   höhere Gruppen miteinbeziehen?
        '------------------------------------------------------------------------------
        Dim strNextHighKAG As String = KAG.Substring(0, KAG.Length - 1)
        ' Cuts one character per step until the string is empty. For example, "211.5" adds
        ' "211.5", "211.", "211", "21" and "2". Any character, a dot included, counts as one
        ' level.
        p_Add_KAG(strNextHighKAG)

    End Sub
    Private Sub p_Add_EGL(EGL As String)
        '------------------------------------------------------------------------------
        '   Gliederung ankerkennen
        '------------------------------------------------------------------------------
        If String.IsNullOrEmpty(EGL) Then Exit Sub
        If EGL.EndsWith("*") Then Exit Sub

        '------------------------------------------------------------------------------
        '   EGL-Code noch nicht vorhanden? --> nachtragen
        '------------------------------------------------------------------------------
        For n As Integer = 0 To mAlleEGLAnz - 1
            If String.Compare(mAlleEGL(n), EGL, True) = 0 Then
                Exit Sub
            End If
        Next

        mAlleEGLAnz += 1
        ReDim Preserve mAlleEGL(mAlleEGLAnz - 1)
        mAlleEGL(mAlleEGLAnz - 1) = EGL

        '------------------------------------------------------------------------------
        '   höhere Gruppen miteinbeziehen?
        '------------------------------------------------------------------------------
        Dim strNextHighEGL As String = EGL.Substring(0, EGL.Length - 1)
        p_Add_EGL(strNextHighEGL)

    End Sub
    ''' <summary>
    ''' Collects an AV group and, if given, the variant within it. The variant key is group, tab,
    ''' variant, the form the AV export looks up.
    ''' </summary>
    Private Sub p_Add_AV(AVG As String, AVV As String)
        '------------------------------------------------------------------------------
        '   Gliederung ankerkennen
        '------------------------------------------------------------------------------
        If String.IsNullOrEmpty(AVG) Then Exit Sub
        If AVG.EndsWith("*") Then Exit Sub

        '------------------------------------------------------------------------------
        '   AVG-Code noch nicht vorhanden? --> nachtragen
        '------------------------------------------------------------------------------
        Dim blnGefunden As Boolean = False
        For n As Integer = 0 To mAlleAVGAnz - 1
            If String.Compare(mAlleAVG(n), AVG, True) = 0 Then
                blnGefunden = True
                Exit For
            End If
        Next

        If Not blnGefunden Then
            mAlleAVGAnz += 1
            ReDim Preserve mAlleAVG(mAlleAVGAnz - 1)
            mAlleAVG(mAlleAVGAnz - 1) = AVG
        End If

        '------------------------------------------------------------------------------
        '   AVV-Eintrag  - noch nicht vorhanden? --> nachtragen
        '------------------------------------------------------------------------------
        If String.IsNullOrEmpty(AVV) Then Exit Sub
        If AVV.EndsWith("*") Then Exit Sub

        ' A variant is always stored together with its group, even when the group was already
        ' present.
        Dim strAVV As String = AVG & vbTab & AVV
        For n As Integer = 0 To mAlleAVVAnz - 1
            If String.Compare(mAlleAVV(n), strAVV, True) = 0 Then
                '   bereits vorhanden
                Exit Sub
            End If
        Next

        mAlleAVVAnz += 1
        ReDim Preserve mAlleAVV(mAlleAVVAnz - 1)
        mAlleAVV(mAlleAVVAnz - 1) = strAVV

    End Sub
    ''' <summary>
    ''' Collects a code of a flat structure (ET, NGL, RGL) once, ignoring case.
    ''' </summary>
    Private Sub p_Add_Code(Code As String, ByRef Alle() As String, ByRef Anz As Integer)
        '------------------------------------------------------------------------------
        '   Gliederung ankerkennen
        '------------------------------------------------------------------------------
        If String.IsNullOrEmpty(Code) Then Exit Sub
        If Code.EndsWith("*") Then Exit Sub

        '------------------------------------------------------------------------------
        '   Code noch nicht vorhanden? --> nachtragen
        '------------------------------------------------------------------------------
        For n As Integer = 0 To Anz - 1
            If String.Compare(Alle(n), Code, True) = 0 Then
                Exit Sub
            End If
        Next

        ' Alle is ByRef, so the ReDim replaces the caller's field array itself, for example
        ' mAlleET, and the count is updated the same way.
        Anz += 1
        ReDim Preserve Alle(Anz - 1)
        Alle(Anz - 1) = Code

    End Sub
    ''' <summary>
    ''' Writes chapters, positions, variables, structure rows and subquantities through exp. Missing
    ''' titles, units and insertion points come from mSME. With a contractor set, its texts, prices
    ''' and quantities replace the document's.
    ''' </summary>
    Private Sub _DokData_Save_SIA451__Positionen()

        With mDok.Body

            '------------------------------------------------------------------------------
            '   Kapitel übertragen
            '------------------------------------------------------------------------------
            If .Kapitel IsNot Nothing Then
                For n As Integer = 0 To .Kapitel.Length - 1
                    With .Kapitel(n)
                        ' An inactive chapter is skipped with all its positions, including reserve
                        ' positions.
                        If .Inaktiv Then Continue For

                        ' Kapitel übertragen
                        Dim intKapNr As Integer = .KapNr
                        ' An empty chapter title is filled from the standard-unit data for that
                        ' chapter number.
                        Dim strKapTitel As String = .Titel
                        If String.IsNullOrEmpty(strKapTitel) Then _
                            strKapTitel = mSME.Kapiteltitel(intKapNr)
                        exp.Export_Kapitel(intKapNr, .Version, strKapTitel)

                        ' Positionen übertragen
                        If .Position IsNot Nothing Then
                            For m As Integer = 0 To .Position.Length - 1
                                With .Position(m)

                                    '   Wenn die Pos-Nr aktiv ist, die Plazhalter-Posnr aber sind übergeordnete Bereiche = inaktiv,
                                    '   dann müssen die Inhtalte trotzdem übertragen werden, sonst gehen alle Zusatz- und Reserve-Positionen verloren
                                    Dim blnInaktiv As Boolean = .Inaktiv
                                    ' An inactive position is still exported when clsIfA92's
                                    ' checks find its parent position active and at least one of
                                    ' its variables active.
                                    If blnInaktiv Then
                                        If clsIfA92._DokData_Save_SIA451__Positionen_ÜPosAktiv(mDok.Body.Kapitel(n), .PosNr) Then
                                            If clsIfA92._DokData_Save_SIA451__Positionen_PosHatAktiveVar(.Variable) Then _
                                                blnInaktiv = False
                                        End If
                                    End If

                                    ' From here on blnInaktiv decides, not .Inaktiv. Positions
                                    ' revived above are exported like active ones.
                                    If Not blnInaktiv Then
                                        Dim intPosNr As Integer = .PosNr
                                        Dim strPosText As String = .Suchtitel
                                        If String.IsNullOrEmpty(strPosText) Then _
                                            strPosText = mSME.Suchtitel(intKapNr, intPosNr)
                                        exp.Export_Position(intKapNr, intPosNr, strPosText, .ECO)

                                        ' Variablen der Pos übertragen
                                        If .Variable IsNot Nothing Then
                                            For v As Integer = 0 To .Variable.Length - 1
                                                With .Variable(v)
                                                    If .Inaktiv Then Continue For

                                                    '   Einfügepunkte
                                                    Dim intVarNr As Integer = .VarNr
                                                    Dim int_oEinfPt As Integer
                                                    Dim int_uEinfPt As Integer
                                                    ' Reserve positions always use insertion points 1
                                                    ' and 1 and never ask mSME.
                                                    If modLANLAVIK.IstReserveposition(intKapNr, intPosNr) Then
                                                        '   Bei den Reserve-Positionen wird die Standardposition verwendet (Schaltzustand 1) der Auswahl-MEs
                                                        int_oEinfPt = 1
                                                        int_uEinfPt = 1

                                                    ElseIf Not mSME.Einfügepunkt(intKapNr, intPosNr, intVarNr, int_oEinfPt, int_uEinfPt) Then
                                                        ' Einfügepunkt returns the two points through its
                                                        ' ByRef arguments. When it has no entry, both fall
                                                        ' back to 1, the same as for reserve positions.
                                                        int_oEinfPt = 1
                                                        int_uEinfPt = 1

                                                    End If

                                                    Dim strTextN As String = .Text
                                                    Dim intTextUntN As Integer = .EPktUnternehmer
                                                    ' EPktUnternehmer is the 1-based character position
                                                    ' where the contractor's text starts. 0 means the
                                                    ' variable has no contractor text, and then the
                                                    ' document text goes out unchanged.
                                                    If intTextUntN > 0 AndAlso mUnt IsNot Nothing Then
                                                        '   individueller Text wenn Unternehmer-Text vorhanden ist
                                                        Dim strTextU As String = Nothing
                                                        Call _DokData_Save_SIA451__Positionen_UntText(intKapNr, intPosNr, intVarNr, strTextU)
                                                        ' Padding first guarantees the cut below never runs
                                                        ' past the end of a short text.
                                                        strTextN = strTextN & Space(intTextUntN)
                                                        ' Keeps the first intTextUntN - 1 characters, so the
                                                        ' contractor text begins at character intTextUntN.
                                                        ' For example, with text "Ab" and 5, the result is
                                                        ' "Ab" plus two spaces, then the contractor text
                                                        ' from character 5.
                                                        strTextN = strTextN.Substring(0, intTextUntN - 1)
                                                        If Not String.IsNullOrEmpty(strTextU) Then strTextN = strTextN & strTextU
                                                    End If
                                                    ' intTextUntN is passed even without a contractor,
                                                    ' so the exported record still marks where a
                                                    ' contractor may insert text.
                                                    exp.Export_Variable(intKapNr, intPosNr, intVarNr, strTextN, intTextUntN, .Alternativgruppe, .Old_AltVarAuswahlUnt, int_oEinfPt, int_uEinfPt, Nothing)
                                                End With
                                            Next
                                        End If

                                        ' Multiples of 10 carry structure rows, and other numbers
                                        ' carry the service-position data. This is the same split
                                        ' that p_GliederungenSuchen uses when collecting codes.
                                        If .PosNr Mod 10 = 0 Then
                                            '------------------------------------------------------------------------------
                                            '   Variable-Gliederung übertragen
                                            '------------------------------------------------------------------------------
                                            If .Gliederung IsNot Nothing Then
                                                For p As Integer = 0 To .Gliederung.Length - 1
                                                    With .Gliederung(p)
                                                        exp.Export_VBGliederung(intKapNr, intPosNr, p,
                                                                            .OGL, .PSL, .NGL, .RGL, .KAG, .EGL, .AVGR, .AVAR, .ET, Not String.IsNullOrEmpty(.ET))
                                                    End With
                                                Next
                                            End If

                                        Else
                                            '------------------------------------------------------------------------------
                                            '   Positions-Gliederung aller LPos => PosAktiv
                                            '------------------------------------------------------------------------------
                                            If .Leistungsposition IsNot Nothing Then
                                                With .Leistungsposition
                                                    Dim strME As String = .Mengeneinheit
                                                    If String.IsNullOrEmpty(strME) Then _
                                                        strME = mSME.Mengeneinheit(intKapNr, intPosNr)
                                                    Dim PreisBeiTeilmengen As Boolean = .PreisBeiTeilmengen

                                                    ' 22.01.2021
                                                    ' wenn eine Teilmenge vorhanden ist und diese umwertet ist, müssen wir immer mit Teilmengen exportieren,
                                                    ' gemäss Test "lanlavik42_Teilmengen-mit-Vermerk-in-allen-OGL"
                                                    If .Teilmenge IsNot Nothing AndAlso .Teilmenge.Length = 1 _
                                                            AndAlso .Teilmenge(0).Gliederung.IstLeer Then

                                                        ' A single subquantity with an empty structure
                                                        ' stands for the whole position. Its price is then
                                                        ' written once as the position's price, even if the
                                                        ' document priced it per subquantity. The import
                                                        ' sets PosHatTeilmengen False for the same case.
                                                        PreisBeiTeilmengen = False
                                                    End If


                                                    Dim dblLP_EP_Singular As Double = 0
                                                    Dim strLP_EPArt_Singular As String = Nothing
                                                    ' A single price is needed only when prices do not
                                                    ' go per subquantity. With a contractor, its first
                                                    ' price for this position is used regardless of
                                                    ' structure. Otherwise the first subquantity's price
                                                    ' is used.
                                                    If Not PreisBeiTeilmengen Then
                                                        If mUnt IsNot Nothing Then
                                                            Call _DokData_Save_SIA451__Positionen_UntPreisLPos(intKapNr, intPosNr,
                                                                    dblLP_EP_Singular, strLP_EPArt_Singular)
                                                        Else
                                                            ' Only the first subquantity is looked at. Without
                                                            ' subquantities the single price stays 0 and its
                                                            ' type Nothing.
                                                            If .Teilmenge IsNot Nothing AndAlso .Teilmenge(0).Preis IsNot Nothing Then
                                                                With .Teilmenge(0).Preis
                                                                    dblLP_EP_Singular = .Preis
                                                                    strLP_EPArt_Singular = .Preisart
                                                                End With
                                                            End If
                                                        End If

                                                    End If

                                                    ' Written before the subquantities, which
                                                    ' Export_Teilmenge then attaches to this position.
                                                    exp.Export_Leistungsposition(intKapNr, intPosNr, strME, PreisBeiTeilmengen, dblLP_EP_Singular, strLP_EPArt_Singular)

                                                    '------------------------------------------------------------------------------
                                                    '   Variable-Teilmegen übertragen
                                                    '------------------------------------------------------------------------------
                                                    If .Teilmenge IsNot Nothing Then
                                                        For p As Integer = 0 To .Teilmenge.Length - 1
                                                            With .Teilmenge(p)
                                                                ' These start as the document's values. With a
                                                                ' contractor, the lookup below overwrites price and
                                                                ' type through ByRef, setting them to 0 and Nothing
                                                                ' when the contractor has no matching price.
                                                                Dim dblTM_EP_Normal As Double = .Preis.Preis
                                                                Dim strTM_EPArt_Normal As String = .Preis.Preisart
                                                                Dim dblTM_Mge_Normal As Double = .Menge.Menge
                                                                Dim strTM_MgeArt_Normal As String = .Menge.Mengenart

                                                                ' The contractor's price must match the
                                                                ' subquantity's codes and preliminary-remark number,
                                                                ' so each subquantity can carry its own contractor
                                                                ' price.
                                                                If mUnt IsNot Nothing Then
                                                                    Dim dblTM_UntMge As Double = 0
                                                                    Call _DokData_Save_SIA451__Positionen_UntPreis(intKapNr, intPosNr,
                                                                        dblTM_EP_Normal, strTM_EPArt_Normal, dblTM_UntMge,
                                                                        .Gliederung.OGL, .Gliederung.PSL, .Gliederung.KAG, .Gliederung.EGL,
                                                                        .Gliederung.AVGR, .Gliederung.AVAR, .Gliederung.ET, .Gliederung.PreisrelevanteVorbemerkung)

                                                                    '   entsprechend der Mengenart: effektive Menge oder Total Mengen übertragen
                                                                    If Not String.IsNullOrEmpty(strTM_MgeArt_Normal) Then
                                                                        ' Only quantity types C, L and S, compared without
                                                                        ' case, take the contractor's quantity. Any other
                                                                        ' type keeps the document quantity. When the
                                                                        ' contractor has no matching entry, those types get
                                                                        ' quantity 0.
                                                                        If Array.IndexOf(New String() {"C", "L", "S"}, strTM_MgeArt_Normal.ToUpper) >= 0 Then
                                                                            dblTM_Mge_Normal = dblTM_UntMge
                                                                        End If
                                                                    End If
                                                                End If

                                                                exp.Export_Teilmenge(intKapNr, intPosNr, p, PreisBeiTeilmengen,
                                                                            dblTM_Mge_Normal, strTM_MgeArt_Normal, dblTM_EP_Normal, strTM_EPArt_Normal,
                                                                            .Gliederung.OGL, .Gliederung.PSL, .Gliederung.NGL, .Gliederung.RGL,
                                                                            .Gliederung.KAG, .Gliederung.EGL,
                                                                            .Gliederung.AVGR, .Gliederung.AVAR, .Gliederung.ET,
                                                                            .Gliederung.PreisrelevanteVorbemerkung,
                                                                            .Info.Verbandskalkulation, .Info.Laufnummer)

                                                                '   Detailmengen der gewählten Gruppen
                                                                If .Menge.Detailmenge IsNot Nothing AndAlso .Menge.Detailmenge.Detailmengengruppen IsNot Nothing Then
                                                                    For Each Gr As clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position.E_LP.E_LP_Teilmenge.E_LP_Menge.E_LP_Detailmenge.E_LP_DetailmengeG In .Menge.Detailmenge.Detailmengengruppen
                                                                        ' Groups outside the chosen range and groups without
                                                                        ' lines are skipped. With an empty mDetailmengen, no
                                                                        ' detail quantities are written at all.
                                                                        If Not p_DetailmengeGewählt(Gr.GrNr) OrElse Gr.Zeilen Is Nothing Then Continue For
                                                                        ' One line per detail row: the formula, a tab and its quantity.
                                                                        Dim Zeilen() As String = Split(Gr.Zeilen.Replace(vbCr, ""), vbLf)
                                                                        For z As Integer = 0 To Zeilen.Length - 1
                                                                            If Zeilen(z) = "" Then Continue For
                                                                            ' LastIndexOf means a formula may itself contain
                                                                            ' tabs; only the text after the last tab is the
                                                                            ' quantity. For example, "2*3.5<tab>7" gives the
                                                                            ' formula "2*3.5" and quantity 7.
                                                                            Dim intTab As Integer = Zeilen(z).LastIndexOf(vbTab)
                                                                            Dim strFormel As String = Zeilen(z)
                                                                            Dim dblMenge As Double = 0
                                                                            If intTab >= 0 Then
                                                                                strFormel = Zeilen(z).Substring(0, intTab)
                                                                                ' Val reads the leading number with a period as the
                                                                                ' decimal separator and gives 0 for text that does
                                                                                ' not start with a number.
                                                                                dblMenge = Val(Zeilen(z).Substring(intTab + 1))
                                                                            End If
                                                                            ' The row number is z + 1, the index in the split.
                                                                            ' Empty lines are skipped but still counted, so the
                                                                            ' numbers can have gaps.
                                                                            exp.Export_Teilmenge_Detailmenge(intKapNr, intPosNr, p, Gr.GrNr, z + 1, strFormel, dblMenge,
                                                                                .Gliederung.OGL, .Gliederung.PSL, .Gliederung.NGL, .Gliederung.RGL,
                                                                                .Gliederung.KAG, .Gliederung.EGL, .Gliederung.AVGR, .Gliederung.AVAR,
                                                                                .Gliederung.ET, .Gliederung.PreisrelevanteVorbemerkung)
                                                                        Next
                                                                    Next
                                                                End If

                                                            End With
                                                        Next

                                                    End If

                                                End With
                                            End If

                                        End If

                                    End If

                                End With
                            Next

                        End If

                    End With
                Next

            End If

        End With

    End Sub
    ''' <summary>
    ''' Looks up the selected contractor's text for one variable. Text is always set: to the first
    ''' match, or to Nothing when there is none.
    ''' </summary>
    Private Sub _DokData_Save_SIA451__Positionen_UntText(KapNr As Integer, PosNr As Integer, VarNr As Integer, ByRef Text As String)

        ' The key packs chapter and position into one number. For example, chapter 241 and
        ' position 112 give 241000112. Positions are assumed to stay below 1000000.
        Dim lngVerwPos As Integer = KapNr * 1000000 + PosNr
        If mUnt.UntText IsNot Nothing Then
            For Each Var As clsPBXF.DokPBXF.E_Body.E_Unternehmerliste.E_Unternehmer.E_UntText In mUnt.UntText
                If Var.KPosNr = lngVerwPos Then
                    If Var.VarNr = VarNr Then
                        Text = Var.Text
                        Exit Sub
                    End If
                End If
            Next
        End If
        ' Nothing here makes the caller append no contractor text, while the document text is
        ' still cut at the insertion point.
        Text = Nothing

    End Sub
    ''' <summary>
    ''' Returns the contractor's first price for the position, whatever structure it carries. Used
    ''' only when the position is priced once rather than per subquantity.
    ''' </summary>
    Private Sub _DokData_Save_SIA451__Positionen_UntPreisLPos(KapNr As Integer, PosNr As Integer, ByRef Preis As Double, ByRef Preisart As String)

        Dim lngVerwPos As Integer = KapNr * 1000000 + PosNr
        If mUnt.UntPreis IsNot Nothing Then
            For Each Var As clsPBXF.DokPBXF.E_Body.E_Unternehmerliste.E_Unternehmer.E_UntPreis In mUnt.UntPreis
                If Var.KPosNr = lngVerwPos Then
                    Preis = Var.Preis
                    Preisart = Var.Preisart
                    Exit Sub
                End If
            Next
        End If
        ' Assigning Nothing to a Double gives 0, so a missing price is exported as 0 with no price
        ' type.
        Preis = Nothing
        Preisart = Nothing

    End Sub
    ''' <summary>
    ''' Finds the contractor's price, type and quantity for one subquantity. All seven codes and the
    ''' preliminary-remark number must match, while NGL and RGL play no part in the match.
    ''' </summary>
    Private Sub _DokData_Save_SIA451__Positionen_UntPreis(KapNr As Integer, PosNr As Integer,
                                ByRef Preis As Double, ByRef Preisart As String, ByRef Menge As Double,
                                OGL As String, PSL As String, KAG As String, EGL As String,
                                AVGR As String, AVAR As String, ET As String, PrVB As Integer)

        Dim lngVerwPos As Integer = KapNr * 1000000 + PosNr
        If mUnt.UntPreis IsNot Nothing Then
            For Each UI As clsPBXF.DokPBXF.E_Body.E_Unternehmerliste.E_Unternehmer.E_UntPreis In mUnt.UntPreis
                If UI.KPosNr = lngVerwPos Then
                    Dim blnGefunden As Boolean = False
                    ' An entry without structure matches only a subquantity whose codes are all
                    ' empty and whose preliminary-remark number is 0.
                    If UI.Gliederung Is Nothing Then
                        If String.IsNullOrEmpty(OGL) Then
                            If String.IsNullOrEmpty(PSL) Then
                                If String.IsNullOrEmpty(KAG) Then
                                    If String.IsNullOrEmpty(EGL) Then
                                        If String.IsNullOrEmpty(ET) Then
                                            If String.IsNullOrEmpty(AVGR) Then
                                                If String.IsNullOrEmpty(AVAR) Then
                                                    If PrVB = 0 Then blnGefunden = True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    Else
                        With UI.Gliederung
                            ' Codes are compared ignoring case, and the preliminary-remark number
                            ' must be equal. The first entry that fits all of them wins.
                            If String.Compare(OGL, .OGL, True) = 0 AndAlso
                                    String.Compare(PSL, .PSL, True) = 0 AndAlso
                                    String.Compare(KAG, .KAG, True) = 0 AndAlso
                                    String.Compare(EGL, .EGL, True) = 0 AndAlso
                                    String.Compare(AVGR, .AVGR, True) = 0 AndAlso
                                    String.Compare(AVAR, .AVAR, True) = 0 AndAlso
                                    String.Compare(ET, .ET, True) = 0 AndAlso
                                    PrVB = .PrVB Then blnGefunden = True
                        End With

                    End If

                    If blnGefunden Then
                        Preis = UI.Preis
                        Preisart = UI.Preisart
                        Menge = UI.Menge
                        Exit Sub
                    End If

                End If
            Next
        End If
        ' No match sets all three outputs, so the caller's document values are replaced by 0 and
        ' Nothing.
        Preis = Nothing
        Preisart = Nothing
        Menge = Nothing

    End Sub
    ''' <summary>
    ''' True when the group number lies in mDetailmengen: numbers and ranges separated by commas,
    ''' e.g. "1-99" or "1,3-5".
    ''' </summary>
    Private Function p_DetailmengeGewählt(GrNr As Integer) As Boolean
        ' An empty or missing selection chooses no group.
        If String.IsNullOrEmpty(mDetailmengen) Then Return False
        ' Each comma-separated part is a single number or a range. For example, "1,3-5" with group
        ' 4: "1" does not match, and "3-5" gives 3 ≤ 4 ≤ 5, so True.
        For Each Teil As String In Split(mDetailmengen, ",")
            ' Val ignores leading spaces and stops at the first character that is not a number, so
            ' " 3" counts as 3. An empty side of a range counts as 0.
            Dim intStrich As Integer = Teil.IndexOf("-")
            If intStrich < 0 Then
                If Teil.Trim <> "" AndAlso Val(Teil) = GrNr Then Return True
            ElseIf Val(Teil.Substring(0, intStrich)) <= GrNr AndAlso GrNr <= Val(Teil.Substring(intStrich + 1)) Then
                ' The first matching part decides, and parts after it are not looked at.
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Writes the total and the conditions. With a contractor selected, only its conditions are
    ''' used. If that contractor has none, neither a total nor any condition is written.
    ''' </summary>
    Private Sub _DokData_Save_SIA451__Konditionen()

        Dim k As clsPBXF.DokPBXF.E_Body.E_Konditionen
        k = mDok.Body.Konditionen
        ' The contractor's conditions replace the document's entirely; the two lists are not
        ' merged.
        If mUnt IsNot Nothing Then k = mUnt.UntKond

        If k IsNot Nothing Then
            With k

                '   Total (aus Unternehmer übernommen)
                exp.Export_Total(.Totalbetrag, 0)

                '   Konditionen übertragen
                If .Kondition IsNot Nothing Then
                    For m As Integer = 0 To .Kondition.Length - 1
                        With .Kondition(m)
                            Dim lngKID As Integer = .KonditionsID
                            ' Sequence numbers are 1-based in array order. For example, the third
                            ' condition gets 3.
                            Dim intSeqNr As Integer = 1 + m
                            Dim intBezSeq As Integer = 0
                            Dim lngBezKID As Integer = .BezugsKonditionsID
                            If lngBezKID > 0 Then
                                ' Searches the earlier conditions for the referenced ID. The loop
                                ' does not stop at a hit, so if several share the ID the earliest
                                ' one wins. For example, a match at sequence 2 gives intBezSeq 2,
                                ' and no match leaves 0.
                                For x As Integer = intSeqNr - 1 To 1 Step -1
                                    If k.Kondition(x - 1).KonditionsID = lngBezKID Then
                                        intBezSeq = x
                                    End If
                                Next
                            End If

                            ' The reference goes out as a sequence number rather than an ID. The
                            ' import turns it back into the referenced condition's ID.
                            exp.Export_Kondition(
                                    lngKID, intSeqNr, intBezSeq, .Konditionsart, .Text,
                                    .Berechnungsart, .Konditionswert, .ZahlungsfristTage, 0,
                                    .NichtBerücksichtigen)


                            '   zugeordnete Kapitel
                            If .Konditionszuordnung IsNot Nothing Then
                                For n As Integer = 0 To .Konditionszuordnung.Length - 1
                                    With .Konditionszuordnung(n)
                                        ' Only OGL and KAG of the assignment are written. Its PSL,
                                        ' EGL, AV and ET codes are not exported.
                                        exp.Export_KonditionGliederung(lngKID, n, .OGL, .KAG)
                                    End With
                                Next
                            End If

                        End With
                    Next
                End If
            End With
        End If

    End Sub

    ''' <summary>
    ''' Reads from a CRBX file (the first .E1S entry of the zip archive). False when the file holds
    ''' no CRBX specification or any step fails; parts already transferred then stay in Dok.
    ''' </summary>
    Public Function Load_Dok_from_CRBX(ByRef Dok As clsPBXF.DokPBXF, SMEDatei As String, KAGDatei As String, EGLDatei As String, CRBXDatei As String) As Boolean

        ' Parts already written into Dok stay there when a later step throws. The caller must
        ' discard Dok when False comes back.
        Try

            p_HilfsdateienLesen(SMEDatei, KAGDatei, EGLDatei)

            ' A new importer per call, so no read position carries over from an earlier import.
            imp = New clsIfA18_SIA451
            Dim Spezifikation As String = imp.p_crbxFiletext(CRBXDatei)
            ' A source without a valid specification ends here, before Dok is touched.
            If Not imp.Import_Initialize(Spezifikation) Then
                Return False
            End If
            ' The following order matters. The SME data must be on imp before any position is
            ' read. p_Detailmengen_Lesen must fill the subquantity counts and detail lists before
            ' _DokData_Load_SIA451__Positionen uses them. The helpers read the structures,
            ' positions and conditions one after another from imp.
            imp.Import_Initialize_KAG_und_EGL()

            '   Standard-MengenEinheiten einbeziehen
            imp.SME = Me.mSME

            '   Teilmengen- und Detailmengenzeilen unterscheiden
            Call p_Detailmengen_Lesen(Spezifikation, imp.Importdatei_AlleDetailmengen(CRBXDatei), Dok)

            '   Dokumenten-Info übertragen
            Call _DokData_Load_SIA451__Info(Dok)

            '   Gliederungs-Infos übertragen
            Call _DokData_Load_SIA451__Gliederungen(Dok)

            '   Positionen übertragen
            Call _DokData_Load_SIA451__Positionen(Dok)

            '   Total und Konditionen übertragen
            Call _DokData_Load_SIA451__Konditionen(Dok)
            Return True

        Catch ex As Exception
            ' Any exception in any step, including an unreadable number in the detail listing,
            ' returns False.
            Return False

        Finally
            '   muss abgeräumt werden, damit nicht unnötige Ressourcen belegt sind
            imp = Nothing

        End Try

    End Function
    ''' <summary>
    ''' Import_Teilmenge returns a position's detail rows as further subquantities, after its
    ''' subquantity rows. This counts the subquantity rows (G6 with columns 14 to 17 blank) per
    ''' position, and keeps the listing of Importdatei_AlleDetailmengen ("[A]" groups, "[B]"
    ''' subquantities with their detail lines) for the subquantities to take their details from.
    ''' The groups found are entered in the document's detail-quantity groups.
    ''' </summary>
    Private Sub p_Detailmengen_Lesen(Spezifikation As String, Liste As String, Dok As clsPBXF.DokPBXF)
        ' Counts are rebuilt on each import. Only the first mTMKPosNrAnz entries of the array
        ' count.
        mTMKPosNrAnz = 0
        For Each strZeile As String In Split(Spezifikation, vbCrLf)
            ' Mid is 1-based. Character 1 must be "G", character 42 must be "6", and columns 14 to
            ' 17 must be blank for a subquantity row; detail rows have these columns filled.
            If Mid(strZeile, 1, 1) & Mid(strZeile, 42, 1) = "G6" AndAlso String.IsNullOrWhiteSpace(Mid(strZeile, 14, 4)) Then
                mTMKPosNrAnz += 1
                ReDim Preserve mTMKPosNr(mTMKPosNrAnz - 1)
                ' Chapter in columns 2 to 4 and position in columns 8 to 13 are joined as text.
                ' For example, "241" and "000112" give 241000112, the same number as chapter *
                ' 1000000 + position used in _DokData_Load_SIA451__Positionen.
                mTMKPosNr(mTMKPosNrAnz - 1) = CInt(Mid(strZeile, 2, 3) & Mid(strZeile, 8, 6))
            End If
        Next

        mDetailTMAnz = 0
        ' Without a listing no detail quantities are attached, and Import_Teilmenge is still
        ' limited by the counts above.
        If String.IsNullOrEmpty(Liste) Then Exit Sub
        Dim Bereich As String = Nothing
        Dim intAnzGr As Integer = 0
        ' A line starting with "[" switches the section. Every other line is handled according to
        ' the last section seen.
        For Each strZeile As String In Split(Liste, vbLf)
            ' Each section header replaces the previous one, so a header other than "[A]" or "[B]"
            ' makes the lines below it ignored.
            If strZeile.StartsWith("[") Then
                Bereich = strZeile
            ElseIf Bereich = "[A]" Then
                '   Detailmengen-Gruppe
                intAnzGr += 1
                ' The group array is rebuilt from index 0 up, so it ends up holding exactly the
                ' listed groups, in listing order.
                ReDim Preserve Dok.Head.Detailmengegruppen.Gruppe(intAnzGr - 1)
                Dim intNummer As Integer = CInt(strZeile)
                Dok.Head.Detailmengegruppen.Gruppe(intAnzGr - 1) = New clsPBXF.DokPBXF.E_Head.E_Detailmengegruppen.E_DmGruppe
                Dok.Head.Detailmengegruppen.Gruppe(intAnzGr - 1).Nummer = intNummer
            ElseIf Bereich = "[B]" AndAlso strZeile.StartsWith(vbTab) Then
                '   Detailzeile: Gruppe, Zeile, Formel, Menge
                mDetailTM_Zeilen(mDetailTMAnz - 1) &= vbLf & strZeile.Substring(1)
            ElseIf Bereich = "[B]" Then
                '   Teilmenge: KPosNr, Menge und ggf. die Codes
                Dim strFelder() As String = Split(strZeile, vbTab)
                ' A line of section B without a leading tab starts a new subquantity. The detail
                ' lines after it belong to it until the next such line.
                mDetailTMAnz += 1
                ReDim Preserve mDetailTM(mDetailTMAnz - 1)
                ReDim Preserve mDetailTM_Zeilen(mDetailTMAnz - 1)
                ' The key keeps the position number and the codes but drops field 1, the quantity.
                ' For example, "241000112<tab>12.5<tab>A<tab><tab>K1" gives
                ' "241000112<tab>A<tab><tab>K1".
                mDetailTM(mDetailTMAnz - 1) = strFelder(0)
                ' With only position and quantity the key is the position number alone, which
                ' matches the key p_Detailmenge builds when all codes are empty.
                If strFelder.Length > 2 Then mDetailTM(mDetailTMAnz - 1) &= vbTab & String.Join(vbTab, strFelder, 2, strFelder.Length - 2)
                mDetailTM_Zeilen(mDetailTMAnz - 1) = ""
            End If
        Next
    End Sub
    ''' <summary>
    ''' Takes the first listed subquantity with the same position and codes out of the list and
    ''' turns its detail lines into groups: each line of Zeilen is the formula, a tab and the
    ''' quantity; GrTotal is the sum. Nothing when no listed subquantity matches.
    ''' </summary>
    Private Function p_Detailmenge(KPosNr As Integer, ParamArray Codes() As String) As clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position.E_LP.E_LP_Teilmenge.E_LP_Menge.E_LP_Detailmenge
        ' The codes are joined in the caller's order. That order must be the same as the order of
        ' the codes in the listing for the keys to match.
        Dim Schlüssel As String = String.Join(vbTab, Codes)
        ' When all codes are empty, the key is the position number alone. For example, 241000112
        ' with no codes gives "241000112", and with OGL "A" it gives "241000112<tab>A" followed by
        ' tabs for the empty codes.
        If Schlüssel.Replace(vbTab, "") = "" Then Schlüssel = CStr(KPosNr) Else Schlüssel = KPosNr & vbTab & Schlüssel
        For i As Integer = 0 To mDetailTMAnz - 1
            If mDetailTM(i) = Schlüssel Then
                Dim DM As New clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position.E_LP.E_LP_Teilmenge.E_LP_Menge.E_LP_Detailmenge
                Dim intAnz As Integer = 0
                ' The stored lines begin with vbLf, so element 0 of the split is always empty and
                ' the loop starts at 1.
                Dim strDetails() As String = Split(mDetailTM_Zeilen(i), vbLf)
                ' Each detail line has the fields group, row, formula and quantity. The row number
                ' is not used; the lines are kept in listing order.
                For n As Integer = 1 To strDetails.Length - 1
                    Dim strFelder() As String = Split(strDetails(n), vbTab)
                    Dim GrNr As Integer = CInt(strFelder(0))
                    ' Consecutive lines with the same group number go into one group. If a number
                    ' comes back after another group, a second group with that number is started.
                    If intAnz = 0 OrElse DM.Detailmengengruppen(intAnz - 1).GrNr <> GrNr Then
                        intAnz += 1
                        ReDim Preserve DM.Detailmengengruppen(intAnz - 1)
                        DM.Detailmengengruppen(intAnz - 1) = New clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position.E_LP.E_LP_Teilmenge.E_LP_Menge.E_LP_Detailmenge.E_LP_DetailmengeG
                        DM.Detailmengengruppen(intAnz - 1).GrNr = GrNr
                    End If
                    With DM.Detailmengengruppen(intAnz - 1)
                        If .Zeilen IsNot Nothing Then .Zeilen &= vbLf
                        ' Builds the same "formula, tab, quantity" lines that the export splits
                        ' again, joined by vbLf.
                        .Zeilen &= strFelder(2) & vbTab & strFelder(3)
                        .GrTotal += Val(strFelder(3))
                    End With
                Next
                mDetailTM(i) = Nothing   ' taken out of the list: the key no longer matches
                Return DM
            End If
        Next
        ' Nothing leaves the subquantity without detail quantities. This is also the result when
        ' an earlier subquantity with the same key has already taken the listed entry.
        Return Nothing
    End Function
    ''' <summary>
    ''' Copies the specification's header data into the project, document and application parts of
    ''' Dok. Fields not in the file are set to fixed values.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Info(Dok As clsPBXF.DokPBXF)

        With Dok.Head.Projekt
            .Identifikation = imp.Info.ProjektIdentifikation
            .Bezeichnung = imp.Info.ProjektBezeichnung
            .BauherrschaftID = imp.Info.Bauherr
        End With

        With Dok.Head.Dokument

            .Identifikation = imp.Info.DokumentIdentifikation
            .Bezeichnung = imp.Info.VergabeeinheitBezeichnung
            .LANLAVIKSpr = imp.Info.Sprachcode
            ' An imported document is always marked NPK, not write-protected, not a work contract
            ' and without notes or change date.
            .NPK = True

            .IstWerkvertrag = False
            .WerkvertragUntAdrNr = 0
            .LetzteÄnderung = Nothing

            .Schreibgeschützt = False

            .Dokumententyp = imp.Info.DokumentTyp

            .Notizen = Nothing

            ' The reference-document fields are filled from the imported file's own
            ' identification, version, author and project, so the new document refers back to the
            ' file it came from.
            With .Infos
                .S451_Datum = clsIfA92.p_CStr_NoErr(imp.Info.DokumentBezugsdatum)
                .S451_DatumSp = clsIfA92.p_CStr_NoErr(imp.Info.DokumentErstellungsdatum)
                .S451_Status = imp.Info.DokumentStatus
                .S451_Version = clsIfA92.p_CStr_Or_Nothing(imp.Info.DokumentVersion)
                .S451_HilfsNr = clsIfA92.p_CStr_Or_Nothing(imp.Info.Hilfsnummerierung)
                .S451_Urheber = imp.Info.DokumentUrheber
                .S451_Vorversion = imp.Info.StellungZurVorversion
                .S451_VECode = imp.Info.VergabeeinheitCode
                .S451_A_ID = imp.Info.AbsenderIdentifikation
                .S451_A_Name = imp.Info.AbsenderName
                .S451_A_Tel = imp.Info.AbsenderTelefon
                .S451_A_Sachb = imp.Info.AbsenderSachbearbeiter
                .S451_A_Email = imp.Info.AbsenderEMail

                ' Bezugdokument
                .BD_ID = imp.Info.DokumentIdentifikation
                .BD_Bez = imp.Info.VergabeeinheitBezeichnung

                .BD_Dat = clsIfA92.p_CStr_NoErr(imp.Info.DokumentErstellungsdatum)
                .BD_Ver = clsIfA92.p_CStr_Or_Nothing(imp.Info.DokumentVersion)
                .BD_Urh = imp.Info.DokumentUrheber
                .BD_PID = imp.Info.ProjektIdentifikation
                .BD_PBez = imp.Info.ProjektBezeichnung

            End With
        End With

        ' Application data come from the file, so Dok shows the version and info of the program
        ' that wrote it.
        With Dok.App
            .AppInfo = imp.Info.ProgrammExtraInfo
            .AppVersion = imp.Info.ProgrammVersion
        End With

    End Sub
    ''' <summary>
    ''' Each structure is read separately, in the order the importer returns them. A structure
    ''' missing from the file leaves the document's field as it was.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Gliederungen(Dok As clsPBXF.DokPBXF)

        '   alle Gliederungen separat übertragen
        Call _DokData_Load_SIA451__Gliederungen_OGL(Dok)
        Call _DokData_Load_SIA451__Gliederungen_KAG(Dok)
        Call _DokData_Load_SIA451__Gliederungen_EGL(Dok)
        Call _DokData_Load_SIA451__Gliederungen_AV(Dok)
        Call _DokData_Load_SIA451__Gliederungen_ET(Dok)
        Call _DokData_Load_SIA451__Gliederungen_NGL_RGL(Dok)

    End Sub
    ''' <summary>
    ''' Rebuilds the object structure. Rows without a sub-code become objects. Rows with a sub-code
    ''' become position layers of the object just before them, but only if the codes match exactly;
    ''' otherwise the row is dropped.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Gliederungen_OGL(Dok As clsPBXF.DokPBXF)

        Dim strVerw As String = Nothing
        ' The structure is replaced only when the file has one.
        If imp.Import_Gld_OGL(strVerw, 0) Then
            Dim intAnzPos As Integer = 0
            With Dok.Head.Gliederungen
                .OGL = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_OGL

                With .OGL
                    .Gliederungsverwalter = strVerw

                    Dim intAnzSub As Integer
                    Dim strCode As String = Nothing
                    Dim strSCode As String = Nothing
                    Dim strText As String = Nothing
                    While imp.Import_Gld_OGLPos(strCode, strSCode, strText)
                        ' An empty sub-code marks an object row. The export writes objects with
                        ' Nothing as sub-code for this reason.
                        If String.IsNullOrEmpty(strSCode) Then
                            '   Hauptgruppe
                            intAnzPos += 1
                            ReDim Preserve .Objekt(intAnzPos - 1)
                            .Objekt(intAnzPos - 1) = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_OGL.E_G_Objekte
                            With .Objekt(intAnzPos - 1)
                                .Code = strCode
                                .Text = strText
                            End With
                            'Gruppen wiederholung zurücksetzen
                            intAnzSub = 0
                        Else
                            ' A layer row before the first object has nowhere to go and is
                            ' ignored.
                            If intAnzPos > 0 Then
                                With .Objekt(intAnzPos - 1)
                                    ' The code comparison is case-sensitive here, unlike the
                                    ' export's collection step.
                                    If .Code = strCode Then
                                        intAnzSub += 1
                                        ReDim Preserve .Positionslage(intAnzSub - 1)
                                        .Positionslage(intAnzSub - 1) = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_OGL.E_G_Objekte.E_G_Positionslage
                                        With .Positionslage(intAnzSub - 1)
                                            .Code = strSCode
                                            .Text = strText
                                        End With
                                    End If
                                End With
                            End If

                        End If
                    End While
                End With
            End With
        End If

    End Sub
    ''' <summary>
    ''' Reads the cost-type structure. Codes that the KAG auxiliary file already has with the same
    ''' text are not stored, so only codes that differ from the file or are missing from it end up
    ''' in the document.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Gliederungen_KAG(Dok As clsPBXF.DokPBXF)

        Dim strVerw As String = Nothing
        Dim strStdGld As String = Nothing
        Dim lngAusgabeJahr As Integer
        If imp.Import_Gld_KAG(strVerw, strStdGld, lngAusgabeJahr, 0) Then
            Dim intAnzPos As Integer = 0
            With Dok.Head.Gliederungen
                .KAG = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_KAG
                With .KAG
                    .Gliederungsverwalter = strVerw

                    ' The inverse of the export's Choose: "BKP" becomes 1 and "SKP" becomes 2. Any
                    ' other name gives 0 with code format 1.
                    Select Case strStdGld
                        Case "BKP"
                            .Standardgliederung = 1
                            .CodeFormat = 0 ' Nicht definiert
                        Case "SKP"
                            .Standardgliederung = 2
                            .CodeFormat = 0 ' Nicht definiert
                        Case Else
                            .Standardgliederung = 0 ' Nicht definiert
                            .CodeFormat = 1 ' Individuell
                    End Select
                    .Ausgabejahr = lngAusgabeJahr

                    Dim strCode As String = Nothing
                    Dim strText As String = Nothing

                    ' The exporter always writes a text, at worst "Text [code]". Such fallback
                    ' texts differ from the file's text and are therefore kept.
                    While imp.Import_Gld_KAGPos(strCode, strText)
                        '   nur Gliederung aufnehmen, wenn sie nicht bereits vorhanden ist
                        Dim blnVorhanden As Boolean = True
                        ' Only the first file line with the same code, ignoring case, decides. A
                        ' differing text keeps the entry, and an equal text drops it.
                        For n As Integer = 0 To sgKAGAnz - 1
                            Dim items() As String = Split(sgKAG(n), vbTab)
                            ' The ReDim makes sure items(1) exists even for a file line without a
                            ' tab.
                            ReDim Preserve items(1)
                            If String.Compare(strCode, items(0), True) = 0 Then
                                If strText <> items(1) Then
                                    Exit For
                                Else
                                    blnVorhanden = False
                                    Exit For
                                End If
                            End If
                        Next

                        If blnVorhanden Then
                            intAnzPos += 1
                            ReDim Preserve .Kostenart(intAnzPos - 1)
                            .Kostenart(intAnzPos - 1) = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_KAG.E_G_Kostenart
                            With .Kostenart(intAnzPos - 1)
                                .Code = strCode
                                .Text = strText
                            End With
                        End If

                    End While
                End With
            End With
        End If

    End Sub
    ''' <summary>
    ''' Reads the element structure the same way as the KAG structure, with the unit of measure as a
    ''' further field. Codes the EGL file already has with the same text are left out.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Gliederungen_EGL(Dok As clsPBXF.DokPBXF)

        Dim strVerw As String = Nothing
        Dim strStdGld As String = Nothing
        Dim lngAusgabeJahr As Integer
        If imp.Import_Gld_EGL(strVerw, strStdGld, lngAusgabeJahr, 0) Then
            Dim intAnzPos As Integer = 0
            With Dok.Head.Gliederungen
                .EGL = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_EGL
                With .EGL
                    .Gliederungsverwalter = strVerw

                    Select Case strStdGld
                        Case "EKG"
                            .Standardgliederung = 1
                            .CodeFormat = 0 ' Nicht definiert
                        Case "eBKP-H"
                            .Standardgliederung = 2
                            .CodeFormat = 0 ' Nicht definiert
                        Case "eBKP-T"
                            .Standardgliederung = 3
                            .CodeFormat = 0 ' Nicht definiert
                        Case Else
                            .Standardgliederung = 0 ' Nicht definiert
                            .CodeFormat = 0
                    End Select
                    .Ausgabejahr = lngAusgabeJahr

                    Dim strCode As String = Nothing
                    Dim strText As String = Nothing
                    Dim strME As String = Nothing

                    While imp.Import_Gld_EGLPos(strCode, strText, strME)
                        '   nur Gliederung aufnehmen, wenn sie nicht bereits vorhanden ist
                        Dim blnVorhanden As Boolean = True
                        For n As Integer = 0 To sgEGLAnz - 1
                            Dim items() As String = Split(sgEGL(n), vbTab)
                            ' The array is extended to three elements so the text field can be
                            ' read even for a line with fewer fields.
                            ReDim Preserve items(2)
                            If String.Compare(strCode, items(0), True) = 0 Then
                                If strText <> items(1) Then
                                    Exit For
                                Else
                                    blnVorhanden = False
                                    Exit For
                                End If
                            End If
                        Next
                        If blnVorhanden Then
                            intAnzPos += 1
                            ReDim Preserve .Element(intAnzPos - 1)
                            .Element(intAnzPos - 1) = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_EGL.E_G_Element
                            With .Element(intAnzPos - 1)
                                .Code = strCode
                                .Text = strText
                                .Mengeneinheit = strME
                            End With
                        End If

                    End While
                End With
            End With
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the AV structure. Group rows carry the primary variant, and variant rows are
    ''' attached to the group just before them when the group code matches exactly.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Gliederungen_AV(Dok As clsPBXF.DokPBXF)

        Dim strVerw As String = Nothing
        If imp.Import_Gld_AV(strVerw) Then
            Dim intAnzPos As Integer = 0
            With Dok.Head.Gliederungen
                .AV = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_AV

                With .AV
                    .Gliederungsverwalter = strVerw

                    Dim intAnzSub As Integer
                    Dim strCode As String = Nothing
                    Dim strSCode As String = Nothing
                    Dim strText As String = Nothing
                    Dim strPVar As String = Nothing
                    While imp.Import_Gld_AVPos(strCode, strSCode, strText, strPVar)
                        If String.IsNullOrEmpty(strSCode) Then
                            '   Hauptgruppe
                            intAnzPos += 1
                            ReDim Preserve .Gruppe(intAnzPos - 1)
                            .Gruppe(intAnzPos - 1) = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_AV.E_G_AVGr
                            With .Gruppe(intAnzPos - 1)
                                .Code = strCode
                                .Text = strText
                                .Primärvariante = strPVar
                            End With
                            'Gruppen wiederholung zurücksetzen
                            intAnzSub = 0
                        Else
                            If intAnzPos > 0 Then
                                With .Gruppe(intAnzPos - 1)
                                    ' A variant row whose group code differs from the last group
                                    ' is dropped, as in the OGL import.
                                    If .Code = strCode Then
                                        intAnzSub += 1
                                        ReDim Preserve .Variante(intAnzSub - 1)
                                        .Variante(intAnzSub - 1) = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_AV.E_G_AVGr.E_G_AVar
                                        With .Variante(intAnzSub - 1)
                                            .Code = strSCode
                                            .Text = strText
                                        End With
                                    End If
                                End With
                            End If

                        End If
                    End While
                End With
            End With
        End If

    End Sub
    ''' <summary>
    ''' ET has no sub-entries, so every row of the file becomes one type entry in file order.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Gliederungen_ET(Dok As clsPBXF.DokPBXF)

        Dim strVerw As String = Nothing
        If imp.Import_Gld_ET(strVerw, 0) Then
            Dim intAnzPos As Integer = 0
            With Dok.Head.Gliederungen
                .ET = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_ET

                With .ET
                    .Gliederungsverwalter = strVerw

                    Dim strCode As String = Nothing
                    Dim strText As String = Nothing
                    While imp.Import_Gld_ETPos(strCode, strText)
                        '   Einfrügen
                        intAnzPos += 1
                        ReDim Preserve .Einrichtungstyp(intAnzPos - 1)
                        .Einrichtungstyp(intAnzPos - 1) = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_ET.E_G_ETyp
                        With .Einrichtungstyp(intAnzPos - 1)
                            .Code = strCode
                            .Text = strText
                        End With
                    End While
                End With
            End With
        End If

    End Sub
    ''' <summary>
    ''' strVerw, strCode and strText are shared by both structures. Each import call sets them
    ''' before use, and only the counter is reset between the two.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Gliederungen_NGL_RGL(Dok As clsPBXF.DokPBXF)

        Dim strVerw As String = Nothing
        Dim strCode As String = Nothing
        Dim strText As String = Nothing
        Dim intAnzPos As Integer = 0
        If imp.Import_Gld_NGL(strVerw, 0) Then
            Dok.Head.Gliederungen.NGL = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_NGL
            With Dok.Head.Gliederungen.NGL
                .Gliederungsverwalter = strVerw
                While imp.Import_Gld_NGLPos(strCode, strText)
                    intAnzPos += 1
                    ReDim Preserve .Nutzung(intAnzPos - 1)
                    .Nutzung(intAnzPos - 1) = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_NGL.E_G_Nutzung
                    .Nutzung(intAnzPos - 1).Code = strCode
                    .Nutzung(intAnzPos - 1).Text = strText
                End While
            End With
        End If

        ' Reset so the room array starts at index 0 and is not sized after the usage entries.
        intAnzPos = 0
        If imp.Import_Gld_RGL(strVerw, 0) Then
            Dok.Head.Gliederungen.RGL = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_RGL
            With Dok.Head.Gliederungen.RGL
                .Gliederungsverwalter = strVerw
                While imp.Import_Gld_RGLPos(strCode, strText)
                    intAnzPos += 1
                    ReDim Preserve .Raum(intAnzPos - 1)
                    .Raum(intAnzPos - 1) = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_RGL.E_G_Raum
                    .Raum(intAnzPos - 1).Code = strCode
                    .Raum(intAnzPos - 1).Text = strText
                End While
            End With
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds all chapters, positions, variables, structure rows and subquantities in file order.
    ''' Each imported element is marked active, and Kapitel is rebuilt from index 0.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Positionen(Dok As clsPBXF.DokPBXF)

        Dim PosNr As Integer
        Dim VarNr As Integer

        Dim intVonPos As Integer = 0
        Dim intPosKapNr As Integer = 0
        Dim intPosVers As Integer = 0
        Dim strPosTitel As String = Nothing
        ' strPosTitel is one buffer reused for the chapter title, the position title, the variable
        ' texts and the unit of measure. It is reset before positions are read so a stale title
        ' does not carry over.
        While imp.Import_Kapitel(intPosKapNr, intPosVers, strPosTitel)
            With Dok.Body
                intVonPos += 1
                ReDim Preserve .Kapitel(intVonPos - 1)
                .Kapitel(intVonPos - 1) = New clsPBXF.DokPBXF.E_Body.E_Kapitel
                With .Kapitel(intVonPos - 1)
                    .KapNr = intPosKapNr
                    .Version = intPosVers
                    .Ausgabe = 0
                    .Titel = strPosTitel
                    .Inaktiv = False

                    Dim intAnzPos As Integer = 0
                    PosNr = 0
                    ' Reset so the first position of a chapter does not start with the chapter
                    ' title in the buffer.
                    strPosTitel = Nothing
                    ' The variables' ECO is read but not kept (the PBXF variable no longer passes it on).
                    Dim strECO As String = Nothing
                    ' Import_Position returns False at the end of the chapter's positions, and
                    ' then the next Import_Kapitel call moves on.
                    While imp.Import_Position(PosNr, strPosTitel, strECO)
                        intAnzPos += 1
                        ReDim Preserve .Position(intAnzPos - 1)
                        .Position(intAnzPos - 1) = New clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position
                        With .Position(intAnzPos - 1)
                            .PosNr = PosNr
                            .Suchtitel = strPosTitel
                            .ECO = strECO
                            .Inaktiv = False

                            Dim intAnzVar As Integer = 0
                            VarNr = 0
                            Dim intUntNr As Integer = 0
                            Dim intAltVarGrp As Integer = 0
                            Dim blnAltuWahl As Boolean = False
                            ' The variable text arrives in strPosTitel. The position's title was
                            ' already stored in .Suchtitel, so overwriting the buffer loses
                            ' nothing.
                            While imp.Import_Variable(VarNr, strPosTitel, intUntNr, intAltVarGrp, blnAltuWahl, strECO)
                                intAnzVar += 1
                                ReDim Preserve .Variable(intAnzVar - 1)
                                .Variable(intAnzVar - 1) = New clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position.E_Variable
                                With .Variable(intAnzVar - 1)
                                    .VarNr = VarNr
                                    .Text = strPosTitel
                                    .EPktUnternehmer = intUntNr
                                    .Alternativgruppe = intAltVarGrp
                                    .Old_AltVarAuswahlUnt = blnAltuWahl
                                    .Inaktiv = False
                                End With
                            End While

                            ' The same split as in the export: multiples of 10 read structure
                            ' rows, other numbers read a service position with subquantities.
                            If PosNr Mod 10 = 0 Then

                                '------------------------------------------------------------------------------
                                '   Variable-Gliederung übertragen
                                '------------------------------------------------------------------------------

                                Dim intAnz As Integer = 0
                                Dim strOGL As String = Nothing
                                Dim strPSL As String = Nothing
                                Dim strKAG As String = Nothing
                                Dim strEGL As String = Nothing
                                Dim strAVG As String = Nothing
                                Dim strAVV As String = Nothing
                                Dim strET As String = Nothing
                                Dim strNGL As String = Nothing
                                Dim strRGL As String = Nothing
                                Dim blnET As Boolean = Nothing

                                ' blnET is read but not stored. The export derives it again from
                                ' whether ET is empty.
                                While imp.Import_VBGliederung(strOGL, strPSL, strNGL, strRGL, strKAG, strEGL, strAVG, strAVV, strET, blnET)
                                    intAnz += 1
                                    ReDim Preserve .Gliederung(intAnz - 1)
                                    .Gliederung(intAnz - 1) = New clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position.E_VB_Gliederung
                                    With .Gliederung(intAnz - 1)
                                        .OGL = strOGL
                                        .PSL = strPSL
                                        .NGL = strNGL
                                        .RGL = strRGL
                                        .KAG = strKAG
                                        .EGL = strEGL
                                        .AVGR = strAVG
                                        .AVAR = strAVV
                                        .ET = strET
                                    End With
                                End While

                            Else
                                '------------------------------------------------------------------------------
                                '   Positions-Gliederung aller LPos
                                '------------------------------------------------------------------------------
                                .Leistungsposition = New clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position.E_LP
                                With .Leistungsposition


                                    '------------------------------------------------------------------------------
                                    '   Mengeneinheit, ggf. Preis je Einheit; PreisBeiTeilmengen
                                    '------------------------------------------------------------------------------
                                    Dim blnPreisBeiTM As Boolean = False
                                    Dim dblPreisSingular As Double = 0
                                    Dim strArtPreisSingular As String = Nothing
                                    ' Unit and pricing mode are stored only when the file has the
                                    ' record. The single price is kept in local variables for the
                                    ' subquantities below.
                                    If imp.Import_Leistungsposition(strPosTitel, blnPreisBeiTM, dblPreisSingular, strArtPreisSingular) Then
                                        .Mengeneinheit = strPosTitel
                                        .PreisBeiTeilmengen = blnPreisBeiTM
                                    End If

                                    '------------------------------------------------------------------------------
                                    '   Teilmengen
                                    '------------------------------------------------------------------------------
                                    Dim intAnzTM As Integer = 0
                                    Dim dblTMMge As Double = 0
                                    Dim strTMMgeArt As String = Nothing
                                    Dim dblTMPreis As Double = 0
                                    Dim strTMPreisArt As String = Nothing
                                    Dim strTMOGL As String = Nothing
                                    Dim strTMPSL As String = Nothing
                                    Dim strTMKAG As String = Nothing
                                    Dim strTMEGL As String = Nothing
                                    Dim strTMAVGr As String = Nothing
                                    Dim strTMAVAr As String = Nothing
                                    Dim strTMET As String = Nothing
                                    Dim strTMNGL As String = Nothing
                                    Dim strTMRGL As String = Nothing
                                    ' Assigning Nothing to an Integer gives 0, so a subquantity
                                    ' without a preliminary remark has 0.
                                    Dim TM_intPVb As Integer = Nothing
                                    Dim TM_strVKB As String = Nothing
                                    Dim TM_intLfNr As Integer = Nothing
                                    ' The part quantity variables are not reset between records.
                                    ' Each call must set every value it returns. The position's
                                    ' detail rows follow its subquantity rows and are not taken as
                                    ' subquantities: their quantities come with the subquantity's
                                    ' detail quantities.
                                    Dim KPosNr As Integer = intPosKapNr * 1000000 + PosNr
                                    ' Counts the subquantity rows p_Detailmengen_Lesen found for
                                    ' this position. For example, two G6 rows with blank columns
                                    ' 14 to 17 give 2, and the loop then reads exactly two
                                    ' subquantities.
                                    Dim intTMZeilen As Integer = 0
                                    For n As Integer = 0 To mTMKPosNrAnz - 1
                                        If mTMKPosNr(n) = KPosNr Then intTMZeilen += 1
                                    Next
                                    ' The count is tested first, so Import_Teilmenge is not called
                                    ' again once the position's subquantities have been read. A
                                    ' position with no counted rows reads none.
                                    While intAnzTM < intTMZeilen AndAlso imp.Import_Teilmenge(blnPreisBeiTM, dblTMMge, strTMMgeArt,
                               dblTMPreis, strTMPreisArt, strTMOGL, strTMPSL, strTMNGL, strTMRGL, strTMKAG, strTMEGL, strTMAVGr, strTMAVAr, strTMET, TM_intPVb, TM_strVKB, TM_intLfNr)
                                        intAnzTM += 1
                                        ReDim Preserve .Teilmenge(intAnzTM - 1)
                                        .Teilmenge(intAnzTM - 1) = New clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position.E_LP.E_LP_Teilmenge
                                        With .Teilmenge(intAnzTM - 1)
                                            With .Menge
                                                .Menge = dblTMMge
                                                .Mengenart = strTMMgeArt
                                                Dim strTMPVb As String = ""
                                                ' A preliminary remark of 0 is left empty in the
                                                ' key, matching the listing, where an absent remark
                                                ' adds an empty field.
                                                If TM_intPVb <> 0 Then strTMPVb = CStr(TM_intPVb)
                                                ' The detail quantities are taken by position and
                                                ' codes. Two subquantities with the same codes get
                                                ' the listed entries in turn, because p_Detailmenge
                                                ' removes each entry it returns.
                                                .Detailmenge = p_Detailmenge(KPosNr, strTMOGL, strTMPSL, strTMNGL, strTMRGL, strTMKAG, strTMEGL, strTMET, strTMAVGr, strTMAVAr, strTMPVb)
                                            End With
                                            With .Preis
                                                ' blnPreisBeiTM is passed to Import_Teilmenge by
                                                ' reference, so the value used here is the last one
                                                ' the importer returned.
                                                If blnPreisBeiTM Then
                                                    .Preis = dblTMPreis
                                                    .Preisart = strTMPreisArt
                                                Else
                                                    .Preis = dblPreisSingular
                                                    .Preisart = strArtPreisSingular
                                                End If
                                            End With
                                            With .Gliederung
                                                .OGL = strTMOGL
                                                .PSL = strTMPSL
                                                .NGL = strTMNGL
                                                .RGL = strTMRGL
                                                .KAG = strTMKAG
                                                .EGL = strTMEGL
                                                .AVGR = strTMAVGr
                                                .AVAR = strTMAVAr
                                                .ET = strTMET
                                                .PreisrelevanteVorbemerkung = TM_intPVb
                                            End With

                                            With .Info
                                                .Verbandskalkulation = TM_strVKB
                                                .Laufnummer = TM_intLfNr
                                            End With

                                        End With
                                    End While

                                    ' The same rule as the export: none, or one subquantity with
                                    ' an empty structure, counts as a position without
                                    ' subquantities. For example, one subquantity with OGL "A"
                                    ' gives True.
                                    If intAnzTM = 0 Then
                                        .PosHatTeilmengen = False
                                    ElseIf intAnzTM = 1 Then
                                        .PosHatTeilmengen = Not (.Teilmenge(0).Gliederung.IstLeer)
                                    Else
                                        .PosHatTeilmengen = True
                                    End If

                                End With
                            End If

                        End With
                    End While

                End With
            End With
        End While

    End Sub
    ''' <summary>
    ''' Reads the total and the conditions. Without a total record, Konditionen keeps its old value
    ''' and no condition is read.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Konditionen(Dok As clsPBXF.DokPBXF)

        Dim dblTotal As Double = 0
        Dim dblAuszahlung As Double = 0
        ' The payment amount is stored next to the total. The export writes only the total.
        If imp.Import_Total(dblTotal, dblAuszahlung) Then
            With Dok.Body
                .Konditionen = New clsPBXF.DokPBXF.E_Body.E_Konditionen
                With .Konditionen
                    .Totalbetrag = dblTotal
                    .Auszahlungsbetrag = dblAuszahlung


                    Dim intAnzSum As Integer = 0
                    Dim intSNr As Integer = Nothing
                    Dim intBezSNr As Integer = Nothing
                    Dim intArt As Integer = Nothing
                    Dim strText As String = Nothing
                    Dim strKBerArt As String = Nothing
                    Dim dblBWert As Double = Nothing
                    Dim intFrist As Integer = Nothing
                    Dim dblRoh As Double = Nothing
                    Dim blnNichtOK As Boolean = Nothing
                    Dim dblAbz As Double = Nothing
                    Dim datRef As Date = Nothing

                    While imp.Import_Kondition(intSNr, intBezSNr, intArt, strText, strKBerArt, dblBWert, intFrist, dblRoh, blnNichtOK, dblAbz, datRef)
                        '   einfügen
                        intAnzSum += 1
                        ReDim Preserve .Kondition(intAnzSum - 1)
                        .Kondition(intAnzSum - 1) = New clsPBXF.DokPBXF.E_Body.E_Konditionen.E_Kondition
                        With .Kondition(intAnzSum - 1)
                            .KonditionsID = intSNr
                            ' The file refers to an earlier condition by its 1-based sequence
                            ' number. For example, the third condition with reference 2 takes the
                            ' ID of Kondition(1). A reference to itself, a later one or 0 gives 0.
                            If intBezSNr > 0 And intBezSNr < intAnzSum Then
                                .BezugsKonditionsID = Dok.Body.Konditionen.Kondition(intBezSNr - 1).KonditionsID
                            Else
                                .BezugsKonditionsID = 0
                            End If
                            .Konditionsart = intArt
                            .Berechnungsart = strKBerArt
                            .Konditionswert = dblBWert
                            .ZahlungsfristTage = intFrist
                            .NichtBerücksichtigen = blnNichtOK
                            .Text = strText

                            '   Zuordnung zu Kapiteln
                            Dim intAnz As Integer = 0
                            Dim strOGL As String = Nothing
                            Dim strPSL As String = Nothing
                            Dim strKAG As String = Nothing
                            Dim strEGL As String = Nothing
                            Dim strET As String = Nothing
                            Dim strAVG As String = Nothing
                            Dim strAVV As String = Nothing
                            Dim strKapitel As String = Nothing
                            ' Each assignment keeps its chapter text besides the codes, and the
                            ' rows follow the condition they belong to. The export writes back
                            ' only OGL and KAG.
                            While imp.Import_KonditionGliederung(strOGL, strPSL, strKAG, strEGL, strAVG, strAVV, strET, strKapitel)
                                intAnz += 1
                                ReDim Preserve .Konditionszuordnung(intAnz - 1)
                                .Konditionszuordnung(intAnz - 1) = New clsPBXF.DokPBXF.E_Body.E_Konditionen.E_Kondition.E_K_Gliederung
                                With .Konditionszuordnung(intAnz - 1)
                                    .OGL = strOGL
                                    .PSL = strPSL
                                    .KAG = strKAG
                                    .EGL = strEGL
                                    .ET = strET
                                    .AVGR = strAVG
                                    .AVAR = strAVV
                                    .Kapitel = strKapitel
                                End With
                            End While

                        End With
                    End While
                End With
            End With
        End If

    End Sub


End Class
