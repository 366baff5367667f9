' Refreshes cached lists of position numbers, one set per chapter, in a "ctx" subfolder. The data
' comes from two sources: a generated web-service client and a JSON context service. Main parses
' the arguments and loads licence rows and LUI/signature pairs from encoded .cl1 files into
' module-level arrays. It then updates either one chapter or every chapter derived from the .cc2
' file names. Each chapter update runs PRD, then ECO, then REV, and the current chapter reaches
' them only through module-level fields that must be set first. ECO and REV share one routine
' switched by mECO_REV_Typ; it logs in with LUI and signature to get a session token that later
' requests carry in their query string.
Imports BauCtxAct.ch.lanlavik.contextdataprd
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text

Module modMain
    '-------------------------------------------------------------------------------- Konstanten

    'ECO-REF
    'erste Webseite: https://contextdata.lanlavik.ch/ctxdata/help/apiGuide/overview.html

    Private mECO_BaseAddress As String = My.Settings.ECO_BaseAddress


    '-------------------------------------------------------------------------------- Strukturen

    Private Structure NPKFile
        ''' <summary>
        ''' One entry per .cc2 file found in the dir= directory; Stand is taken from the licence
        ''' rows, not from the file name, and is 0 when no row matches.
        ''' </summary>
        Dim Versionsjahr As Integer
        Dim Sprachcode As String
        Dim Kapitelnummer As Integer
        Dim Stand As Integer
    End Structure
    ''' <summary>
    ''' One row of the chapter licence file, in the column order read by p_HoleLANLAVIKLizenzen.
    ''' </summary>
    Private Structure NPKLizenz
        ''' <summary>
        ''' Fields are filled by implicit conversion from the tab-separated text, so a non-numeric
        ''' Version, KapNr, Ausgabe or Stand or an unparsable date throws and makes the whole
        ''' licence load fail.
        ''' </summary>
        Dim Typ As String
        Dim Sprache As String
        Dim Version As Integer
        Dim KapNr As Integer
        Dim LizenzVon As Date
        Dim LizenzBis As Date
        Dim Leserecht As Boolean
        Dim Vollzugriff As Boolean
        Dim Ausgabe As Integer
        Dim Stand As Integer
        Dim LANLAVIKBen As String
        Dim LANLAVIKLiz As String
    End Structure

    ''' <summary>
    ''' Pairs the content of one LUI licence file with the content of its matching signature file,
    ''' keyed by the customer and licence numbers read from the LUI content; p_ECOLizenz looks
    ''' entries up by that key.
    ''' </summary>
    Private Structure LUI_SIG
        Dim LANLAVIKBen As String
        Dim LANLAVIKLiz As String
        Dim LUI As String
        Dim SIG As String
    End Structure

    ''' <summary>
    ''' Selects which cache prefix, validity period and URL context segment
    ''' p_Aktualisieren_Kapitel_ECO_REV uses; each of the two thin wrappers sets it just before
    ''' calling that routine.
    ''' </summary>
    Private Enum ECO_REV_Typ
        ECO = 1
        REV = 2
    End Enum


    '-------------------------------------------------------------------------------- Variablen

    'Kommandozeile
    Private mLANLAVIKPfad As String
    ''' <summary>
    ''' The "ctx" subfolder of the dir= directory, created on demand by p_Parameter; all cache files
    ''' are listed and written here.
    ''' </summary>
    Private mCTXPfad As String
    Private mAlleKapitel As Boolean
    ''' <summary>
    ''' In single-chapter mode these hold the chapter from npk=; in all-chapters mode
    ''' p_Aktualisieren_AlleKapitel overwrites them for each .cc2 file, and the cache and request
    ''' methods read them directly instead of taking parameters.
    ''' </summary>
    Private mVersionsjahr As Integer
    Private mSprachcode As String
    Private mNPKKapitel As Integer
    Private mNPKKapitelStand As Integer

    'Lizenzen
    Private mLizenzen() As NPKLizenz
    ''' <summary>
    ''' Number of filled rows in mLizenzen; the lookup loops run up to this count rather than to the
    ''' array bound.
    ''' </summary>
    Private mLizenzen_Anzahl As Integer

    Private mLUI() As LUI_SIG
    ''' <summary>
    ''' Number of filled entries in mLUI, grown by one for each new customer/licence pair.
    ''' </summary>
    Private mLUI_Anzahl As Integer


    'differentielle Variable
    Private mECO_REV_Typ As ECO_REV_Typ
    ''' <summary>
    ''' Either "eco" or "revision"; p_GetPayLoad uses it as the first segment of the request path.
    ''' </summary>
    Private mECO_ContextType As String


    'persistente Variable
    Private mECO_BaseURI As Uri
    ''' <summary>
    ''' Cleared at the start of every login attempt and set only on success; p_GetPayLoad returns
    ''' Nothing while it is empty.
    ''' </summary>
    Private mECO_SessionID As String
    Private mECO_Errortext As String

    ''' <summary>
    ''' Validity periods in days from v=, each required to be above zero; they are Double, so for
    ''' example 0.5 keeps a cache for twelve hours.
    ''' </summary>
    Private mPRD_ValidDays As Double
    Private mECO_ValidDays As Double
    Private mREV_ValidDays As Double


    '-------------------------------------------------------------------------------- main

    Function Main(ByVal cmdArgs() As String) As Integer

        ' Any nonzero code from p_Parameter becomes the process exit code; Main itself adds 21 for
        ' a failed licence load.
        Dim errorCode As Integer = p_Parameter(cmdArgs)
        If errorCode Then Return errorCode

        Dim perfWatch As New Stopwatch
        perfWatch.Start()

        ' Licences must be loaded before either update path, because PRD, ECO and REV all look up
        ' customer, licence and LUI in the arrays filled here.
        If Not p_HoleLANLAVIKLizenzen() Then Return 21

        perfWatch.Stop()

        ' Both update routines return 0 in every case, so once the licences are loaded the exit
        ' code is 0 even when single fetches fail.
        If mAlleKapitel Then
            Return p_Aktualisieren_AlleKapitel()
        Else
            Return p_Aktualisieren_Kapitel()
        End If

    End Function

    '-------------------------------------------------------------------------------- _Parameter

    Private Function p_Parameter(ByVal cmdArgs() As String) As Integer

        ' Arguments are matched by case-insensitive prefix in any order, unknown ones are ignored,
        ' and a repeated key keeps its last value.
        mLANLAVIKPfad = Nothing
        mAlleKapitel = True

        Try
            Dim cmdArg_NPKKapitel As String = Nothing
            Dim cmdArg_Validities As String = Nothing

            For i As Integer = 0 To cmdArgs.Length - 1
                Dim argument As String = Trim(cmdArgs(i))

                ' Mid is 1-based, so Mid(argument, 5) drops the four characters of "dir=".
                If argument.StartsWith("dir=", True, Nothing) Then
                    mLANLAVIKPfad = Trim(Mid(argument, 5))

                ElseIf argument.StartsWith("npk=", True, Nothing) Then
                    cmdArg_NPKKapitel = Trim(Mid(argument, 5))

                ElseIf argument.StartsWith("v=", True, Nothing) Then
                    cmdArg_Validities = Trim(Mid(argument, 3))

                End If
            Next

            '\---> LANLAVIK-Pfad
            If mLANLAVIKPfad Is Nothing Then Return 1
            ' Return codes in checking order: 1 no dir=, 2 directory missing, 11 bad v=, 3 no
            ' npk=, 4 wrong field count, 5 to 8 out-of-range fields, and 9 for any exception such
            ' as a non-numeric value.
            If Not Directory.Exists(mLANLAVIKPfad) Then Return 2

            mCTXPfad = Path.Combine(mLANLAVIKPfad, "ctx")
            If Not Directory.Exists(mCTXPfad) Then Directory.CreateDirectory(mCTXPfad)

            '\---> Gültigkeitsdauer 
            If cmdArg_Validities Is Nothing Then Return 11

            ' Exactly three semicolon-separated values are expected, the PRD, ECO and REV validity
            ' in days, e.g. "1;7;30"; each is converted implicitly to Double, and a non-numeric
            ' one lands in the catch with code 9.
            Dim arrValidities() As String = Split(cmdArg_Validities, ";")
            If arrValidities.Length <> 3 Then Return 11

            mPRD_ValidDays = arrValidities(0)
            If mPRD_ValidDays <= 0 Then Return 11

            mECO_ValidDays = arrValidities(1)
            If mECO_ValidDays <= 0 Then Return 11

            mREV_ValidDays = arrValidities(2)
            If mREV_ValidDays <= 0 Then Return 11

            '\---> NPK-Kapitel
            If cmdArg_NPKKapitel Is Nothing Then Return 3

            ' "all" in any letter case selects the all-chapters path; anything else must be
            ' year;language;chapter;revision, e.g. "2020;de;241;3".
            If String.Compare(cmdArg_NPKKapitel, "all", True) = 0 Then
                mAlleKapitel = True

            Else '\---> Kapitel
                mAlleKapitel = False

                Dim arrParams() As String = Split(cmdArg_NPKKapitel, ";")
                If arrParams.Length <> 4 Then Return 4

                mVersionsjahr = arrParams(0)
                ' Lowercased so that "DE" passes the language check below and cache names use one
                ' spelling.
                mSprachcode = LCase(Trim(arrParams(1)))
                mNPKKapitel = arrParams(2)
                mNPKKapitelStand = arrParams(3)

                ' Accepted ranges: year 1989 to 2088, chapter 100 to 999, revision 0 to 99.
                If mVersionsjahr < 1989 Or mVersionsjahr >= 2089 Then Return 5
                If mSprachcode <> "de" And mSprachcode <> "fr" And mSprachcode <> "it" Then Return 6
                If mNPKKapitel < 100 Or mNPKKapitel > 999 Then Return 7
                If mNPKKapitelStand < 0 Or mNPKKapitelStand > 99 Then Return 8
            End If

            Return 0

        Catch UnhandledE As Exception
            Return 9
        End Try

    End Function

    ''' <summary>
    ''' Fills mLizenzen from the main licence file and mLUI from the LUI licence files. Returns
    ''' False when the main file is missing or cannot be decoded, or when any row or LUI file fails
    ''' to parse; Main then exits with 21.
    ''' </summary>
    Private Function p_HoleLANLAVIKLizenzen() As Boolean

        Try
            Dim LizenzDatei As String = Path.Combine(mLANLAVIKPfad, "CRBlic_csd.cl1")
            If Not File.Exists(LizenzDatei) Then Return False

            Dim strLizenzen As String = p_Lizenzdatei_cl1_lesen(LizenzDatei)
            If strLizenzen Is Nothing Then Return False

            '\---> Kapitellizenzen
            Dim arrZeilen() As String = Split(strLizenzen, vbLf)
            mLizenzen_Anzahl = arrZeilen.Length - 1
            ReDim Preserve mLizenzen(mLizenzen_Anzahl - 1)
            For i As Integer = 1 To arrZeilen.Length - 1
                Dim arrText() As String = Split(arrZeilen(i), Chr(9))
                With mLizenzen(i - 1)
                    .Typ = arrText(0)
                    .Sprache = arrText(1)
                    .Version = arrText(2)
                    .KapNr = arrText(3)
                    .LizenzVon = arrText(4)
                    .LizenzBis = arrText(5)
                    ' Flags are true only for the exact text "1".
                    .Leserecht = (arrText(6) = "1")
                    .Vollzugriff = (arrText(7) = "1")
                    .Ausgabe = arrText(8)
                    .Stand = arrText(9)
                    .LANLAVIKBen = arrText(10)
                    .LANLAVIKLiz = arrText(11)
                End With
            Next

            '\---> LUI
            mLUI_Anzahl = 0
            ' Only files whose name also contains "lui" in any case are read. When the same
            ' customer/licence pair appears again in a later file, that file is skipped, so the
            ' first file returned by GetFiles wins.
            For Each luiFile In Directory.GetFiles(mLANLAVIKPfad, "CRBwslic_*.cl1")
                Dim luiDir As String = Path.GetDirectoryName(luiFile)
                Dim fileName As String = Path.GetFileName(luiFile)
                If fileName.IndexOf("lui", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    Dim luiContent As String = p_Lizenzdatei_cl1_lesen(luiFile)
                    Dim luiCust As String = p_cl1_Attribute(luiContent, "customer", "nr")
                    Dim luiLicn As String = p_cl1_Attribute(luiContent, "licence", "nr")
                    Dim bFound As Boolean = False
                    For i As Integer = 0 To mLUI_Anzahl - 1
                        If mLUI(i).LANLAVIKBen = luiCust And mLUI(i).LANLAVIKLiz = luiLicn Then
                            bFound = True
                            Exit For
                        End If
                    Next
                    If Not bFound Then
                        mLUI_Anzahl += 1
                        ReDim Preserve mLUI(mLUI_Anzahl - 1)
                        With mLUI(mLUI_Anzahl - 1)
                            .LANLAVIKBen = luiCust
                            .LANLAVIKLiz = luiLicn
                            .LUI = luiContent
                            ' The signature file is expected beside the LUI file, named by
                            ' lowercasing the file name and replacing "lui" with "sig"; if it
                            ' cannot be read, SIG stays Nothing because the reader returns Nothing
                            ' on failure.
                            Dim sigFile As String = fileName.ToLower.Replace("lui", "sig")
                            Dim sigPath As String = Path.Combine(luiDir, sigFile)
                            .SIG = p_Lizenzdatei_cl1_lesen(sigPath)
                        End With
                    End If
                End If
            Next

            Return True

        Catch UnhandledE As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Decodes a .cl1 file into text by restoring the first four bytes to the ZIP local-file header
    ''' signature, undoing a byte shift on the rest, and reading the entry "file.file" of the
    ''' resulting archive. Any failure returns Nothing, including a missing file, a file shorter
    ''' than four bytes, or an archive without that entry.
    ''' </summary>
    Private Function p_Lizenzdatei_cl1_lesen(ByVal Datei As String) As String

        Try
            Dim arrLizenz() As Byte = File.ReadAllBytes(Datei)

            'Korruption der Anfangsbytes korrigieren
            arrLizenz(0) = 80 'P
            arrLizenz(1) = 75 'K
            arrLizenz(2) = 3
            arrLizenz(3) = 4

            'Chiffrierung aufheben
            For i As Integer = 4 To arrLizenz.Length - 1
                ' Every byte after the header is shifted down by 123 with wraparound; e.g. 10
                ' becomes 143 and 200 becomes 77.
                Dim korrekturzahl As Integer = arrLizenz(i) - 123
                If korrekturzahl < 0 Then korrekturzahl += 256
                arrLizenz(i) = korrekturzahl
            Next

            Using streamLizenz As MemoryStream = New MemoryStream(arrLizenz)
                Using zipComp As ZipArchive = New ZipArchive(streamLizenz, ZipArchiveMode.Read)
                    Dim zipEntry As ZipArchiveEntry = zipComp.GetEntry("file.file")

                    Using zipEntryReader As StreamReader = New StreamReader(zipEntry.Open())
                        Return zipEntryReader.ReadToEnd
                    End Using
                End Using
            End Using

        Catch UnhandledE As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads one attribute value from the first opening tag of an element by plain text search, not
    ''' XML parsing. For Element "customer" and Attribute "nr" it finds "&lt;customer ", skips those
    ''' 10 characters, takes the text up to the next "&gt;", finds nr=" inside it, skips 4
    ''' characters and returns the text before the closing quote. Returns Nothing when any step
    ''' fails or the value is empty; Content must not be Nothing.
    ''' </summary>
    Private Function p_cl1_Attribute(ByVal Content As String, ByVal Element As String, ByVal Attribute As String) As String

        Dim posElement As Integer = Content.IndexOf("<" & Element & " ", StringComparison.CurrentCultureIgnoreCase)
        If posElement >= 0 Then
            posElement += 1 + Element.Length + 1
            Dim posEndBracket As Integer = Content.IndexOf(">", posElement)
            If posEndBracket > posElement Then
                Dim ElementText As String = Content.Substring(posElement, posEndBracket - posElement)
                Dim posAttribute As Integer = ElementText.IndexOf(Attribute & "=""", StringComparison.CurrentCultureIgnoreCase)
                If posAttribute >= 0 Then
                    posAttribute += Attribute.Length + 2
                    Dim posEndApostroph As Integer = ElementText.IndexOf("""", posAttribute)
                    If posEndApostroph > posAttribute Then
                        Return ElementText.Substring(posAttribute, posEndApostroph - posAttribute)
                    End If
                End If
            End If
        End If

        Return Nothing

    End Function

    '-------------------------------------------------------------------------------- _PRD

    Private Function p_PRDLizenz(ByRef customer As String, ByRef license As String) As Boolean

        ' Returns the customer and licence numbers of the first licence row matching the current
        ' chapter, year and language; no other column, such as the licence dates or the access
        ' flags, takes part in the match.
        For i As Integer = 0 To mLizenzen_Anzahl - 1
            With mLizenzen(i)
                If .KapNr = mNPKKapitel Then
                    If .Version = mVersionsjahr Then
                        If .Sprache = mSprachcode Then
                            customer = .LANLAVIKBen
                            license = .LANLAVIKLiz
                            Return True
                        End If
                    End If
                End If
            End With
        Next

        Return False

    End Function

    ''' <summary>
    ''' Uses the same three-field match as p_PRDLizenz but returns the row's Stand, or 0 when no row
    ''' matches.
    ''' </summary>
    Private Function p_NPKKapitelStand(ByVal Versionsjahr As Integer, ByVal Sprachcode As String, ByVal Kapitelnummer As Integer) As Integer

        For i As Integer = 0 To mLizenzen_Anzahl - 1
            With mLizenzen(i)
                If .KapNr = Kapitelnummer Then
                    If .Version = Versionsjahr Then
                        If .Sprache = Sprachcode Then
                            Return .Stand
                        End If
                    End If
                End If
            End With
        Next

        Return 0

    End Function

    ''' <summary>
    ''' Works in two passes: it first builds an NPKFile for each .cc2 file, then copies each entry
    ''' into the module-level chapter fields and calls p_Aktualisieren_Kapitel. Afterwards those
    ''' fields hold the last chapter processed. Returns 0 in every case, including no files and
    ''' exceptions.
    ''' </summary>
    Private Function p_Aktualisieren_AlleKapitel() As Integer

        Try
            ' Chapters come from the .cc2 file names, for example "LANLAVIK20de_ws241" gives year 2020,
            ' language "de" and chapter 241.
            Dim CC2File() As String = Directory.GetFiles(mLANLAVIKPfad, "LANLAVIK*_ws*.cc2")
            If CC2File.Length = 0 Then Return 0

            Dim ubound As Integer = CC2File.Length - 1
            Dim NPKFiles(ubound) As NPKFile

            For i As Integer = 0 To ubound
                Dim onlydat As String = Path.GetFileNameWithoutExtension(CC2File(i))
                With NPKFiles(i)
                    ' The two-digit year is offset from 2000. A name shorter than 18 characters or
                    ' with non-numeric digits throws in this first pass and ends the run before
                    ' any chapter is updated.
                    .Versionsjahr = 2000 + CInt(onlydat.Substring(8, 2))
                    .Sprachcode = onlydat.Substring(10, 2)
                    .Kapitelnummer = onlydat.Substring(15, 3)
                    .Stand = p_NPKKapitelStand(.Versionsjahr, .Sprachcode, .Kapitelnummer)
                End With
            Next

            For i As Integer = 0 To ubound
                With NPKFiles(i)
                    mVersionsjahr = .Versionsjahr
                    mSprachcode = .Sprachcode
                    mNPKKapitel = .Kapitelnummer
                    mNPKKapitelStand = .Stand
                    p_Aktualisieren_Kapitel()
                End With
            Next

            Return 0

        Catch UnhandledE As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Runs PRD, ECO and REV for the chapter held in the module-level fields and always returns 0,
    ''' ignoring the result codes of the three steps.
    ''' </summary>
    Private Function p_Aktualisieren_Kapitel() As Integer

        'cache hat einen Hack: wenn revision = 0, dann reicht bereits veraltetes Resultat
        Dim sicherung_mNPKKapitelStand As Integer = mNPKKapitelStand
        mNPKKapitelStand = 0
        p_Aktualisieren_Kapitel_PRD()
        mNPKKapitelStand = sicherung_mNPKKapitelStand

        p_Aktualisieren_Kapitel_ECO()
        p_Aktualisieren_Kapitel_REV()

        Return 0

    End Function

    ''' <summary>
    ''' Refreshes the PRD position cache for the current chapter; returns 31 on any exception and 0
    ''' otherwise.
    ''' </summary>
    Private Function p_Aktualisieren_Kapitel_PRD() As Integer

        Try
            Dim pTyp As String = "PRDpos"
            Dim pValidDays As Double = mPRD_ValidDays
            Dim pFileCacheOld As String = Nothing
            Dim pFileDataOld As String = Nothing

            '\---> vorhandenen Positionscache auswerten
            Dim arrCacheFiles() As String = p_CacheDateien(pTyp)
            ' Age is checked only when exactly one matching cache exists; with none or several, a
            ' fresh fetch is made and all of them are replaced.
            If arrCacheFiles.Length = 1 Then
                ' ".cache" is 6 characters, so Length - 25 is the start of the 19-character
                ' "yyyy-MM-dd_HH-mm-ss" stamp written by p_CacheDatei; the time part's dashes
                ' become colons for CDate. With a validity of 7, a cache written at noon is reused
                ' until noon seven days later.
                Dim strDate As String = arrCacheFiles(0).Substring(arrCacheFiles(0).Length - 25, 19)
                strDate = strDate.Substring(0, 10) & " " & strDate.Substring(11).Replace("-"c, ":"c)
                Dim dateDate As DateTime = CDate(strDate)
                Dim dateValid As DateTime = dateDate.AddDays(pValidDays)
                If Now < dateValid Then
                    Return 0 'Positionscache ist noch gültig
                Else
                    pFileCacheOld = arrCacheFiles(0)
                    pFileDataOld = File.ReadAllText(pFileCacheOld)
                End If
            End If

            ' The new name is fixed before the fetch, so its timestamp records the start of this
            ' refresh.
            Dim pFileCache = p_CacheDatei(pTyp)

            '\---> PRD kann abgefragt werden: LANLAVIK-Lizenzen eruieren
            Dim customer As String = Nothing
            Dim license As String = Nothing
            ' Without a matching licence row nothing is fetched and the existing caches stay as
            ' they are.
            If Not p_PRDLizenz(customer, license) Then Return 0 'PRD kann nicht abgerufen werden

            '\---> PRD abrufen
            Dim PRDFullPosList() As npkPosition
            Using crbwsprd As New PrdWebserviceService
                PRDFullPosList = crbwsprd.getPRDRelatedNPKPositionsForChapter(license, customer, mNPKKapitel, mVersionsjahr, mSprachcode)
            End Using

            Dim lngAnzPos As Integer
            If PRDFullPosList IsNot Nothing Then
                lngAnzPos = PRDFullPosList.Length
            Else
                lngAnzPos = 0
            End If

            Dim pDataNew As String = ""
            ' With no positions, including a Nothing result from the service, an empty string is
            ' cached.
            If lngAnzPos > 0 Then
                Dim PosStr(lngAnzPos - 1) As String
                For i As Integer = 0 To lngAnzPos - 1
                    ' Each position is coded as main position times 1000 plus sub position; e.g.
                    ' main 12 and sub 345 give 12345, and the cache holds these numbers joined
                    ' with ";".
                    Dim lngPos As Integer = (CInt(PRDFullPosList(i).mainPos) * 1000) + CInt(PRDFullPosList(i).subPos)
                    PosStr(i) = lngPos
                Next
                pDataNew = Join(PosStr, ";")
            End If

            ' Unchanged content is kept by renaming the old file to the new timestamped name,
            ' which restarts its validity without rewriting the data; RenameFile expects a bare
            ' file name, hence GetFileName.
            If pFileDataOld IsNot Nothing AndAlso pDataNew = pFileDataOld Then
                My.Computer.FileSystem.RenameFile(pFileCacheOld, Path.GetFileName(pFileCache))
                Return 0
            End If

            '\---> vorhandene Caches löschen
            For i As Integer = 0 To arrCacheFiles.Length - 1
                ' Deletion happens only after a successful fetch, so an exception from the web
                ' service returns 31 with the old caches intact.
                File.Delete(arrCacheFiles(i))
            Next

            '\---> Cache speichern
            File.WriteAllText(pFileCache, pDataNew)
            Return 0

        Catch UnhandledE As Exception
            Return 31
        End Try

    End Function

    ''' <summary>
    ''' Lists the existing caches for the type and the current chapter fields. The wildcard stands
    ''' for the timestamp, so a cache of any age matches, e.g. "ctx_ECOpos_2020_de_241_3_*.cache".
    ''' </summary>
    Private Function p_CacheDateien(ByVal Typ As String) As String()

        Dim filter As String = String.Format("ctx_{0}_{1}_{2}_{3}_{4}_*.cache",
                                             Typ, mVersionsjahr, mSprachcode, mNPKKapitel, mNPKKapitelStand)

        Return Directory.GetFiles(mCTXPfad, filter)

    End Function

    ''' <summary>
    ''' Builds the path for a new cache from the same fields plus the current time to the second, so
    ''' two calls within one second give the same name.
    ''' </summary>
    Private Function p_CacheDatei(ByVal Typ As String) As String

        Dim timeExec As String = Now.ToString("yyyy-MM-dd_HH-mm-ss")
        Dim fileName As String = String.Format("ctx_{0}_{1}_{2}_{3}_{4}_{5}.cache",
                                               Typ, mVersionsjahr, mSprachcode, mNPKKapitel, mNPKKapitelStand, timeExec)

        p_CacheDatei = Path.Combine(mCTXPfad, fileName)

    End Function

    '-------------------------------------------------------------------------------- _ECO

    Private Function p_Aktualisieren_Kapitel_ECO() As Integer

        ' The type is set before delegating because the shared routine reads it only from the
        ' module field.
        mECO_REV_Typ = ECO_REV_Typ.ECO
        Return p_Aktualisieren_Kapitel_ECO_REV()

    End Function

    ''' <summary>
    ''' Shared ECO/REV refresh with the same cache rules as PRD. Its data comes from the JSON
    ''' context service after a login with the chapter's LUI and signature. Every early exit before
    ''' the deletion step leaves the existing caches untouched.
    ''' </summary>
    Private Function p_Aktualisieren_Kapitel_ECO_REV() As Integer

        Try
            Dim pTyp As String
            Dim pValidDays As Double
            ' The type picks the cache prefix, the validity period from v=, and the path segment
            ' that p_GetPayLoad reads later.
            If mECO_REV_Typ = modMain.ECO_REV_Typ.ECO Then
                pTyp = "ECOpos"
                mECO_ContextType = "eco"
                pValidDays = mECO_ValidDays
            Else
                pTyp = "REVpos"
                mECO_ContextType = "revision"
                pValidDays = mREV_ValidDays
            End If
            Dim pFileCacheOld As String = Nothing
            Dim pFileDataOld As String = Nothing

            '\---> vorhandenen Positionscache auswerten
            Dim arrCacheFiles() As String = p_CacheDateien(pTyp)
            If arrCacheFiles.Length = 1 Then
                ' The stamp is extracted the same way as in the PRD refresh: the 19 characters
                ' just before ".cache".
                Dim strDate As String = arrCacheFiles(0).Substring(arrCacheFiles(0).Length - 25, 19)
                strDate = strDate.Substring(0, 10) & " " & strDate.Substring(11).Replace("-"c, ":"c)
                Dim dateDate As Date = CDate(strDate)
                Dim dateValid As DateTime = dateDate.AddDays(pValidDays)
                If Now < dateValid Then
                    Return 0 'Positionscache ist noch gültig
                Else
                    pFileCacheOld = arrCacheFiles(0)
                    pFileDataOld = File.ReadAllText(pFileCacheOld)
                End If
            End If

            Dim pFileCache = p_CacheDatei(pTyp)

            '\---> ECO kann abgefragt werden: LANLAVIK-Lizenzen eruieren
            Dim LUI As String = Nothing
            Dim SIG As String = Nothing
            ' A login is made on every call, so in all-chapters mode each chapter opens one
            ' session for ECO and another for REV.
            If Not p_ECOLizenz(LUI, SIG) Then Return 0 'ECO kann nicht abgerufen werden

            '\---> Session eröffnen
            If Not p_ECOAnmeldung(LUI, SIG) Then Return 0 'ECO kann nicht abgerufen werden

            '\---> ECO abrufen
            Dim Json As clsJSONParse = New clsJSONParse()
            ' Zeros for position and variable request the whole chapter, using the real revision
            ' restored by p_Aktualisieren_Kapitel.
            Dim strPayload As String = p_GetPayLoad(mNPKKapitel, mSprachcode, mVersionsjahr, mNPKKapitelStand, 0, 0, "contextDataPositionsForChapter", Json)

            '\---> Resultate verarbeiten
            Dim strPosList As String
            ' Nothing here covers both a missing session and an error retcode from the service;
            ' either leaves the caches as they are.
            If strPayload Is Nothing Then
                Return 0 'ECO kann nicht abgerufen werden
            Else
                '\---> Positionstyp ECO-REF auswerten
                Dim strKeys() As String = Nothing
                Dim strVals() As String = Nothing
                ' ParseObject must return 1 for the payload, and the payload must hold an array
                ' under "positions"; otherwise nothing is written.
                If Json.ParseObject(strPayload, strKeys, strVals) <> 1 Then Return 0 'ungültiges NPK-Kapitel...?!
                Dim strPosListJson As String = Json.ValueFromItem("positions", strKeys, strVals)
                If Not Json.JsonStringIsArray(strPosListJson) Then Return 0 'ungültige Json-Kodierung

                '\---> Attribute von Positionen in ein einzeiliges Delta-Format auflösen
                Dim strPosArr() As String = Nothing
                Dim posArrCount As Integer = Json.ParseArray(strPosListJson, strPosArr)
                If posArrCount = 0 Then
                    strPosList = "" 'Kapitel ohne Inhalt oder ausgeblendeter Inhalt
                Else
                    Dim strPosDeltaSet(posArrCount - 1) As String
                    For i As Integer = 0 To posArrCount - 1
                        Json.ParseObject(strPosArr(i), strKeys, strVals)
                        ' These values are converted implicitly to Integer, so a non-numeric field
                        ' throws, and the catch returns 31 before any cache is touched.
                        Dim npkHPos As Integer = Json.ValueFromItem("npkHPosition", strKeys, strVals)
                        Dim npkUPos As Integer = Json.ValueFromItem("npkUPosition", strKeys, strVals)
                        Dim npkVariable As Integer = Json.ValueFromItem("npkVariable", strKeys, strVals)
                        Dim mark As String = Json.ValueFromItem("mark", strKeys, strVals)
                        ' Each position becomes "number,variable,mark" with the number zero-padded
                        ' to six digits. For example, main 12, sub 345 and variable 0 give
                        ' "012345,," followed by the mark, while variable 7 gives "012345,7,"
                        ' followed by the mark; entries are joined with ";".
                        Dim posNr As Integer = (npkHPos * 1000) + npkUPos
                        Dim strPosNr As String = posNr.ToString("d6")
                        Dim strVariable As String = If(npkVariable = 0, Nothing, npkVariable.ToString())
                        strPosDeltaSet(i) = strPosNr & "," & strVariable & "," & mark
                    Next
                    strPosList = Join(strPosDeltaSet, ";")
                End If

            End If

            '\---> keine Änderung?
            If pFileDataOld IsNot Nothing AndAlso strPosList = pFileDataOld Then
                ' As with PRD, identical content only renames the old file, which restarts its
                ' validity.
                My.Computer.FileSystem.RenameFile(pFileCacheOld, Path.GetFileName(pFileCache))
                Return 0
            End If

            '\---> Resultat schreiben: vorhandene Caches löschen und neuer neuen speichern
            For i As Integer = 0 To arrCacheFiles.Length - 1
                File.Delete(arrCacheFiles(i))
            Next
            File.WriteAllText(pFileCache, strPosList)

            '\---> fertig
            Return 0

        Catch UnhandledE As Exception
            Return 31
        End Try

    End Function

    ''' <summary>
    ''' ECO and REV need the same licence row as PRD; its customer and licence numbers then select
    ''' the LUI/signature pair loaded from the LUI files. Returns False when either lookup fails,
    ''' leaving lui and sig unchanged.
    ''' </summary>
    Private Function p_ECOLizenz(ByRef lui As String, ByRef sig As String) As Boolean

        Dim customer As String = Nothing
        Dim license As String = Nothing
        If Not p_PRDLizenz(customer, license) Then 'ECO kann nicht abgerufen werden,
            Return False 'denn es gelten dieselben Voraussetzungen wie für PRD.
        End If

        '\---> LUI/SIG für Kunde/Lizenz suchen
        For i As Integer = 0 To mLUI_Anzahl - 1
            With mLUI(i)
                If .LANLAVIKBen = customer Then
                    If .LANLAVIKLiz = license Then
                        lui = .LUI
                        sig = .SIG
                        Return True
                    End If
                End If
            End With
        Next

        'Kein LUI vorhanden
        Return False

    End Function

    Private Function p_JsonStringNormalize(ByRef JsonString As String) As String

        Try
            Dim sbJson As StringBuilder = New StringBuilder(CInt(JsonString.Length * 1.2))    'extra buffer for potential escape characters

            For Each chr As Char In JsonString.ToCharArray()
                If chr = ChrW(34) Then
                    sbJson.Append("\""")
                ElseIf chr = ChrW(92) Then
                    sbJson.Append("\\")
                ElseIf Char.IsControl(chr) Then
                    Select Case chr
                        Case ControlChars.Back
                            sbJson.Append("\b")

                        Case ControlChars.FormFeed
                            sbJson.Append("\f")

                        Case ControlChars.Lf
                            sbJson.Append("\n")

                        Case ControlChars.Cr
                            sbJson.Append("\r")

                        Case ControlChars.Tab
                            sbJson.Append("\t")

                        Case Else
                            sbJson.Append("\u" & AscW(chr).ToString("x4"))

                    End Select
                Else
                    sbJson.Append(chr)
                End If
            Next

            Return sbJson.ToString()

        Catch UnhandledE As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Posts {"lui":...,"signature":...} as UTF-8 JSON to authWithLUI and stores the token found at
    ''' payload.sessiontoken. Returns False on an empty reply, a nonzero retcode (its error text
    ''' goes to mECO_Errortext) or a missing token. Network errors are not caught here; they reach
    ''' the caller's catch, which returns 31.
    ''' </summary>
    Private Function p_ECOAnmeldung(ByVal CRBlui As String, ByVal CRBsig As String) As Boolean

        '\---> Öffnen: consuming
        mECO_SessionID = Nothing

        ' The session token was cleared just before, so a failed login leaves no earlier token for
        ' p_GetPayLoad to use.
        Dim luiMatrix As String = p_JsonStringNormalize(CRBlui)
        Dim signMatrix As String = p_JsonStringNormalize(CRBsig)
        Dim jsonRequest As String = "{" & String.Format("""{0}"":""{1}"",""{2}"":""{3}""", "lui", luiMatrix,
                                                        "signature", signMatrix) & "}"

        Dim requestContent As Byte() = Encoding.UTF8.GetBytes(jsonRequest)

        ' Relative names are resolved by standard URI rules, so "authWithLUI" is appended only
        ' when the configured base address ends with a slash; mECO_BaseURI is kept for
        ' p_GetPayLoad.
        mECO_BaseURI = New Uri(mECO_BaseAddress)
        Dim sessionAddr As Uri = New Uri(mECO_BaseURI, "authWithLUI")
        Dim sessionInquiry As Net.WebRequest = System.Net.WebRequest.Create(sessionAddr.AbsoluteUri)
        sessionInquiry.Method = "POST"
        sessionInquiry.ContentType = "application/json;charset=utf-8"
        ' ContentLength is the byte count of the UTF-8 body, not the string length, and must be
        ' set before the request stream is opened.
        sessionInquiry.ContentLength = requestContent.Length

        Dim resp As String
        Using Stream As Stream = sessionInquiry.GetRequestStream()
            Stream.Write(requestContent, 0, requestContent.Length)
            Stream.Close()
        End Using

        Using Response As WebResponse = sessionInquiry.GetResponse()
            Using Stream As Stream = Response.GetResponseStream()
                Using ContentReader As StreamReader = New StreamReader(Stream, Encoding.UTF8)
                    resp = ContentReader.ReadToEnd()
                End Using

                Stream.Close()
            End Using

            Response.Close()
        End Using

        Dim Json As clsJSONParse = New clsJSONParse()
        Dim jsonPayLoad As String = Json.Initialize(resp)

        If String.IsNullOrEmpty(jsonPayLoad) Then Return False

        '\---> Response verarbeiten
        Dim keys() As String = Nothing
        Dim vals() As String = Nothing
        Dim ret As Integer = Json.ParseObject(jsonPayLoad, keys, vals)
        If ret = 0 Then Return False
        Dim retCode As Integer = Json.ValueFromItem("retcode", keys, vals)
        ' Any nonzero retcode counts as failure.
        If retCode Then
            mECO_Errortext = Json.ValueFromItem("error", keys, vals)
            Return False
        End If

        Dim payload As String = Json.ValueFromItem("payload", keys, vals)
        ' The payload is itself an object and is parsed into the same key and value arrays,
        ' replacing the outer ones.
        Json.ParseObject(payload, keys, vals)
        Dim token As String = Json.ValueFromItem("sessiontoken", keys, vals)
        If String.IsNullOrEmpty(token) Then Return False

        'Sessiontoken speichern
        mECO_SessionID = token

        Return True

    End Function

    'Holt das angegebenen Content und zerlegt die Json-Daten
    Private Function p_GetPayLoad(ByVal chapter As Integer, ByVal language As String, ByVal version As Integer, ByVal revision As Integer, ByVal PosNr As Integer, ByVal VarNr As Integer, ByVal Funktion As String, ByRef Json As clsJSONParse) As String

        ' Builds the path
        ' "<context>/<function>/chapters/<c>/languages/<l>/versions/<v>/revisions/<r>", narrowed
        ' further by position and variable, and appends the session token as query string. It
        ' returns the "payload" value, or Nothing when there is no session, the reply is empty or
        ' unparsable, retcode is nonzero, or any exception occurs.
        Try
            If String.IsNullOrEmpty(mECO_SessionID) Then Return Nothing

            Dim jsonRequest As String = String.Format(mECO_ContextType & "/" & Funktion & "/chapters/{0}/languages/{1}/versions/{2}/revisions/{3}", chapter.ToString(), language, version.ToString(), revision.ToString())
            If PosNr > 0 Then
                ' PosNr uses the main*1000+sub coding: 12345 adds /npkHPositions/012 and
                ' /npkUPositions/345, and VarNr 7 then adds /npkVariables/07. A level is added
                ' only when the level above it is present.
                jsonRequest &= String.Format("/npkHPositions/{0}", (PosNr \ 1000).ToString("D3"))
                If PosNr Mod 1000 > 0 Then
                    jsonRequest &= String.Format("/npkUPositions/{0}", (PosNr Mod 1000).ToString("D3"))
                    If VarNr > 0 Then
                        jsonRequest &= String.Format("/npkVariables/{0}", VarNr.ToString("D2"))
                    End If
                End If
            End If
            jsonRequest &= "?sessiontoken=" & mECO_SessionID

            '\---> normaler Funktions-Request
            Dim jsonResponse As String = p_GetResponse(New Uri(mECO_BaseURI, jsonRequest))
            Dim jsonPayload As String = Json.Initialize(jsonResponse)
            If String.IsNullOrEmpty(jsonPayload) Then Return Nothing

            '\---> Response standardisiert behandeln
            Dim keys() As String = Nothing
            Dim vals() As String = Nothing
            If Json.ParseObject(jsonPayload, keys, vals) = 0 Then Return Nothing
            Dim retCode As Integer = Json.ValueFromItem("retcode", keys, vals)
            If retCode Then
                mECO_Errortext = Json.ValueFromItem("error", keys, vals)
                Return Nothing
            End If

            Return Json.ValueFromItem("payload", keys, vals)

        Catch UnhandledE As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Performs a plain GET and reads the reply as UTF-8 text; any failure returns Nothing,
    ''' including an HTTP error status that makes GetResponse throw.
    ''' </summary>
    Private Function p_GetResponse(ByVal uri As Uri) As String

        Try
            Dim jsonResponse As String
            Using apiResponse As WebResponse = WebRequest.Create(uri.AbsoluteUri).GetResponse()
                Using apiResponseStream As Stream = apiResponse.GetResponseStream()
                    Using readApiResponseStream As StreamReader = New StreamReader(apiResponseStream, Text.Encoding.UTF8)
                        jsonResponse = readApiResponseStream.ReadToEnd()
                    End Using
                    apiResponseStream.Close()
                End Using
                apiResponse.Close()
            End Using
            Return jsonResponse

        Catch UnhandledE As Exception
            Return Nothing
        End Try

    End Function

    '-------------------------------------------------------------------------------- _REV

    Private Function p_Aktualisieren_Kapitel_REV() As Integer

        ' Delegates like the ECO wrapper, but REV selects the "revision" context and the REV
        ' validity period.
        mECO_REV_Typ = ECO_REV_Typ.REV
        Return p_Aktualisieren_Kapitel_ECO_REV()

    End Function

End Module
