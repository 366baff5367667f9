''' <summary>
''' Converts a clsPBXF.DokPBXF document to and from SIA451 text, using a clsIfA92_SIA451 object as
''' exporter or importer. Save_Dok_to_String first reads the reference files and then picks prices
''' and an optional contractor from the document type. It collects only the classification codes in
''' use, then writes info, classifications, positions and conditions in that order.
''' Load_Dok_from_String reads the same four sections back into a document. mDok, mUnt, mMitPreisen
''' and exp or imp are set at the start of a public call and cleared in its Finally block, so the
''' private helpers only work while one of the two public methods runs.
''' </summary>
Public Class clsIfA92

    ''' <summary>
    ''' Exporter for the running Save_Dok_to_String call and importer for the running
    ''' Load_Dok_from_String call. Each is created fresh inside its public method and set to Nothing
    ''' in its Finally block, so between calls both are Nothing.
    ''' </summary>
    Private exp As clsIfA92_SIA451
    Private imp As clsIfA92_SIA451

    ''' <summary>
    ''' mDok is the document being exported. mMitPreisen tells Export_Initialize whether prices are
    ''' written. mUnt is the contractor whose texts, prices and conditions replace the document's
    ''' own values. All three are set at the start of Save_Dok_to_String and read by its helpers;
    ''' mDok and mUnt are cleared again in its Finally block.
    ''' </summary>
    Private mDok As clsPBXF.DokPBXF
    Private mMitPreisen As Boolean
    Private mUnt As clsPBXF.DokPBXF.E_Body.E_Unternehmerliste.E_Unternehmer
    ''' <summary>
    ''' Source of the standard units of measure, chapter titles, search titles and insertion points
    ''' used as fallbacks. It is refilled from the SME file on every public call, with Nothing when
    ''' the file is missing, and it is handed to the importer during loading.
    ''' </summary>
    Private mSME As New clsIfA92_SME

    ' Alle vorhandenen Gliederungen
    Private mAlleOGL() As String, mAlleOGLAnz As Integer
    ''' <summary>
    ''' Each code list is paired with its count. p_GliederungenSuchen resets the counts but not the
    ''' arrays, and each p_Add_* call resizes its array to exactly the count. So once a code is
    ''' added in the current run, the array length equals the count and Array.IndexOf scans no
    ''' leftovers. PSL entries are stored as object code, tab, layer code.
    ''' </summary>
    Private mAllePSL() As String, mAllePSLAnz As Integer
    ''' <summary>
    ''' The _Text arrays run parallel to mAlleKAG and mAlleEGL by index. They are rebuilt with
    ''' ReDim, without Preserve, during each export, so texts from an earlier call never survive.
    ''' Array.Sort later reorders codes and texts together.
    ''' </summary>
    Private mAlleKAG() As String, mAlleKAGAnz As Integer, mAlleKAG_Text() As String
    Private mAlleEGL() As String, mAlleEGLAnz As Integer, mAlleEGL_Text() As String
    Private mAlleET() As String, mAlleETAnz As Integer
    Private mAlleAVG() As String, mAlleAVGAnz As Integer
    Private mAlleAVV() As String, mAlleAVVAnz As Integer   ' Kombination AVGr + AVAr
    ''' <summary>
    ''' Lines of the KAG and EGL reference files, each laid out as code, tab, text. On export they
    ''' are the text fallback; on import they decide which classification entries are kept. A
    ''' missing file leaves an empty array with count 0.
    ''' </summary>
    Private sgKAG() As String, sgKAGAnz As Integer
    Private sgEGL() As String, sgEGLAnz As Integer



    ''' <summary>
    ''' Überträgt Dokument in SIA451-VAR-Format
    ''' </summary>
    Public Function Save_Dok_to_String(Dok As clsPBXF.DokPBXF, SMEDatei As String, KAGDatei As String, EGLDatei As String) As String

        ' Any exception raised while exporting makes the function return Nothing instead of a
        ' partial string. The Finally block runs on every exit path, including the early Return
        ' for an unknown document type.
        Try

            ' The reference files are read first because the later steps fall back to them for
            ' classification texts, chapter and search titles, and units of measure.
            p_HilfsdateienLesen(SMEDatei, KAGDatei, EGLDatei)


            mDok = Dok
            mMitPreisen = False
            mUnt = Nothing

            Dim lngExportUntAdrNr As Integer = 0
            ' The document type decides whether prices are written and which contractor address
            ' number, if any, supplies contractor texts, prices and conditions. Types A and B
            ' never select a contractor, C uses ExportUntAdrNr and D uses WerkvertragUntAdrNr.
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

                Case Else
                    ' Any type other than A to D yields Nothing before the exporter is created;
                    ' mDok has already been assigned and is cleared by the Finally block.
                    Return Nothing

            End Select

            ' The contractor is looked up by address number, and the first match wins. When the
            ' number is 0 or below, or nothing matches, mUnt stays Nothing. Every later step then
            ' falls back to the document's own texts, prices and conditions.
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
            exp = New clsIfA92_SIA451
            ' A new exporter per call means no records from an earlier export remain. The four
            ' save steps below write into it in fixed order, and Export_SIA451String returns the
            ' assembled text.
            exp.Export_Initialize(mMitPreisen)

            '   Dokumenten-Info übertragen
            Call _DokData_Save_SIA451__Info()

            '   Gliederungs-Infos übertragen
            Call _DokData_Save_SIA451__Gliederungen()

            '   Positionen übertragen
            Call _DokData_Save_SIA451__Positionen()

            '   Total und Konditionen übertragen
            Call _DokData_Save_SIA451__Konditionen()

            ' After this Return the Finally block clears exp, mDok and mUnt. The collected code
            ' lists and mSME stay filled until the next call resets them.
            Return exp.Export_SIA451String()


        Catch ex As Exception
            Return Nothing

        Finally
            '   muss abgeräumt werden, damit nicht unnötige Ressourcen belegt sind
            exp = Nothing
            mDok = Nothing
            mUnt = Nothing

        End Try

    End Function
    ''' <summary>
    ''' Fills mSME, sgKAG and sgEGL from the three paths given. A path that does not exist is not an
    ''' error: the SME object is set with Nothing and the code lists become empty arrays with count
    ''' 0. Lookups then find nothing, and the callers use their own fallbacks.
    ''' </summary>
    Private Sub p_HilfsdateienLesen(SMEDatei As String, KAGDatei As String, EGLDatei As String)

        '   Standard-Mengeneinheiten
        If IO.File.Exists(SMEDatei) Then
            mSME.Setzen(IO.File.ReadAllLines(SMEDatei))
        Else
            mSME.Setzen(Nothing)
        End If

        '   KAG-Sachgruppen einlesen
        If IO.File.Exists(KAGDatei) Then
            sgKAG = IO.File.ReadAllLines(KAGDatei)
            sgKAGAnz = sgKAG.Length
        Else
            ' ReDim to upper bound -1 gives a zero-length array rather than Nothing, so loops of
            ' the form 0 To sgKAG.Length - 1 run zero times instead of throwing.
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
    ''' <summary>
    ''' Each of these shared converters swallows conversion errors. Here, text that CInt cannot
    ''' convert yields 0, so 0 also stands for a missing or invalid number. CInt rounds a fractional
    ''' value to the nearest even integer, so 2.5 gives 2 and 3.5 gives 4.
    ''' </summary>
    Friend Shared Function p_CInt_NoErr(Value As String) As Integer
        Try
            Return CInt(Value)
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Text that CDate cannot parse under the current culture yields Nothing, which for a Date is
    ''' Date.MinValue. The info export replaces that with the current time only when the source text
    ''' is empty, not when it was merely unparsable.
    ''' </summary>
    Friend Shared Function p_CDate_NoErr(Value As String) As Date
        Try
            Return CDate(Value)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Formats a date as year-month-day with four, two and two digits. This is the text form
    ''' written into the document's S451 and reference-document date fields on import.
    ''' </summary>
    Friend Shared Function p_CStr_NoErr(Value As Date) As String
        Try
            Return Value.ToString("yyyy-MM-dd")
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' 0 is treated as absent and becomes Nothing. Any other value is converted implicitly to its
    ''' decimal text, so 3 becomes "3". An unset version or auxiliary number therefore stays empty
    ''' in the document instead of becoming "0".
    ''' </summary>
    Friend Shared Function p_CStr_Or_Nothing(Value As Integer) As String
        If Value = 0 Then
            Return Nothing
        Else
            Return Value
        End If
    End Function
    ''' <summary>
    ''' Copies project and document header fields into the exporter's Info record. Dates and numbers
    ''' held as text go through the error-swallowing converters, and the export date is stamped with
    ''' the current time. Only the innermost With, exp.Info, supplies the leading-dot targets; every
    ''' source is written out in full.
    ''' </summary>
    Private Sub _DokData_Save_SIA451__Info()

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
                        ' An empty date text converts to Date.MinValue here and is replaced by the
                        ' current time in the default block below. That block must come after
                        ' these assignments so it can overwrite the converted value.
                        .DokumentBezugsdatum = p_CDate_NoErr(mDok.Head.Dokument.Infos.S451_Datum)
                        .DokumentErstellungsdatum = p_CDate_NoErr(mDok.Head.Dokument.Infos.S451_DatumSp)
                        .DokumentUrheber = mDok.Head.Dokument.Infos.S451_Urheber
                        .DokumentStatus = mDok.Head.Dokument.Infos.S451_Status
                        ' A version or auxiliary number that is not numeric is exported as 0,
                        ' which the importer's p_CStr_Or_Nothing turns back into Nothing.
                        .DokumentVersion = p_CInt_NoErr(mDok.Head.Dokument.Infos.S451_Version)
                        .StellungZurVorversion = mDok.Head.Dokument.Infos.S451_Vorversion
                        .Hilfsnummerierung = p_CInt_NoErr(mDok.Head.Dokument.Infos.S451_HilfsNr)
                        .BezugsdokumentIdentifikation = mDok.Head.Dokument.Infos.BD_ID
                        .BezugsdokumentVersion = mDok.Head.Dokument.Infos.BD_Ver
                        .BezugsdokumentUrheber = mDok.Head.Dokument.Infos.BD_Urh
                        .AbsenderIdentifikation = mDok.Head.Dokument.Infos.S451_A_ID
                        .AbsenderName = mDok.Head.Dokument.Infos.S451_A_Name
                        .AbsenderTelefon = mDok.Head.Dokument.Infos.S451_A_Tel
                        .AbsenderSachbearbeiter = mDok.Head.Dokument.Infos.S451_A_Sachb
                        .AbsenderEMail = mDok.Head.Dokument.Infos.S451_A_Email
                        .ExportDatum = Now
                        .SWHerstellerName = "Valdalor Informatik"
                        .SWHerstellerTelefon = "+41 00 000 00 00"
                        ' Application version and info come from the document, and the import
                        ' writes them back into Dok.App, so both survive a round trip.
                        .ProgrammVersion = mDok.App.AppVersion
                        .ProgrammExtraInfo = mDok.App.AppInfo

                        '   Defaultwerte setzen
                        If String.IsNullOrEmpty(mDok.Head.Dokument.Infos.S451_Datum) Then _
                            .DokumentBezugsdatum = Date.Now

                        If String.IsNullOrEmpty(mDok.Head.Dokument.Infos.S451_DatumSp) Then _
                            .DokumentErstellungsdatum = Date.Now

                        ' The status defaults to "A" only when the text is empty; any non-empty
                        ' status is passed through unchanged.
                        If String.IsNullOrEmpty(mDok.Head.Dokument.Infos.S451_Status) Then _
                           .DokumentStatus = "A"

                    End With

                End With

            End With

        End With

    End Sub
    ''' <summary>
    ''' Writes the five classification systems: OGL with position layers, KAG, EGL, AV with
    ''' variants, and ET. Only codes that p_GliederungenSuchen found in positions, subdivisions or
    ''' condition assignments are written. A section is skipped entirely when nothing was collected
    ''' for it or the header holds no such classification. Each section numbers its rows with its
    ''' own counter starting at 0.
    ''' </summary>
    Private Sub _DokData_Save_SIA451__Gliederungen()

        '   Alle verwendeten Gliederungen suchen
        Call p_GliederungenSuchen()

        If mAlleOGLAnz > 0 Then
            With mDok.Head.Gliederungen
                If .OGL IsNot Nothing Then
                    ' Running row number shared by object rows and their layer rows. An object
                    ' with two used layers takes three consecutive numbers, for example 0, 1 and
                    ' 2, and the next object starts at 3.
                    Dim intVonPosNr As Integer = 0
                    With .OGL
                        '   Gliederungs-Verwalter-Daten exportieren
                        Call exp.Export_Gld_OGL(.Gliederungsverwalter)

                        '   Positions-Datens exportieren
                        For n As Integer = 0 To .Objekt.Length - 1
                            With .Objekt(n)
                                ' Array.IndexOf compares exactly, while p_Add_OGL ignored case
                                ' when collecting. An object is therefore exported only when its
                                ' header code has the same spelling as the first spelling
                                ' collected from the positions.
                                Dim strTemp As String = .Code
                                '   Objekt nur dann übertragen, wenn es im Leistungsverzeichnis überhaupt verwendet wird
                                If Array.IndexOf(mAlleOGL, strTemp) >= 0 Then
                                    ' den Objekt-Code mit exportieren
                                    exp.Export_Gld_OGLPos(intVonPosNr, strTemp, Nothing, .Text)
                                    intVonPosNr += 1

                                    '   Positionslagen
                                    If mAllePSLAnz > 0 AndAlso .Positionslage IsNot Nothing Then
                                        ' Layers are looked up with the same object, tab, layer
                                        ' key that p_Add_OGL stored, so a layer is written only
                                        ' under the object it was used with.
                                        For i As Integer = 0 To .Positionslage.Length - 1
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
            Dim intVonPosNr As Integer = 0
            With mDok.Head.Gliederungen
                If .KAG IsNot Nothing Then
                    With .KAG
                        '   Gliederungs-Verwalter-Daten exportieren
                        Dim strGliederung As String = Choose(.Standardgliederung, "BKP", "SKP")
                        Call exp.Export_Gld_KAG(.Gliederungsverwalter, strGliederung, .Ausgabejahr)

                        ' Resizes the texts to match the collected codes and clears them, so each
                        ' entry starts as Nothing and the passes below fill it.
                        ReDim mAlleKAG_Text(mAlleKAGAnz - 1)

                        '   Sachgruppen-Text aus der Gliederung in die all-Gruppen-Codes übertragen
                        If .Kostenart IsNot Nothing Then
                            ' The first source of texts is the header's own Kostenart list,
                            ' matched ignoring case. On a match the collected code is also
                            ' rewritten to the header's spelling, so the header form is what gets
                            ' sorted and exported.
                            For n As Integer = 0 To .Kostenart.Length - 1
                                With .Kostenart(n)
                                    Dim strTemp As String = .Code
                                    For m As Integer = 0 To mAlleKAGAnz - 1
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
                            If String.IsNullOrEmpty(mAlleKAG_Text(n)) Then
                                Dim strTemp As String = mAlleKAG(n) & vbTab
                                For m As Integer = 0 To sgKAG.Length - 1
                                    If sgKAG(m).StartsWith(strTemp) Then
                                        mAlleKAG_Text(n) = sgKAG(m).Substring(strTemp.Length)
                                        Exit For
                                    End If
                                Next
                                If String.IsNullOrEmpty(mAlleKAG_Text(n)) Then
                                    ' A code found neither in the header nor in the file still
                                    ' gets a non-empty text built from the code. A collected
                                    ' parent code 21, for instance, is written as Text [21].
                                    mAlleKAG_Text(n) = "Text [" & mAlleKAG(n) & "]"
                                End If
                            End If
                        Next

                        '   Sortieren
                        If mAlleKAGAnz > 1 Then
                            ' Sorting the codes as keys moves each text with its code, so parents
                            ' come before their children: collected 211, 21, 2 are written as 2,
                            ' 21, 211.
                            Array.Sort(mAlleKAG, mAlleKAG_Text)
                        End If

                        '   Positionen exportieren
                        For n As Integer = 0 To mAlleKAGAnz - 1
                            ' den Objekt-Code mit exportieren
                            Call exp.Export_Gld_KAGPos(intVonPosNr, mAlleKAG(n), mAlleKAG_Text(n))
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
                    With .EGL
                        '   Gliederungs-Verwalter-Daten exportieren
                        Dim strGliederung As String = Choose(.Standardgliederung, "EKG", "eBKP-H", "eBKP-T")
                        Call exp.Export_Gld_EGL(.Gliederungsverwalter, strGliederung, .Ausgabejahr)

                        ' The EGL section repeats the KAG steps: clear the texts, take header
                        ' texts with the header's spelling, fall back to the reference file and
                        ' then to a generated text, sort, and write each code with Nothing as its
                        ' unit of measure.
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
                            Array.Sort(mAlleEGL, mAlleEGL_Text)
                        End If

                        '   Positionen exportieren
                        For n As Integer = 0 To mAlleEGLAnz - 1
                            ' den Objekt-Code mit exportieren
                            Call exp.Export_Gld_EGLPos(intVonPosNr, mAlleEGL(n), mAlleEGL_Text(n), Nothing)
                            intVonPosNr += 1
                        Next
                    End With
                End If
            End With
        End If

        '   AV-Gliederung exportieren, alle in der Gliederung werden exportiert
        If mAlleAVGAnz > 0 Then
            ' AV groups are written like OGL objects: a group row carrying its primary variant,
            ' followed by rows for its used variants, all sharing one running number.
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
                                    Dim strTemp As String = .Code
                                    '   Objekt nur dann übertragen, wenn es im Leistungsverzeichnis überhaupt verwendet wird
                                    If Array.IndexOf(mAlleAVG, strTemp) >= 0 Then
                                        ' den Objekt-Code mit exportieren
                                        Call exp.Export_Gld_AVPos(intVonPosNr, strTemp, Nothing, .Text, .Primärvariante)
                                        intVonPosNr += 1

                                        '   Varianten-Elemente
                                        If mAlleAVVAnz > 0 AndAlso .Variante IsNot Nothing Then
                                            ' Because p_GliederungenSuchen also collects the
                                            ' primary variant of each used group, that variant's
                                            ' row is written here even when no position refers to
                                            ' it directly.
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
            ' Facility types have no sub-entries. Each header entry whose code was collected gets
            ' one row, in header order and without sorting.
            Dim intVonPosNr As Integer = 0
            With mDok.Head.Gliederungen
                If .ET IsNot Nothing Then
                    With .ET
                        '   Gliederungs-Verwalter-Daten exportieren
                        Call exp.Export_Gld_ET(.Gliederungsverwalter)

                        If .Einrichtungstyp IsNot Nothing Then
                            For n As Integer = 0 To .Einrichtungstyp.Length - 1
                                With .Einrichtungstyp(n)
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

    End Sub
    ''' <summary>
    ''' Rebuilds the lists of classification codes in use. Counts are reset first, then three
    ''' sources are scanned. These are the subdivisions of active positions not divisible by 10, the
    ''' classification rows of active positions divisible by 10, and the assignments of every
    ''' condition. Finally each used AV group adds its primary variant. Inactive chapters and
    ''' positions contribute nothing.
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

        With mDok.Body

            '------------------------------------------------------------------------------
            '   Gliederung aller Positionen und Varianten analysieren und Übersichten erstellen
            '------------------------------------------------------------------------------
            If .Kapitel IsNot Nothing Then
                For Each Kap As clsPBXF.DokPBXF.E_Body.E_Kapitel In .Kapitel
                    If Kap.Inaktiv Then Continue For
                    If Kap.Position Is Nothing Then Continue For
                    With Kap
                        For Each Pos As clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position In Kap.Position
                            If Pos.Inaktiv Then Continue For

                            ' Position numbers not divisible by 10 carry a Leistungsposition whose
                            ' subdivisions hold the classification. For example, 112 is read from
                            ' its subdivisions, while 110 is read from its own Gliederung list
                            ' below.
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

                                                    Call p_Add_OGL(.OGL, .PSL)
                                                    Call p_Add_KAG(.KAG)
                                                    Call p_Add_EGL(.EGL)
                                                    Call p_Add_AV(.AVGR, .AVAR)
                                                    Call p_Add_ET(.ET)
                                                End With
                                            Next

                                        End If

                                    End With
                                End If

                            Else
                                If Pos.Gliederung IsNot Nothing Then
                                    For Each Varlfd As clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position.E_VB_Gliederung In Pos.Gliederung
                                        With Varlfd
                                            Call p_Add_OGL(.OGL, .PSL)
                                            Call p_Add_KAG(.KAG)
                                            Call p_Add_EGL(.EGL)
                                            Call p_Add_AV(.AVGR, .AVAR)
                                            Call p_Add_ET(.ET)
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
                ' Condition assignments are scanned without any active check, so codes used only
                ' by a condition are still collected and exported.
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
                                            Call p_Add_ET(.ET)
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
            ' Runs only after positions and conditions are scanned, because it loops over the
            ' collected AV groups. The group code is matched exactly against the header, and
            ' p_Add_AV ignores the variant when it is empty or already present.
            With mDok.Head.Gliederungen.AV
                For Each AVGr As String In mAlleAVG
                    For Each Grp As clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_AV.E_G_AVGr In .Gruppe
                        If Grp.Code = AVGr Then
                            Call p_Add_AV(AVGr, Grp.Primärvariante)
                        End If
                    Next
                Next
            End With
        End If

    End Sub
    ''' <summary>
    ''' Adds an object code and, if given, its position layer to the collected lists. Empty codes
    ''' and codes ending in * are skipped, and a skipped object skips its layer too. Duplicates are
    ''' detected ignoring case, and the first spelling seen is kept.
    ''' </summary>
    Private Sub p_Add_OGL(OGL As String, PSL As String)
        '------------------------------------------------------------------------------
        '   Gliederung ankerkennen
        '------------------------------------------------------------------------------
        If String.IsNullOrEmpty(OGL) Then Exit Sub
        If OGL.EndsWith("*") Then Exit Sub

        '------------------------------------------------------------------------------
        '   OGL-Code noch nicht vorhanden? --> nachtragen
        '------------------------------------------------------------------------------
        Dim blnGefunden As Boolean = False
        For n As Integer = 0 To mAlleOGLAnz - 1
            If String.Compare(mAlleOGL(n), OGL, True) = 0 Then
                blnGefunden = True
                Exit For
            End If
        Next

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

        ' The layer is keyed together with its object, so layer 01 used under objects A and B
        ' yields two entries: A tab 01 and B tab 01.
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
    ''' Adds a KAG code and then, by recursing on the code without its last character, every shorter
    ''' prefix, so parent groups are exported too. The recursion stops at an empty string, at a
    ''' prefix ending in *, or as soon as a prefix is already present.
    ''' </summary>
    Private Sub p_Add_KAG(KAG As String)
        '------------------------------------------------------------------------------
        '   Gliederung ankerkennen
        '------------------------------------------------------------------------------
        If String.IsNullOrEmpty(KAG) Then Exit Sub
        If KAG.EndsWith("*") Then Exit Sub

        '------------------------------------------------------------------------------
        '   KAG-Code noch nicht vorhanden? --> nachtragen
        '------------------------------------------------------------------------------
        For n As Integer = 0 To mAlleKAGAnz - 1
            If String.Compare(mAlleKAG(n), KAG, True) = 0 Then
                Exit Sub
            End If
        Next

        mAlleKAGAnz += 1
        ReDim Preserve mAlleKAG(mAlleKAGAnz - 1)
        mAlleKAG(mAlleKAGAnz - 1) = KAG

        '------------------------------------------------------------------------------
        '   höhere Gruppen miteinbeziehen?
        '------------------------------------------------------------------------------
        Dim strNextHighKAG As String = KAG.Substring(0, KAG.Length - 1)
        ' Example: adding 211 to an empty list stores 211, then 21, then 2, and the call with an
        ' empty string returns. Adding 212 afterwards stores 212 and stops at 21, which is already
        ' there.
        p_Add_KAG(strNextHighKAG)

    End Sub
    ''' <summary>
    ''' Works like p_Add_KAG for element codes. The code and every shorter prefix down to one
    ''' character are collected, stopping at the first one already present.
    ''' </summary>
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
        ' Any code shrinks by one character per step whatever the characters are, so C2.1 also
        ' collects C2., C2 and C.
        p_Add_EGL(strNextHighEGL)

    End Sub
    ''' <summary>
    ''' Adds an AV group and, if given, the variant under it. The group is recorded even when the
    ''' variant is empty, skipped or already present, but a group ending in * blocks both. Both
    ''' duplicate checks ignore case.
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

        ' Variants are keyed as group, tab, variant, the same form the export searches for, so a
        ' variant is only written under its own group.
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
    ''' Adds a facility-type code once, ignoring case, and skips empty codes and codes ending in *.
    ''' Unlike KAG and EGL, no parent prefixes are added.
    ''' </summary>
    Private Sub p_Add_ET(ET As String)
        '------------------------------------------------------------------------------
        '   Gliederung ankerkennen
        '------------------------------------------------------------------------------
        If String.IsNullOrEmpty(ET) Then Exit Sub
        If ET.EndsWith("*") Then Exit Sub

        '------------------------------------------------------------------------------
        '   ET-Code noch nicht vorhanden? --> nachtragen
        '------------------------------------------------------------------------------
        For n As Integer = 0 To mAlleETAnz - 1
            If String.Compare(mAlleET(n), ET, True) = 0 Then
                Exit Sub
            End If
        Next

        mAlleETAnz += 1
        ReDim Preserve mAlleET(mAlleETAnz - 1)
        mAlleET(mAlleETAnz - 1) = ET

    End Sub
    ''' <summary>
    ''' Writes chapters, positions and variables, then per position either its classification rows
    ''' or its Leistungsposition with subdivisions. Missing titles, search titles, units and
    ''' insertion points are filled from mSME. With a contractor selected, variable texts, single
    ''' prices, subdivision prices and some quantities come from that contractor instead of the
    ''' document.
    ''' </summary>
    Private Sub _DokData_Save_SIA451__Positionen()

        With mDok.Body

            '------------------------------------------------------------------------------
            '   Kapitel übertragen
            '------------------------------------------------------------------------------
            If .Kapitel IsNot Nothing Then
                For n As Integer = 0 To .Kapitel.Length - 1
                    With .Kapitel(n)
                        If .Inaktiv Then Continue For

                        ' Kapitel übertragen
                        Dim intKapNr As Integer = .KapNr
                        ' An empty chapter title is replaced by the standard title for the chapter
                        ' number.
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
                                    ' An inactive position is still written when all three hold:
                                    ' its number is divisible by 10, some active position lies in
                                    ' its number range, and it has at least one active variable.
                                    ' Otherwise its whole content is left out.
                                    If blnInaktiv Then
                                        If _DokData_Save_SIA451__Positionen_ÜPosAktiv(mDok.Body.Kapitel(n), .PosNr) Then
                                            If Me._DokData_Save_SIA451__Positionen_PosHatAktiveVar(.Variable) Then _
                                                blnInaktiv = False
                                        End If
                                    End If

                                    If Not blnInaktiv Then
                                        Dim intPosNr As Integer = .PosNr
                                        Dim strPosText As String = .Suchtitel
                                        If String.IsNullOrEmpty(strPosText) Then _
                                            strPosText = mSME.Suchtitel(intKapNr, intPosNr)
                                        exp.Export_Position(intKapNr, intPosNr, strPosText)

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
                                                    ' and 1. For other positions mSME supplies them, and
                                                    ' when it has no entry the same 1 and 1 are used.
                                                    If modLANLAVIK.IstReserveposition(intKapNr, intPosNr) Then
                                                        '   Bei den Reserve-Positionen wird die Standardposition verwendet (Schaltzustand 1) der Auswahl-MEs
                                                        int_oEinfPt = 1
                                                        int_uEinfPt = 1

                                                    ElseIf Not mSME.Einfügepunkt(intKapNr, intPosNr, intVarNr, int_oEinfPt, int_uEinfPt) Then
                                                        int_oEinfPt = 1
                                                        int_uEinfPt = 1

                                                    End If

                                                    Dim strTextN As String = .Text
                                                    Dim intTextUntN As Integer = .EPktUnternehmer
                                                    ' When the variable has a contractor insertion point
                                                    ' above 0 and a contractor is selected, the document
                                                    ' text is cut at that point. The contractor's text
                                                    ' for the same chapter, position and variable is
                                                    ' then appended.
                                                    If intTextUntN > 0 AndAlso mUnt IsNot Nothing Then
                                                        '   individueller Text wenn Unternehmer-Text vorhanden ist

                                                        Dim strTextU As String = Nothing
                                                        Call _DokData_Save_SIA451__Positionen_UntText(intKapNr, intPosNr, intVarNr, strTextU)
                                                        ' Padding with spaces lets the cut work even on
                                                        ' short texts. Example: ABC with insertion point 5
                                                        ' becomes ABC followed by five spaces. The first 4
                                                        ' characters, ABC and one space, are kept, and the
                                                        ' contractor text follows. Without a contractor text
                                                        ' only the cut text remains.
                                                        strTextN = strTextN & Space(intTextUntN)
                                                        strTextN = strTextN.Substring(0, intTextUntN - 1)
                                                        If Not String.IsNullOrEmpty(strTextU) Then strTextN = strTextN & strTextU
                                                    End If
                                                    exp.Export_Variable(intKapNr, intPosNr, intVarNr, strTextN, intTextUntN, .Alternativgruppe, .Old_AltVarAuswahlUnt, int_oEinfPt, int_uEinfPt)
                                                End With
                                            Next
                                        End If

                                        ' Positions numbered in tens write their classification
                                        ' rows, each with its index and a flag that is True when
                                        ' the row has a facility type.
                                        If .PosNr Mod 10 = 0 Then
                                            '------------------------------------------------------------------------------
                                            '   Variable-Gliederung übertragen
                                            '------------------------------------------------------------------------------
                                            If .Gliederung IsNot Nothing Then
                                                For p As Integer = 0 To .Gliederung.Length - 1
                                                    With .Gliederung(p)
                                                        exp.Export_VBGliederung(intKapNr, intPosNr, p,
                                                                            .OGL, .PSL, .KAG, .EGL, .AVGR, .AVAR, .ET, Not String.IsNullOrEmpty(.ET))
                                                    End With
                                                Next
                                            End If

                                        Else
                                            '------------------------------------------------------------------------------
                                            '   Positions-Gliederung aller LPos => PosAktiv
                                            '------------------------------------------------------------------------------
                                            If .Leistungsposition IsNot Nothing Then
                                                With .Leistungsposition
                                                    ' An empty unit of measure is taken from the
                                                    ' standard units for this chapter and position.
                                                    Dim strME As String = .Mengeneinheit
                                                    If String.IsNullOrEmpty(strME) Then _
                                                        strME = mSME.Mengeneinheit(intKapNr, intPosNr)
                                                    Dim PreisBeiTeilmengen As Boolean = .PreisBeiTeilmengen

                                                    ' 22.01.2021
                                                    ' wenn eine Teilmenge vorhanden ist und diese umwertet ist, müssen wir immer mit Teilmengen exportieren,
                                                    ' gemäss Test "lanlavik42_Teilmengen-mit-Vermerk-in-allen-OGL"
                                                    If .Teilmenge IsNot Nothing AndAlso .Teilmenge.Length = 1 _
                                                            AndAlso .Teilmenge(0).Gliederung.IstLeer Then

                                                        ' A single subdivision with an empty classification
                                                        ' is written as a position with one price instead of
                                                        ' being priced by subdivision, whatever the stored
                                                        ' flag says.
                                                        PreisBeiTeilmengen = False
                                                    End If


                                                    Dim dblLP_EP_Singular As Double = 0
                                                    Dim strLP_EPArt_Singular As String = Nothing
                                                    ' The single price is filled only when not pricing
                                                    ' by subdivision. It comes from the contractor's
                                                    ' price for this position when a contractor is
                                                    ' selected, otherwise from the first subdivision's
                                                    ' price. When neither exists it stays 0 and Nothing.
                                                    If Not PreisBeiTeilmengen Then
                                                        If mUnt IsNot Nothing Then
                                                            Call _DokData_Save_SIA451__Positionen_UntPreisLPos(intKapNr, intPosNr,
                                                                    dblLP_EP_Singular, strLP_EPArt_Singular)
                                                        Else
                                                            If .Teilmenge IsNot Nothing AndAlso .Teilmenge(0).Preis IsNot Nothing Then
                                                                With .Teilmenge(0).Preis
                                                                    dblLP_EP_Singular = .Preis
                                                                    strLP_EPArt_Singular = .Preisart
                                                                End With
                                                            End If
                                                        End If

                                                    End If

                                                    exp.Export_Leistungsposition(intKapNr, intPosNr, strME, PreisBeiTeilmengen, dblLP_EP_Singular, strLP_EPArt_Singular)

                                                    '------------------------------------------------------------------------------
                                                    '   Variable-Teilmegen übertragen
                                                    '------------------------------------------------------------------------------
                                                    If .Teilmenge IsNot Nothing Then
                                                        For p As Integer = 0 To .Teilmenge.Length - 1
                                                            With .Teilmenge(p)
                                                                ' Each subdivision starts from its own price and
                                                                ' quantity. A selected contractor can override the
                                                                ' price, the price type and, for some quantity
                                                                ' types, the quantity.
                                                                Dim dblTM_EP_Normal As Double = .Preis.Preis
                                                                Dim strTM_EPArt_Normal As String = .Preis.Preisart
                                                                Dim dblTM_Mge_Normal As Double = .Menge.Menge
                                                                Dim strTM_MgeArt_Normal As String = .Menge.Mengenart

                                                                ' The contractor price must match the position, the
                                                                ' full classification and the
                                                                ' PreisrelevanteVorbemerkung. Without a match,
                                                                ' price, type and quantity are reset to 0 and
                                                                ' Nothing, so the document's subdivision price is
                                                                ' not kept.
                                                                If mUnt IsNot Nothing Then
                                                                    Dim dblTM_UntMge As Double = 0
                                                                    Call _DokData_Save_SIA451__Positionen_UntPreis(intKapNr, intPosNr,
                                                                        dblTM_EP_Normal, strTM_EPArt_Normal, dblTM_UntMge,
                                                                        .Gliederung.OGL, .Gliederung.PSL, .Gliederung.KAG, .Gliederung.EGL,
                                                                        .Gliederung.AVGR, .Gliederung.AVAR, .Gliederung.ET, .Gliederung.PreisrelevanteVorbemerkung)

                                                                    '   entsprechend der Mengenart: effektive Menge oder Total Mengen übertragen
                                                                    If Not String.IsNullOrEmpty(strTM_MgeArt_Normal) Then
                                                                        ' Only quantity types C, L and S, in any letter
                                                                        ' case, take the contractor's quantity; other types
                                                                        ' keep the document quantity.
                                                                        If Array.IndexOf(New String() {"C", "L", "S"}, strTM_MgeArt_Normal.ToUpper) >= 0 Then
                                                                            dblTM_Mge_Normal = dblTM_UntMge
                                                                        End If
                                                                    End If
                                                                End If

                                                                ' The PreisBeiTeilmengen passed here is the value
                                                                ' possibly forced above, so every subdivision agrees
                                                                ' with the Leistungsposition record written before
                                                                ' it.
                                                                exp.Export_Teilmenge(intKapNr, intPosNr, p, PreisBeiTeilmengen,
                                                                            dblTM_Mge_Normal, strTM_MgeArt_Normal, dblTM_EP_Normal, strTM_EPArt_Normal,
                                                                            .Gliederung.OGL, .Gliederung.PSL, .Gliederung.KAG, .Gliederung.EGL,
                                                                            .Gliederung.AVGR, .Gliederung.AVAR, .Gliederung.ET,
                                                                            .Gliederung.PreisrelevanteVorbemerkung,
                                                                            .Info.Verbandskalkulation, .Info.Laufnummer)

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
    ''' Decides whether a placeholder position, whose number ends in 0, counts as active because a
    ''' position inside its range is active. The range is set by the number of trailing zeros and
    ''' starts one above the number itself. The loop assumes the chapter's positions are sorted
    ''' ascending. Positions below the range are passed over, the first active one inside returns
    ''' True, and the first one above ends the search with False.
    ''' </summary>
    Friend Shared Function _DokData_Save_SIA451__Positionen_ÜPosAktiv(Kap As clsPBXF.DokPBXF.E_Body.E_Kapitel, PosNr As Integer) As Boolean

        '   übergeordnete Positionen gelten als aktiv, wenn eine untergeordnete Position aktiv ist

        Dim intPosTest As Integer = PosNr + 1

        ' Nur für .XX0-Positionen ist dieser Test anwendbar!
        If PosNr Mod 10 <> 0 Then Return False

        ' Von der Vorhandenen Position-Nr aus nach den Untereinheiten suchen
        If PosNr Mod 100000 = 0 Then
            ' Example ranges: 200000 covers 200001 to 299999, 230000 covers 230001 to 239999,
            ' 231000 covers 231001 to 231999, 231100 covers 231101 to 231199, and 231110 covers
            ' 231111 to 231119.
            Dim intPosMaxTest As Integer = PosNr + 99999
            With Kap
                For Each Pos As clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position In .Position
                    Select Case Pos.PosNr
                        Case Is < intPosTest
                            ' noch nicht
                        Case Is <= intPosMaxTest

                            If Not Pos.Inaktiv Then Return True

                        Case Else
                            Return False
                    End Select
                Next
            End With

        ElseIf PosNr Mod 10000 = 0 Then
            Dim intPosMaxTest As Integer = PosNr + 9999
            With Kap
                For Each Pos As clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position In .Position
                    Select Case Pos.PosNr
                        Case Is < intPosTest
                            ' noch nicht
                        Case Is <= intPosMaxTest

                            If Not Pos.Inaktiv Then Return True

                        Case Else
                            Return False
                    End Select
                Next
            End With

        ElseIf PosNr Mod 1000 = 0 Then
            Dim intPosMaxTest As Integer = PosNr + 999
            With Kap
                For Each Pos As clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position In .Position
                    Select Case Pos.PosNr
                        Case Is < intPosTest
                            ' noch nicht
                        Case Is <= intPosMaxTest
                            If Not Pos.Inaktiv Then Return True

                        Case Else
                            Return False
                    End Select
                Next
            End With

        ElseIf PosNr Mod 100 = 0 Then
            Dim intPosMaxTest As Integer = PosNr + 99
            With Kap
                For Each Pos As clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position In .Position
                    Select Case Pos.PosNr
                        Case Is < intPosTest
                            ' noch nicht
                        Case Is <= intPosMaxTest
                            If Not Pos.Inaktiv Then Return True

                        Case Else
                            Return False
                    End Select
                Next
            End With

        ElseIf PosNr Mod 10 = 0 Then
            Dim intPosMaxTest As Integer = PosNr + 9
            With Kap
                For Each Pos As clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position In .Position
                    Select Case Pos.PosNr
                        Case Is < intPosTest
                            ' noch nicht
                        Case Is <= intPosMaxTest
                            If Not Pos.Inaktiv Then Return True

                        Case Else
                            Return False
                    End Select
                Next
            End With

        Else
            '   eigentlich nicht möglich
            Return False
        End If

        Return False

    End Function
    ''' <summary>
    ''' Returns True as soon as one variable is not inactive. Nothing, or an array holding only
    ''' inactive variables, gives False.
    ''' </summary>
    Friend Shared Function _DokData_Save_SIA451__Positionen_PosHatAktiveVar(Variablen() As clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position.E_Variable) As Boolean
        '   wenn nur eine einzige aktive Variable vorhanden ist, gilt die gesamte Pos als aktiv, sonds inaktiv
        If Variablen IsNot Nothing Then
            For Each Var As clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position.E_Variable In Variablen
                If Not Var.Inaktiv Then Return True
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns through Text the contractor's text for the given chapter, position and variable, or
    ''' Nothing when the contractor has none; the first matching entry wins. Only called when mUnt
    ''' is set.
    ''' </summary>
    Private Sub _DokData_Save_SIA451__Positionen_UntText(KapNr As Integer, PosNr As Integer, VarNr As Integer, ByRef Text As String)

        ' Contractor entries key a position as chapter times one million plus position number, so
        ' chapter 241, position 111 becomes 241000111. This assumes position numbers below one
        ' million. A chapter number above 2147 exceeds Integer and throws, which the Try in
        ' Save_Dok_to_String turns into Nothing.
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
        Text = Nothing

    End Sub
    ''' <summary>
    ''' Looks up the contractor's single price for the whole position, ignoring classification, and
    ''' takes the first entry with the same chapter-position key. Only called when mUnt is set.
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
        ' Assigning Nothing to a Double stores 0, so a missing contractor price is exported as 0
        ' with no price type.
        Preis = Nothing
        Preisart = Nothing

    End Sub
    ''' <summary>
    ''' Finds the contractor price, price type and quantity for one subdivision. The entry must have
    ''' the same chapter-position key and a matching classification, and the first match wins.
    ''' Otherwise all three outputs are reset to 0 or Nothing.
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
                    ' An entry without classification only matches a subdivision whose seven codes
                    ' are all empty and whose PreisrelevanteVorbemerkung is 0.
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
                            ' Codes are compared ignoring case. String.Compare treats Nothing and
                            ' an empty string as different, so a code that is Nothing on one side
                            ' and empty on the other does not match.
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
        Preis = Nothing
        Preisart = Nothing
        Menge = Nothing

    End Sub
    ''' <summary>
    ''' Writes the total and the conditions. A selected contractor's own condition block replaces
    ''' the document's entirely; when that block is Nothing, no total and no conditions are written.
    ''' Each condition gets a one-based sequence number and is followed by its assignments.
    ''' </summary>
    Private Sub _DokData_Save_SIA451__Konditionen()

        Dim k As clsPBXF.DokPBXF.E_Body.E_Konditionen
        k = mDok.Body.Konditionen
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
                            Dim intSeqNr As Integer = 1 + m
                            Dim intBezSeq As Integer = 0
                            Dim lngBezKID As Integer = .BezugsKonditionsID
                            If lngBezKID > 0 Then
                                ' Searches the conditions before this one for the referenced ID.
                                ' The loop never exits early, so the earliest condition with that
                                ' ID wins. If the referenced ID belongs to the first condition,
                                ' the fourth condition gets reference sequence 1. A reference to a
                                ' later condition or an unknown ID leaves 0.
                                For x As Integer = intSeqNr - 1 To 1 Step -1
                                    If k.Kondition(x - 1).KonditionsID = lngBezKID Then
                                        intBezSeq = x
                                    End If
                                Next
                            End If

                            exp.Export_Kondition(
                                    lngKID, intSeqNr, intBezSeq, .Konditionsart, .Text,
                                    .Berechnungsart, .Konditionswert, .ZahlungsfristTage, 0,
                                    .NichtBerücksichtigen)


                            '   zugeordnete Kapitel
                            If .Konditionszuordnung IsNot Nothing Then
                                ' Assignments are numbered from 0 within their condition and
                                ' linked to it by condition ID, not by sequence number.
                                For n As Integer = 0 To .Konditionszuordnung.Length - 1
                                    With .Konditionszuordnung(n)
                                        exp.Export_KonditionGliederung(lngKID, n, .OGL, .PSL, .KAG, .EGL, .AVGR, .AVAR, .ET, .Kapitel)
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
    ''' Liest aus Dokument in SIA451-VAR-Format
    ''' </summary>
    Public Sub Load_Dok_from_String(ByRef Dok As clsPBXF.DokPBXF, SMEDatei As String, KAGDatei As String, EGLDatei As String, SIA451String As String)

        ' Any error ends the import and sets Dok to Nothing. If initialisation fails, Dok is not
        ' touched.
        Try

            ' The reference files are read for loading too: the KAG and EGL import compares
            ' entries against them, and the importer receives mSME.
            p_HilfsdateienLesen(SMEDatei, KAGDatei, EGLDatei)

            imp = New clsIfA92_SIA451
            ' When the importer rejects the string, the method returns before touching Dok; the
            ' Finally block still releases the importer.
            If Not imp.Import_Initialize(SIA451String) Then
                Exit Sub
            End If

            '   Standard-MengenEinheiten einbeziehen
            imp.SME = Me.mSME

            '   Dokumenten-Info übertragen
            Call _DokData_Load_SIA451__Info(Dok)

            '   Gliederungs-Infos übertragen
            Call _DokData_Load_SIA451__Gliederungen(Dok)

            '   Positionen übertragen
            Call _DokData_Load_SIA451__Positionen(Dok)

            '   Total und Konditionen übertragen
            Call _DokData_Load_SIA451__Konditionen(Dok)


        Catch ex As Exception
            ' Setting the ByRef argument to Nothing is how the caller learns the import failed;
            ' its variable no longer refers to the partly filled document.
            Dok = Nothing

        Finally
            '   muss abgeräumt werden, damit nicht unnötige Ressourcen belegt sind
            imp = Nothing

        End Try

    End Sub
    ''' <summary>
    ''' Fills project, document and application data from the imported Info record and resets the
    ''' document flags to a fresh, writable state. The imported identity, name, creation date,
    ''' version, author and project data are also stored as the reference document. The loaded
    ''' document therefore refers to the file it came from.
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
            .NPK = True

            ' A loaded document starts as not a contract, with no contract contractor, no last
            ' change and no notes, and it is writable. NPK is set to True.
            .IstWerkvertrag = False
            .WerkvertragUntAdrNr = 0
            .LetzteÄnderung = Nothing

            .Schreibgeschützt = False

            .Dokumententyp = imp.Info.DokumentTyp

            .Notizen = Nothing

            With .Infos
                ' Dates are stored as year-month-day text; a Date.MinValue from the importer is
                ' formatted the same way.
                .S451_Datum = p_CStr_NoErr(imp.Info.DokumentBezugsdatum)
                .S451_DatumSp = p_CStr_NoErr(imp.Info.DokumentErstellungsdatum)
                .S451_Status = imp.Info.DokumentStatus
                ' A version or auxiliary number of 0 is stored as Nothing rather than "0".
                .S451_Version = p_CStr_Or_Nothing(imp.Info.DokumentVersion)
                .S451_HilfsNr = p_CStr_Or_Nothing(imp.Info.Hilfsnummerierung)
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

                .BD_Dat = p_CStr_NoErr(imp.Info.DokumentErstellungsdatum)
                .BD_Ver = p_CStr_Or_Nothing(imp.Info.DokumentVersion)
                .BD_Urh = imp.Info.DokumentUrheber
                .BD_PID = imp.Info.ProjektIdentifikation
                .BD_PBez = imp.Info.ProjektBezeichnung

            End With
        End With

        With Dok.App
            .AppInfo = imp.Info.ProgrammExtraInfo
            .AppVersion = imp.Info.ProgrammVersion
        End With

    End Sub
    ''' <summary>
    ''' The five classification systems are read one after another in this order. Each helper
    ''' creates its header section only when the importer reports that section.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Gliederungen(Dok As clsPBXF.DokPBXF)

        '   alle Gliederungen separat übertragen
        Call _DokData_Load_SIA451__Gliederungen_OGL(Dok)
        Call _DokData_Load_SIA451__Gliederungen_KAG(Dok)
        Call _DokData_Load_SIA451__Gliederungen_EGL(Dok)
        Call _DokData_Load_SIA451__Gliederungen_AV(Dok)
        Call _DokData_Load_SIA451__Gliederungen_ET(Dok)

    End Sub
    ''' <summary>
    ''' Builds the OGL header from rows read until Import_Gld_OGLPos returns False. A row without a
    ''' sub-code starts a new object; a row with a sub-code becomes a position layer of the object
    ''' read last.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Gliederungen_OGL(Dok As clsPBXF.DokPBXF)

        Dim strVerw As String = Nothing
        If imp.Import_Gld_OGL(strVerw) Then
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
                            ' A layer row is kept only when an object has been read and its code
                            ' equals that object's code; otherwise the row is dropped. The layer
                            ' counter restarts at each new object, so layers go into that object's
                            ' own array.
                            If intAnzPos > 0 Then
                                With .Objekt(intAnzPos - 1)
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
    ''' Builds the KAG header from the rows read. The standard name maps to 1 or 2 with an undefined
    ''' code format; any other name maps to 0 with an individual code format. A row is left out only
    ''' when the reference file has the same code, ignoring case, with exactly the same text.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Gliederungen_KAG(Dok As clsPBXF.DokPBXF)

        Dim strVerw As String = Nothing
        Dim strStdGld As String = Nothing
        Dim lngAusgabeJahr As Integer
        If imp.Import_Gld_KAG(strVerw, strStdGld, lngAusgabeJahr) Then
            Dim intAnzPos As Integer = 0
            With Dok.Head.Gliederungen
                .KAG = New clsPBXF.DokPBXF.E_Head.E_Gliederungen.E_G_KAG
                With .KAG
                    .Gliederungsverwalter = strVerw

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

                    While imp.Import_Gld_KAGPos(strCode, strText)
                        '   nur Gliederung aufnehmen, wenn sie nicht bereits vorhanden ist
                        Dim blnVorhanden As Boolean = True
                        For n As Integer = 0 To sgKAGAnz - 1
                            Dim items() As String = Split(sgKAG(n), vbTab)
                            ' A reference line without a tab splits into one element. Growing the
                            ' array to two elements makes items(1) exist as Nothing, so the text
                            ' comparison never runs out of range.
                            ReDim Preserve items(1)
                            If String.Compare(strCode, items(0), True) = 0 Then
                                ' A differing text keeps the row as an individual entry. An
                                ' identical text drops it, since the export can take that text
                                ' from the reference file again. Codes absent from the file are
                                ' always kept.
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
    ''' Builds the EGL header like the KAG one, but also stores each element's unit of measure. An
    ''' unknown standard name gives 0 for both the standard and the code format.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Gliederungen_EGL(Dok As clsPBXF.DokPBXF)

        Dim strVerw As String = Nothing
        Dim strStdGld As String = Nothing
        Dim lngAusgabeJahr As Integer
        If imp.Import_Gld_EGL(strVerw, strStdGld, lngAusgabeJahr) Then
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
                            ' The array is grown to three elements so short lines cannot run out
                            ' of range; only the code and text are compared.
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
    ''' Builds the AV header like the OGL one. Rows without a sub-code become groups with their
    ''' primary variant; rows with a sub-code become variants of the last group when the group codes
    ''' match.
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
    ''' Every facility-type row read is appended as is; no reference file is consulted.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Gliederungen_ET(Dok As clsPBXF.DokPBXF)

        Dim strVerw As String = Nothing
        If imp.Import_Gld_ET(strVerw) Then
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
    ''' Rebuilds the body by nesting the reads: each chapter, then its positions, then each
    ''' position's variables. After those comes either the classification rows, for numbers in tens,
    ''' or the Leistungsposition with subdivisions. Every loop runs until its import method returns
    ''' False. Everything loaded is marked active.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Positionen(Dok As clsPBXF.DokPBXF)

        Dim PosNr As Integer
        Dim VarNr As Integer

        Dim intVonPos As Integer = 0
        Dim intPosKapNr As Integer = 0
        Dim intPosVers As Integer = 0
        Dim strPosTitel As String = Nothing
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
                    ' strPosTitel is reused for the chapter title, position title, variable text
                    ' and unit of measure; each value is copied into the document before the next
                    ' read.
                    strPosTitel = Nothing
                    While imp.Import_Position(PosNr, strPosTitel)
                        intAnzPos += 1
                        ReDim Preserve .Position(intAnzPos - 1)
                        .Position(intAnzPos - 1) = New clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position
                        With .Position(intAnzPos - 1)
                            .PosNr = PosNr
                            .Suchtitel = strPosTitel
                            .Inaktiv = False

                            Dim intAnzVar As Integer = 0
                            VarNr = 0
                            Dim intUntNr As Integer = 0
                            Dim intAltVarGrp As Integer = 0
                            Dim blnAltuWahl As Boolean = False
                            While imp.Import_Variable(VarNr, strPosTitel, intUntNr, intAltVarGrp, blnAltuWahl)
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

                            ' Same tens rule as in the export: numbers divisible by 10 get
                            ' classification rows, all others a Leistungsposition.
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
                                Dim blnET As Boolean = Nothing

                                While imp.Import_VBGliederung(strOGL, strPSL, strKAG, strEGL, strAVG, strAVV, strET, blnET)
                                    intAnz += 1
                                    ReDim Preserve .Gliederung(intAnz - 1)
                                    .Gliederung(intAnz - 1) = New clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position.E_VB_Gliederung
                                    With .Gliederung(intAnz - 1)
                                        .OGL = strOGL
                                        .PSL = strPSL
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
                                    ' Unit and pricing mode are set only when the importer
                                    ' supplies the Leistungsposition record. The single price read
                                    ' here is kept for the subdivisions below.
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
                                    Dim TM_intPVb As Integer = Nothing
                                    Dim TM_strVKB As String = Nothing
                                    Dim TM_intLfNr As Integer = Nothing
                                    ' blnPreisBeiTM is passed to every subdivision read. Its value
                                    ' after each read decides whether that subdivision gets its
                                    ' own price or the position's single price.
                                    While imp.Import_Teilmenge(blnPreisBeiTM, dblTMMge, strTMMgeArt,
                               dblTMPreis, strTMPreisArt, strTMOGL, strTMPSL, strTMKAG, strTMEGL, strTMAVGr, strTMAVAr, strTMET, TM_intPVb, TM_strVKB, TM_intLfNr)
                                        intAnzTM += 1
                                        ReDim Preserve .Teilmenge(intAnzTM - 1)
                                        .Teilmenge(intAnzTM - 1) = New clsPBXF.DokPBXF.E_Body.E_Kapitel.E_Position.E_LP.E_LP_Teilmenge
                                        With .Teilmenge(intAnzTM - 1)
                                            With .Menge
                                                .Menge = dblTMMge
                                                .Mengenart = strTMMgeArt
                                            End With
                                            With .Preis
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

                                    ' PosHatTeilmengen follows the same rule as the export: no
                                    ' subdivision gives False, several give True, and exactly one
                                    ' counts only when its classification is not empty.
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
    ''' Creates the condition block only when the importer yields a total. Conditions and their
    ''' assignments are read inside it, and each assignment loop reads the rows that belong to the
    ''' condition just added.
    ''' </summary>
    Private Sub _DokData_Load_SIA451__Konditionen(Dok As clsPBXF.DokPBXF)

        Dim dblTotal As Double = 0
        Dim dblAuszahlung As Double = 0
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
                            ' The reference arrives as a one-based sequence number and is turned
                            ' back into the ID of an earlier condition. Only a number from 1 up to
                            ' the count read before this one is accepted; anything else gives 0.
                            ' For example, the third condition referring to 1 gets the first
                            ' condition's ID.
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
                            ' Assignment rows are appended in reading order to the condition just
                            ' created.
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
