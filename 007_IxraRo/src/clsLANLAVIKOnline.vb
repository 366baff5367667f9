Imports System.Math

Imports IxraRo.clsNPKK.DokNPK.E_Body.E_WS.E_WS.E_WS.Positionen.E_Cbb
Imports IxraRo.clsNPKK.DokNPK.E_Body.E_WS.E_WS.Positionen.E_Cbb
Imports IxraRo.clsNPKK.DokNPK.E_Body.E_WS.E_WS
Imports IxraRo.clsNPKK.DokNPK.E_Body.E_WS
Imports IxraRo.clsNPKK.DokNPK
Imports System.Net
Imports System.IO
Imports System.IO.Compression

Public Class clsLANLAVIKOnline
    ''' <summary>
    ''' Licence-service proxy. It is Nothing between calls, because each licensing method creates it
    ''' at the start and sets it back to Nothing in its Finally block, whatever the outcome.
    ''' </summary>
    Private mLANLAVIKLicence As ch.crbonline.connect.LicenceService17
    ''' <summary>
    ''' Partner-service proxy, created once in the constructor and used by every download and by
    ''' Connect and Disconnect. Create_NPKLizenzierung also reads this private field on other
    ''' instances of the class, which Visual Basic allows within the same class.
    ''' </summary>
    Private mLANLAVIKOnline As ch.crbonline.crbpartner.PartnerService17
    ''' <summary>
    ''' Loads and saves the licence files (.cl1) as strings; used by Connect,
    ''' Create_NPKLizenzierung, Customer_Register and the workstation methods.
    ''' </summary>
    Private mLANLAVIKFileLicence As New clsLANLAVIKFileLicence
    ''' <summary>
    ''' Used only in dialogue mode, where it writes the .cc1.bin files; production output goes
    ''' through p_CC2File_Save instead.
    ''' </summary>
    Private mLANLAVIKFileCatalogue As New clsLANLAVIKFileCatalogue
    ''' <summary>
    ''' Chapter builder, replaced by each Download_NPKKapitel call;
    ''' p_Download_NPKKapitel_Blickfangzeichnungen reads the positions of whatever chapter was
    ''' loaded last.
    ''' </summary>
    Private npkk As clsNPKK
    ''' <summary>
    ''' Directory builder, replaced by each Download_NPKKapitelVerzeichnis call and read later by
    ''' Liste_NPKKapitel_in_Verzeichnis; it stays Nothing until the first directory download on this
    ''' instance.
    ''' </summary>
    Private npkkv As clsNPKKV
    Private bkp As clsBKP
    ''' <summary>
    ''' Shared by Download_EKG and Download_eBKP, so whichever of them ran last owns its content.
    ''' </summary>
    Private ekg As clsEKG
    Private Const mFormat_Datum As String = "yyyy-MM-dd"
    ''' <summary>
    ''' Checked by the constructor and by every licence method before they switch
    ''' UseDefaultCredentials on for a proxy.
    ''' </summary>
    Private mUseDefaultCredentials As Boolean = False

    ''' <summary>
    ''' The cookie container keeps cookies that the service sets, such as the session from the login
    ''' in Connect, and sends them with later calls made through the same instance.
    ''' </summary>
    Public Sub New()
        mLANLAVIKOnline = New ch.crbonline.crbpartner.PartnerService17
        mLANLAVIKOnline.CookieContainer = New Net.CookieContainer
        mLANLAVIKOnline.Timeout = 3000000           '3000 sec. --> 50 min.
        mUseDefaultCredentials = False
        If mUseDefaultCredentials Then mLANLAVIKOnline.UseDefaultCredentials = True
    End Sub

    ' Properties -------------------------------------------------------------------
    ' ------------------------------------------------------------------------------
    Public Property WorkstationID As String
    ''' <summary>
    ''' Folder used by SubscribeWorkstation, UnsubscribeWorkstation and Create_NPKLizenzierung. The
    ''' download methods take a parameter with the same name, which hides this property inside them.
    ''' </summary>
    Public Property LANLAVIKFolder As String
    ''' <summary>
    ''' Holds the CRBlui/CRBsig pairs that Customer_Register writes and Create_NPKLizenzierung
    ''' reads, plus the plain-text copies of the merged licence files.
    ''' </summary>
    Public Property TempFolder As String
    ''' <summary>
    ''' Most failure paths set ErrorTitle and ErrorText together before returning a non-zero code.
    ''' Nothing clears them on success, so after a successful call they may still hold an older
    ''' message.
    ''' </summary>
    Public Property ErrorTitle As String
    Public Property ErrorText As String
    ''' <summary>
    ''' Bytes of the last Download_NPKInfo call; Nothing after a download the service did not
    ''' answer.
    ''' </summary>
    Public Property InfoPDF As Byte()
    ''' <summary>
    ''' Tab-separated text from the last version query (Download_NPKVersionen,
    ''' Download_KapitelVersionen or Download_GLDVersionen), one line per entry.
    ''' </summary>
    Public Property InfoTXT As String

    ' ------------------------------------------------------------------------------
    ' --- NPK
    ' ------------------------------------------------------------------------------

    ' NPK-Kapitelverzeichnis -------------------------------------------------------
    ' ------------------------------------------------------------------------------
    Default Public ReadOnly Property NPKKapitelVerzeichnis_DateiPfad(Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String) As String
        Get
            ' As the Default property it can be used as an index on the instance, obj("de", 2017,
            ' folder), and yields the .cc2 path that Download_NPKKapitelVerzeichnis writes in
            ' production.
            Return Download_NPKKapitelVerzeichnis_Datei2(Sprache, Versionsjahr, LANLAVIKFolder)
        End Get
    End Property
    ''' <summary>
    ''' Dialogue-mode name. It is only used with a "(xml)" prefix and ".xml" suffix, or inside a CC1
    ''' subfolder with ".bin" appended.
    ''' </summary>
    Private ReadOnly Property Download_NPKKapitelVerzeichnis_Datei(Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String) As String
        Get
            Dim wsFilen As String
            ' Builds the name from a two-digit year and the lower-cased language: 2017 and "DE"
            ' give "LANLAVIK17de_csd.cc1". The .cc1 name is only used in dialogue mode.
            wsFilen = "LANLAVIK" & (Versionsjahr Mod 100).ToString("00") & Sprache.ToLower & "_csd.cc1"
            Return IO.Path.Combine(LANLAVIKFolder, wsFilen)
        End Get
    End Property
    ''' <summary>
    ''' Production name; it differs from the dialogue-mode name only in the .cc2 extension.
    ''' </summary>
    Private ReadOnly Property Download_NPKKapitelVerzeichnis_Datei2(Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String) As String
        Get
            Dim wsFilen As String
            wsFilen = "LANLAVIK" & (Versionsjahr Mod 100).ToString("00") & Sprache.ToLower & "_csd.cc2"
            Return IO.Path.Combine(LANLAVIKFolder, wsFilen)
        End Get
    End Property
    ''' <summary>
    ''' Fetches the chapter directory for one language and year, rebuilds it in a new clsNPKKV
    ''' through the recursive group walk, flattens the XML and saves it. Exceptions thrown by the
    ''' service call or by saving are not caught here and reach the caller.
    ''' </summary>
    Public Function Download_NPKKapitelVerzeichnis(Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String, Optional MitXMLDatei As Boolean = True) As Integer
        ' Return =  0 - donwload korrekt
        ' Return =  1 - technischer Fehler
        ' Return = -1 - inhaltl. Fehler (z.B. unerlaubte Sprache)
        Dim myErrorTitle As String = "Fehler Download NPK-Kapitelverzeichnis"
        Dim LANLAVIKOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
        Dim webServiceResult As ch.crbonline.crbpartner.NPKGliederungStructure
        Dim wsXmlString As String
        Dim LANLAVIKOnlineFolder, LANLAVIKOnlineFile As String

        ' Matching is case-sensitive, so "DE" is rejected with -1, even though the file names use
        ' the lower-case form of Sprache.
        Select Case Sprache
            Case "de" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Case "fr" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
            Case "it" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
            Case "en" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.English
            Case Else
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültige Sprache ({0})", Sprache)
                Return -1
        End Select

        ' The accepted range spans exactly 100 years, so every accepted year gives a different
        ' two-digit suffix (89 to 99, then 00 to 88) in the file names, which are built from
        ' Versionsjahr Mod 100.
        If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
            ErrorTitle = myErrorTitle
            ErrorText = String.Format("Ungültiges Versionsjahr ({0})", Versionsjahr)
            Return -1
        End If
        ' A Nothing reply counts as a technical error and returns 1, while an exception from the
        ' proxy passes straight to the caller.
        webServiceResult = mLANLAVIKOnline.downloadNPKGliederung(LANLAVIKOnlineLanguage, Versionsjahr)
        If webServiceResult Is Nothing Then
            ErrorTitle = myErrorTitle
            ErrorText = "Problem beim Download."
            Return 1
        End If

        ' A new builder replaces the previous directory, so the instance only ever holds the
        ' latest directory.
        npkkv = New clsNPKKV
        npkkv.Setze_Verzeichnis(webServiceResult.title, Sprache.ToLower, webServiceResult.version, webServiceResult.releaseYear)

        ' Top-level nodes of any other type are skipped; in dialogue mode the debugger halts on
        ' them first.
        For Each subNode In webServiceResult.subNodes
            If TypeOf subNode Is ch.crbonline.crbpartner.NPKGliederung Then
                p_Download_NPKKapitelverzeichnis_X00(subNode)
            Else
                If My.Application.ProgramWithDialogue Then Debugger.Break()
            End If
        Next
        ' p_XMLFilestringNotStructured removes each CR-LF together with the spaces after it, so
        ' the stored text has no indentation between elements.
        wsXmlString = npkkv.Dok_as_String
        wsXmlString = p_XMLFilestringNotStructured(wsXmlString)

        ' Production writes only the zipped .cc2. Dialogue mode writes an optional plain copy,
        ' e.g. "(xml)LANLAVIK17de_csd.cc1.xml" in LANLAVIKFolder, and a .cc1.bin file in the CC1
        ' subfolder.
        If Not (My.Application.ProgramWithDialogue) Then
            Dim downloadFilePath As String = NPKKapitelVerzeichnis_DateiPfad(Sprache, Versionsjahr, LANLAVIKFolder)
            p_CC2File_Save(downloadFilePath, wsXmlString)
        Else
            If MitXMLDatei Then
                Dim wsFilen As String = Path.GetFileName(Download_NPKKapitelVerzeichnis_Datei(Sprache, Versionsjahr, LANLAVIKFolder))
                System.IO.File.WriteAllText(IO.Path.Combine(LANLAVIKFolder, "(xml)" & wsFilen & ".xml"), wsXmlString)
            Else
                '*** No File ***
            End If

            ' --- CC1
            LANLAVIKOnlineFolder = IO.Path.Combine(LANLAVIKFolder, "CC1")
            LANLAVIKOnlineFile = Download_NPKKapitelVerzeichnis_Datei(Sprache, Versionsjahr, LANLAVIKOnlineFolder)
            LANLAVIKOnlineFile = LANLAVIKOnlineFile & ".bin"
            mLANLAVIKFileCatalogue.LANLAVIKFileCat_Save(LANLAVIKOnlineFile, wsXmlString)
        End If

        Return 0
    End Function
    ''' <summary>
    ''' Recursive walk below one group. It writes the group, then treats each child whose number
    ''' ends in 0 as a subgroup and every other child as a chapter. E.g. child 240 recurses (240 Mod
    ''' 10 = 0), while child 241 is written as a chapter with its release year.
    ''' </summary>
    Private Sub p_Download_NPKKapitelverzeichnis_X00(x As ch.crbonline.crbpartner.NPKGliederung)
        npkkv.Setze_Gliederung(CInt(x.number), x.title)
        For Each subNode In x.subNodes
            If TypeOf subNode Is ch.crbonline.crbpartner.NPKGliederung Then
                If CInt(subNode.number) Mod 10 = 0 Then
                    p_Download_NPKKapitelverzeichnis_X00(subNode)
                Else
                    npkkv.Setze_Kapitel(CInt(subNode.number), subNode.title, subNode.releaseYear)
                End If
            Else
                If My.Application.ProgramWithDialogue Then Debugger.Break()
            End If
        Next

    End Sub
    ''' <summary>
    ''' Returns the numbers from 100 to 799 in directory order, the same range that
    ''' Download_NPKKapitel accepts. It needs an earlier Download_NPKKapitelVerzeichnis on this
    ''' instance; before that npkkv is Nothing and reading the property throws.
    ''' </summary>
    Public ReadOnly Property Liste_NPKKapitel_in_Verzeichnis As Integer()
        Get
            Dim kapitelListe As clsNPKKV.DokNPKKV.E_Body.E_WS = npkkv.Dok.Body.KapitelListe
            ' The array is sized for every entry and trimmed once the loop has counted the
            ' matches.
            Dim liste(kapitelListe.Kapitel.Length - 1) As Integer
            Dim anzahl As Integer = 0
            For i = 0 To kapitelListe.Kapitel.Length - 1
                Dim nummer As Integer = CInt(kapitelListe.Kapitel(i).Nummer)
                If nummer >= 100 And nummer <= 799 Then
                    liste(anzahl) = nummer
                    anzahl += 1
                End If
            Next
            ' With no match anzahl stays 0, and ReDim to an upper bound of -1 gives an empty array
            ' rather than Nothing.
            ReDim Preserve liste(anzahl - 1)
            Return liste
        End Get
    End Property

    ' NPK-Kapitel ------------------------------------------------------------------
    ' ------------------------------------------------------------------------------
    Public ReadOnly Property NPKKapitel_DateiPfad(Kapitelnummer As Integer, Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String) As String
        Get
            ' Returns the .cc2 path that Download_NPKKapitel writes in production for the same
            ' arguments.
            Return Download_NPKKapitel_Datei2(Kapitelnummer, Sprache, Versionsjahr, LANLAVIKFolder)
        End Get
    End Property
    Private ReadOnly Property Download_NPKKapitel_Datei(Kapitelnummer As Integer, Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String) As String
        Get
            Dim wsFilen As String
            ' The chapter number is zero-padded to three digits: chapter 241, year 2017 and "de"
            ' give "LANLAVIK17de_ws241.cc1". The production path ends in .cc2.
            wsFilen = "LANLAVIK" & (Versionsjahr Mod 100).ToString("00") & Sprache.ToLower & "_ws" & Kapitelnummer.ToString("000") & ".cc1"
            Return IO.Path.Combine(LANLAVIKFolder, wsFilen)
        End Get
    End Property
    Private ReadOnly Property Download_NPKKapitel_Datei2(Kapitelnummer As Integer, Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String) As String
        Get
            Dim wsFilen As String
            wsFilen = "LANLAVIK" & (Versionsjahr Mod 100).ToString("00") & Sprache.ToLower & "_ws" & Kapitelnummer.ToString("000") & ".cc2"
            Return IO.Path.Combine(LANLAVIKFolder, wsFilen)
        End Get
    End Property
    ''' <summary>
    ''' Fetches one chapter and fills a new clsNPKK in this order: chapter header, the first
    ''' application tree, every position in pre-order, and finally the collected price list. The
    ''' result is flattened and saved like the directory. Exceptions from the service or from saving
    ''' are not caught here.
    ''' </summary>
    Public Function Download_NPKKapitel(Kapitelnummer As Integer, Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String, Optional MitXMLDatei As Boolean = True) As Integer
        ' Return =  0 - donwload korrekt
        ' Return =  1 - technischer Fehler
        ' Return = -1 - inhaltl. Fehler (z.B. unerlaubte Sprache)
        Dim myErrorTitle As String = "Fehler Download NPK-Kapitel"
        ' Accepting only 100 to 799 guarantees that the "_ws" part of the file name always has
        ' exactly three digits.
        If Kapitelnummer < 100 Or Kapitelnummer > 799 Then
            ErrorTitle = myErrorTitle
            ErrorText = String.Format("Ungültige Kapitelnummer ({0})", Kapitelnummer)
            Return -1
        Else
            Dim LANLAVIKOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Select Case Sprache
                Case "de" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
                Case "fr" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
                Case "it" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
                Case "en" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.English
                Case Else
                    ErrorTitle = myErrorTitle
                    ErrorText = String.Format("Ungültige Sprache ({0})", Sprache)
                    Return -1
            End Select

            If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültiges Versionsjahr ({0})", Versionsjahr)
                Return -1
            End If
            Dim webServiceResult As ch.crbonline.crbpartner.NPKChapter
            ' The chapter number goes to the service as decimal text, so 241 is sent as "241".
            webServiceResult = mLANLAVIKOnline.downloadNPK(Kapitelnummer.ToString, LANLAVIKOnlineLanguage, Versionsjahr)
            If webServiceResult Is Nothing Then
                ErrorTitle = myErrorTitle
                ErrorText = "Problem beim Download."
                Return 1
            End If

            npkk = New clsNPKK
            npkk.Setze_Kapitel(Kapitelnummer, webServiceResult.title, Sprache, webServiceResult.version, webServiceResult.releaseYear, webServiceResult.stand)

            ' Only the first element of application is used. A Nothing or empty array leaves the
            ' chapter without application texts.
            If (Not webServiceResult.application Is Nothing) Then
                If (webServiceResult.application.Length > 0) Then
                    p_Download_NPKKapitel_NPKApp(webServiceResult.application(0))
                End If
            End If
            ' mPreisliste is a field that p_Download_NPKKapitel_Position_XXX_XXX appends to.
            ' Clearing it before the walk keeps prices of a previous chapter out, and it is stored
            ' in the chapter only once the whole tree has been read.
            mPreisliste.Clear()
            p_Download_NPKKapitel_Position_000_000(webServiceResult)
            npkk.Setze_Kapitel_Preisliste(mPreisliste.ToString)

            Dim wsXmlString As String = npkk.Dok_as_String
            wsXmlString = p_XMLFilestringNotStructured(wsXmlString)

            If Not (My.Application.ProgramWithDialogue) Then

                Dim downloadFilePath As String = NPKKapitel_DateiPfad(Kapitelnummer, Sprache, Versionsjahr, LANLAVIKFolder)
                p_CC2File_Save(downloadFilePath, wsXmlString)
                Return 0

            Else
                If MitXMLDatei Then
                    Dim wsFilen As String = Path.GetFileName(Download_NPKKapitel_Datei(Kapitelnummer, Sprache, Versionsjahr, LANLAVIKFolder))
                    System.IO.File.WriteAllText(IO.Path.Combine(LANLAVIKFolder, "(xml)" & wsFilen & ".xml"), wsXmlString)
                Else
                    '*** No File ***
                End If

                ' --- CC1
                Dim LANLAVIKOnlineFolder = IO.Path.Combine(LANLAVIKFolder, "CC1")
                ' The .bin file goes into a CC1 subfolder, e.g.
                ' "<folder>\CC1\LANLAVIK17de_ws241.cc1.bin".
                Dim LANLAVIKOnlineFile = Download_NPKKapitel_Datei(Kapitelnummer, Sprache, Versionsjahr, LANLAVIKOnlineFolder)
                LANLAVIKOnlineFile = LANLAVIKOnlineFile & ".bin"
                mLANLAVIKFileCatalogue.LANLAVIKFileCat_Save(LANLAVIKOnlineFile, wsXmlString)
            End If
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Recursive. A title node writes its own text and then its children. Any other child writes
    ''' its text without descending, so texts arrive in tree order with parents before children.
    ''' </summary>
    Private Sub p_Download_NPKKapitel_NPKApp(na As ch.crbonline.crbpartner.NPKApplicationTitle)
        npkk.Setze_NPKApplication_Text(CInt(na.number), na.description, na.contractRelevant)
        For Each subNode In na.subNodes
            If TypeOf subNode Is ch.crbonline.crbpartner.NPKApplicationTitle Then
                p_Download_NPKKapitel_NPKApp(subNode)
            Else
                npkk.Setze_NPKApplication_Text(CInt(subNode.number), subNode.description, subNode.contractRelevant)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Entry point of the position walk; only NPKSection nodes are accepted at chapter level. Each
    ''' level calls Setze_Position before visiting its children, so the builder receives positions
    ''' in the order the service lists them.
    ''' </summary>
    Private Sub p_Download_NPKKapitel_Position_000_000(x As ch.crbonline.crbpartner.NPKChapter)
        With x
            For cnt = 0 To .subNodes.Length - 1
                If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKSection Then
                    p_Download_NPKKapitel_Position_X00_000(.subNodes(cnt))
                Else
                    If My.Application.ProgramWithDialogue Then Debugger.Break()
                End If
            Next
        End With
    End Sub
    ''' <summary>
    ''' Section level. Sub-sections, position groups, sub-groups and repeat positions may sit
    ''' directly below a section. A plain position or sub-position there is not written; in dialogue
    ''' mode the debugger halts on it.
    ''' </summary>
    Private Sub p_Download_NPKKapitel_Position_X00_000(x As ch.crbonline.crbpartner.NPKSection)
        With x
            ' The third argument is True when titleReadOnly is 0. The fifth and sixth arguments
            ' are only filled by repeat positions and sub-positions and stay at their defaults
            ' here.
            npkk.Setze_Position(CInt(.number), .title, .titleReadOnly = 0, .description, , , .hint, .publicationCode, .prodNormCode, .drawingID)

            ' subNodes is read without a Nothing check here and at the sub-section, position and
            ' sub-group levels, so the service has to send an empty array for a node without
            ' children.
            For cnt = 0 To .subNodes.Length - 1
                If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKSubSection Then
                    p_Download_NPKKapitel_Position_XX0_000(.subNodes(cnt))
                Else
                    If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKSubPositionGroup Then
                        p_Download_NPKKapitel_Position_XXX_X00(.subNodes(cnt))
                    Else
                        If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKSubPositionSubGroup Then
                            p_Download_NPKKapitel_Position_XXX_XX0(.subNodes(cnt))
                        Else
                            If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKRepeatPosition Then
                                p_Download_NPKKapitel_Position_XXX_WPos(.subNodes(cnt))
                            Else
                                If My.Application.ProgramWithDialogue Then Debugger.Break()
                            End If
                        End If
                    End If
                End If
            Next
        End With
    End Sub
    ''' <summary>
    ''' Sub-section level: accepts positions, position groups, sub-groups and repeat positions below
    ''' it.
    ''' </summary>
    Private Sub p_Download_NPKKapitel_Position_XX0_000(x As ch.crbonline.crbpartner.NPKSubSection)
        With x
            npkk.Setze_Position(CInt(.number), .title, .titleReadOnly = 0, .description, , , .hint, .publicationCode, .prodNormCode, .drawingID)

            For cnt = 0 To .subNodes.Length - 1
                If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKPosition Then
                    p_Download_NPKKapitel_Position_XXX_000(.subNodes(cnt))
                Else
                    If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKSubPositionGroup Then
                        p_Download_NPKKapitel_Position_XXX_X00(.subNodes(cnt))
                    Else
                        If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKSubPositionSubGroup Then
                            p_Download_NPKKapitel_Position_XXX_XX0(.subNodes(cnt))
                        Else
                            If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKRepeatPosition Then
                                p_Download_NPKKapitel_Position_XXX_WPos(.subNodes(cnt))
                            Else
                                If My.Application.ProgramWithDialogue Then Debugger.Break()
                            End If
                        End If
                    End If
                End If
            Next

        End With
    End Sub
    ''' <summary>
    ''' Position level: accepts position groups, sub-groups, sub-positions and repeat positions
    ''' below it.
    ''' </summary>
    Private Sub p_Download_NPKKapitel_Position_XXX_000(x As ch.crbonline.crbpartner.NPKPosition)
        With x
            npkk.Setze_Position(CInt(.number), .title, .titleReadOnly = 0, .description, , , .hint, .publicationCode, .prodNormCode, .drawingID)

            For cnt = 0 To .subNodes.Length - 1
                If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKSubPositionGroup Then
                    p_Download_NPKKapitel_Position_XXX_X00(.subNodes(cnt))
                Else
                    If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKSubPositionSubGroup Then
                        p_Download_NPKKapitel_Position_XXX_XX0(.subNodes(cnt))
                    Else
                        If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKSubposition Then
                            p_Download_NPKKapitel_Position_XXX_XXX(.subNodes(cnt))
                        Else
                            If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKRepeatPosition Then
                                p_Download_NPKKapitel_Position_XXX_WPos(.subNodes(cnt))
                            Else
                                If My.Application.ProgramWithDialogue Then Debugger.Break()
                            End If
                        End If
                    End If
                End If
            Next

        End With
    End Sub
    ''' <summary>
    ''' Group level: writes the group, then its variables, then sub-groups, sub-positions and repeat
    ''' positions. Unlike the levels above, both variables and subNodes may be Nothing here.
    ''' </summary>
    Private Sub p_Download_NPKKapitel_Position_XXX_X00(x As ch.crbonline.crbpartner.NPKSubPositionGroup)
        With x
            npkk.Setze_Position(CInt(.number), .title, .titleReadOnly = 0, .description, , , .hint, .publicationCode, .prodNormCode, .drawingID)
            If Not (.variables Is Nothing) Then
                p_Download_NPKKapitel_Position_XXX_Var(.variables, CInt(.number))
            End If
            If Not (.subNodes Is Nothing) Then
                For cnt = 0 To .subNodes.Length - 1
                    If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKSubPositionSubGroup Then
                        p_Download_NPKKapitel_Position_XXX_XX0(.subNodes(cnt))
                    Else
                        If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKSubposition Then
                            p_Download_NPKKapitel_Position_XXX_XXX(.subNodes(cnt))
                        Else
                            If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKRepeatPosition Then
                                p_Download_NPKKapitel_Position_XXX_WPos(.subNodes(cnt))
                            Else
                                If My.Application.ProgramWithDialogue Then Debugger.Break()
                            End If
                        End If
                    End If
                Next
            End If

        End With
    End Sub
    ''' <summary>
    ''' Sub-group level: writes the sub-group and its variables, then sub-positions and repeat
    ''' positions. variables may be Nothing, but subNodes must be an array.
    ''' </summary>
    Private Sub p_Download_NPKKapitel_Position_XXX_XX0(x As ch.crbonline.crbpartner.NPKSubPositionSubGroup)
        With x
            npkk.Setze_Position(CInt(.number), .title, .titleReadOnly = 0, .description, , , .hint, .publicationCode, .prodNormCode, .drawingID)
            If Not (.variables Is Nothing) Then
                p_Download_NPKKapitel_Position_XXX_Var(.variables, CInt(.number))
            End If
            For cnt = 0 To .subNodes.Length - 1
                If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKSubposition Then
                    p_Download_NPKKapitel_Position_XXX_XXX(.subNodes(cnt))
                Else
                    If TypeOf .subNodes(cnt) Is ch.crbonline.crbpartner.NPKRepeatPosition Then
                        p_Download_NPKKapitel_Position_XXX_WPos(.subNodes(cnt))
                    Else
                        If My.Application.ProgramWithDialogue Then Debugger.Break()
                    End If
                End If
            Next

        End With
    End Sub
    ''' <summary>
    ''' Leaf level. It writes the sub-position with its unit as the sixth argument, adds its prices
    ''' to mPreisliste and then writes its variables. Children are not expected: any that arrive are
    ''' not written and only halt the debugger in dialogue mode.
    ''' </summary>
    Private Sub p_Download_NPKKapitel_Position_XXX_XXX(x As ch.crbonline.crbpartner.NPKSubposition)
        With x
            npkk.Setze_Position(CInt(.number), .title, .titleReadOnly = 0, .description, , .unit, .hint, .publicationCode, .prodNormCode, .drawingID)
            ' --- Preise
            Dim Preis_BruT, Preis_BruF, Preis_Chf As Double
            ' A NaN price counts as 0. It then cannot reach the cents conversion, where CInt would
            ' fail on NaN, and it does not produce an entry on its own.
            Preis_BruT = .price1 : If Double.IsNaN(Preis_BruT) Then Preis_BruT = 0.0
            Preis_BruF = .price2 : If Double.IsNaN(Preis_BruF) Then Preis_BruF = 0.0
            Preis_Chf = .price3 : If Double.IsNaN(Preis_Chf) Then Preis_Chf = 0.0
            ' A sub-position whose three prices are all zero gets no entry in the list.
            If Not (Preis_BruT = 0) Or Not (Preis_BruF = 0) Or Not (Preis_Chf = 0) Then
                If mPreisliste.Length > 0 Then mPreisliste.Append(";")
                ' Entries have the form "number|a|b|c", with prices in hundredths, and are joined
                ' by ";". E.g. position 111 with prices 12.5, NaN and 30 gives "111|1250|0|3000".
                ' CInt rounds halves to even, so a product of exactly 1234.5 becomes 1234.
                mPreisliste.Append(String.Format("{0}|{1}|{2}|{3}", {CInt(.number), CInt(Preis_BruT * 100), CInt(Preis_BruF * 100), CInt(Preis_Chf * 100)}))
            End If
            ' --- Variable
            If Not (.variables Is Nothing) Then
                ' Variables are attached under this sub-position's number.
                ' p_Download_NPKKapitel_Position_XXX_Var uses that number to decide whether
                ' requirement rules are kept.
                p_Download_NPKKapitel_Position_XXX_Var(.variables, CInt(.number))
            End If
            ' --- Positionen
            If Not (.subNodes Is Nothing) Then
                For cnt = 0 To .subNodes.Length - 1
                    If My.Application.ProgramWithDialogue Then Debugger.Break()
                Next
            End If

        End With
    End Sub
    ''' <summary>
    ''' A repeat position only carries its number and a text "until,template" built from the last
    ''' three digits of both values. E.g. untilPosition 241125 and template 241110 give "125,110".
    ''' All other position fields stay at their defaults.
    ''' </summary>
    Private Sub p_Download_NPKKapitel_Position_XXX_WPos(x As ch.crbonline.crbpartner.NPKRepeatPosition)
        With x
            Dim tmp_VBA As String = CStr(CInt(.untilPosition) Mod 1000) & "," & CStr(CInt(.template) Mod 1000)
            npkk.Setze_Position(CInt(.number), , , , tmp_VBA, , , , , )
        End With
    End Sub
    ''' <summary>
    ''' Writes each variable through Setze_Variable. Requirement rules (requiredNodes or
    ''' disallowedNodes) are passed to Setze_VBA only for variables 1 and 2 of position 200. Any
    ''' other variable with such rules is written without them, and in dialogue mode the Stop
    ''' statement halts execution.
    ''' </summary>
    Private Sub p_Download_NPKKapitel_Position_XXX_Var(vv() As ch.crbonline.crbpartner.NPKVariable, Positionsnummer As Integer)
        If Not (vv Is Nothing) Then
            For cnt = 0 To vv.Length - 1
                With vv(cnt)
                    npkk.Setze_Variable(CInt(.number), .description, .entryStart, .group, .hint, .publicationCode)
                    ' --- VBA-Requirement
                    If (.requiredNodes IsNot Nothing AndAlso .requiredNodes.Length > 0) Or (.disallowedNodes IsNot Nothing AndAlso .disallowedNodes.Length > 0) Then
                        If Positionsnummer = 200 And (CInt(.number) = 1 Or CInt(.number) = 2) Then
                            npkk.Setze_VBA(CInt(.number), .requiredNodes, .disallowedNodes)
                        Else
                            ' --- Pos. 200.50.1 = "20.000,-" = "here.get('300.010.1')!=null ? true : false"
                            If My.Application.ProgramWithDialogue Then Stop
                        End If
                    End If
                End With
            Next
        End If
    End Sub
    ''' <summary>
    ''' Collects the distinct drawing IDs of the chapter currently in npkk and downloads each one
    ''' into a fresh temporary folder, so it needs an earlier Download_NPKKapitel. Exceptions end
    ''' the method without reaching the caller. The Finally block deletes the temporary folder and
    ''' everything written into it.
    ''' </summary>
    Private Sub p_Download_NPKKapitel_Blickfangzeichnungen()
        ' Application wie bei clsNPKKDownload (ist mit PKKDoc-Dialog verbunden):
        '   downloadDrawing -->"Ordner 'image' erstellen"
        '                   -->"ImageFile schreiben"
        '                   --> "clsPKKUtil.ImageXPDF_Convert()"   (Formate nach JPG konvertieren)
        Dim tmpImageFolder As String = Nothing

        Try
            ' --- Blickfangzeichnungen ermitteln
            Dim myPositionCount As Integer = npkk.Dok.Body.Position.Length
            Dim drawingIDsCount As Integer = 0
            ' Sized for the worst case of one distinct ID per position; drawingIDsCount counts the
            ' slots in use.
            Dim drawingIDs(myPositionCount - 1) As String
            ' --- Alle Blickfangzeichnungen ermitteln, ohne Doppelte
            For ip = 0 To myPositionCount - 1
                Dim newID As String = npkk.Dok.Body.Position(ip).DrawingID
                If Not String.IsNullOrEmpty(newID) Then
                    Dim isDouble As Boolean = False
                    For ii = 0 To drawingIDsCount - 1
                        If drawingIDs(ii) = newID Then
                            isDouble = True
                            Exit For
                        End If
                    Next
                    If Not (isDouble) Then
                        drawingIDs(drawingIDsCount) = newID
                        drawingIDsCount += 1
                    End If
                End If
            Next

            ' With no drawings no folder is created, and the Finally block finds nothing to
            ' remove.
            If drawingIDsCount = 0 Then Exit Try
            Debugger.Break()
            ' --- Download
            '     Blickfangzeichnungen werden im Tempfile geschrieben und später kopiert.
            tmpImageFolder = IO.Path.GetTempFileName
            ' GetTempFileName creates an empty file with a unique name. Deleting that file and
            ' creating a directory under the same name gives a new folder whose name no other
            ' temporary file uses.
            IO.File.Delete(tmpImageFolder)
            IO.Directory.CreateDirectory(tmpImageFolder)
            For i = 0 To drawingIDsCount - 1
                Download_Blickfangzeichnung(drawingIDs(i), tmpImageFolder)
            Next

            Debugger.Break()

        Catch ex As Exception

        Finally
            ' tmpImageFolder is still Nothing if the method left before the folder was created, so
            ' nothing is deleted in that case.
            If Not String.IsNullOrEmpty(tmpImageFolder) Then
                If IO.Directory.Exists(tmpImageFolder) Then
                    IO.Directory.Delete(tmpImageFolder, True)
                End If
            End If
        End Try
    End Sub

    ' --- Files OldStyle
    ' ------------------
    Private mPreisliste As New Text.StringBuilder
    ''' <summary>
    ''' Downloads the raw file "BHB2520", decodes it as described below and, in production only,
    ''' stores the text as UTF-8 inside a zipped .cc2. In dialogue mode nothing is written and 0 is
    ''' returned.
    ''' </summary>
    Public Function Download_NPK_BKP(Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String) As Integer
        ' Return =  0 - donwload korrekt
        ' Return =  1 - technischer Fehler
        ' Return = -1 - inhaltl. Fehler (z.B. unerlaubte Sprache)
        Dim myErrorTitle As String = "Fehler Download NPK-BKP"
        Dim LANLAVIKOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
        Select Case Sprache
            Case "de" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Case "fr" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
            Case "it" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
            Case "en" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.English
            Case Else
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültige Sprache ({0})", Sprache)
                Return -1
        End Select
        If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
            ErrorTitle = myErrorTitle
            ErrorText = String.Format("Ungültiges Versionsjahr ({0})", Versionsjahr)
            Return -1
        End If

        ' --- Der BKP-Katalog steht als xml auf der Webseite zur Verfügung.
        Dim webServiceResult As Byte() = mLANLAVIKOnline.downloadFile("BHB2520", LANLAVIKOnlineLanguage, Versionsjahr)

        If webServiceResult Is Nothing Then
            ErrorTitle = myErrorTitle
            ErrorText = "Problem beim Download."
            Return 1
        Else
            ' --- NPK-Filestring aus Webservice-rückgabe aufbauen
            Dim wsXmlString As String = System.Text.Encoding.GetEncoding(850).GetString(webServiceResult)
            ' --- <CR><LF> durch <LF> ersetzen
            wsXmlString = wsXmlString.Replace(vbCrLf, vbLf)

            ' The bytes are decoded as code page 850 and CRLF is turned into LF. Unlike the other
            ' catalogues, this text is saved without indentation stripping. Sprache is used as
            ' given, not lower-cased: "de" and 2017 give "LANLAVIK17de_fvnb.cc2".
            If Not (My.Application.ProgramWithDialogue) Then
                ' --- Produktion:  Datei "LANLAVIK<jj><sprache>_fvnb.cc2" als Ch5-Zip-File
                '     Wird als Liste in der LANLAVIK-Online.exe verwendet.
                Dim wsFilen As String = String.Format("LANLAVIK{0:D2}{1}_fvnb.cc2", Versionsjahr Mod 100, Sprache)
                Dim wsPfadn As String = System.IO.Path.Combine(LANLAVIKFolder, wsFilen)
                p_CC2File_Save(wsPfadn, wsXmlString)
                Return 0
            Else
                Debugger.Break()
                Return 0
            End If
        End If
    End Function
    ''' <summary>
    ''' Requests a PDF whose name is built from InfoTyp, the chapter number and the language
    ''' initial, and keeps the bytes in InfoPDF for the caller; the method itself writes no file.
    ''' E.g. InfoTyp "Info", chapter 241 and "fr" request "Info_241F.pdf".
    ''' </summary>
    Public Function Download_NPKInfo(Kapitelnummer As Integer, Sprache As String, Versionsjahr As Integer, InfoTyp As String, LANLAVIKFolder As String) As Integer

        ' Info wird als pdf in LANLAVIKFolder/Info geschrieben.

        ' Return =  0 - donwload korrekt
        ' Return =  1 - technischer Fehler
        ' Return = -1 - inhaltl. Fehler (z.B. unerlaubte Sprache)
        Dim myErrorTitle As String = "Fehler Download NPKInfo"
        Dim LANLAVIKOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
        Select Case Sprache
            Case "de" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Case "fr" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
            Case "it" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
            Case "en" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.English
            Case Else
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültige Sprache ({0})", Sprache)
                Return -1
        End Select
        If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
            ErrorTitle = myErrorTitle
            ErrorText = String.Format("Ungültiges Versionsjahr ({0})", Versionsjahr)
            Return -1
        End If

        Dim wsString As String = "_"
        ' For "Impressum", compared without regard to case, the separator becomes Nothing and is
        ' formatted as empty text, so chapter 241 with "de" requests "Impressum241D.pdf". InfoTyp
        ' keeps its own casing in the name.
        If String.Compare(InfoTyp, "Impressum", True) = 0 Then wsString = Nothing
        Dim downloadFilename As String = String.Format("{0}{1}{2}{3}.pdf", {InfoTyp, wsString, Kapitelnummer, Sprache.Substring(0, 1).ToUpper})
        ' Only the first letter of Sprache is used, upper-cased, so "it" turns into "I". A Nothing
        ' reply leaves InfoPDF as Nothing and returns 1.
        InfoPDF = mLANLAVIKOnline.downloadFile(downloadFilename, LANLAVIKOnlineLanguage, Versionsjahr)
        If InfoPDF Is Nothing Then
            ErrorTitle = myErrorTitle
            ErrorText = "Problem beim Download."
            Return 1
        Else
            If Not (My.Application.ProgramWithDialogue) Then
                ' --- Produktion
                Return 0
            Else
                Debugger.Break()
                Return 0
            End If
        End If
    End Function
    ''' <summary>
    ''' Writes every NPK version year to InfoTXT as "NPK&lt;TAB&gt;year" lines. The language is only
    ''' checked against de, fr and it; the service call takes no language.
    ''' </summary>
    Public Function Download_NPKVersionen(Sprache As String) As Integer
        Dim wsVersionen As New Text.StringBuilder

        Dim myErrorTitle As String = "Fehler Download NPK Versionen"

        Select Case Sprache
            Case "de", "fr", "it"
            Case Else
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültige Sprache ({0})", Sprache)
                Return -1
        End Select
        Dim Jahresversionen As Integer() = mLANLAVIKOnline.getNPKVersionYears
        For Each s In Jahresversionen
            wsVersionen.AppendLine("NPK" & vbTab & s)
        Next
        InfoTXT = wsVersionen.ToString
        Return 0
    End Function
    ''' <summary>
    ''' Writes the versions of one chapter to InfoTXT as
    ''' "version&lt;TAB&gt;releaseYear&lt;TAB&gt;stand" lines. English is not accepted here, unlike
    ''' most downloads.
    ''' </summary>
    Public Function Download_KapitelVersionen(Kapitelnummer As Integer, Sprache As String) As Integer
        Dim wsVersionen As New Text.StringBuilder

        Dim myErrorTitle As String = "Fehler Download Kapitel-Versionen"
        Dim npkChapterVersions() As ch.crbonline.crbpartner.NPKVersion
        Dim LanlavikOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch

        Select Case Sprache
            Case "de" : LanlavikOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Case "fr" : LanlavikOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
            Case "it" : LanlavikOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
            Case Else
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültige Sprache ({0})", Sprache)
                Return -1
        End Select
        npkChapterVersions = mLANLAVIKOnline.getNPKVersions(Kapitelnummer.ToString, LanlavikOnlineLanguage)
        For Each x In npkChapterVersions
            wsVersionen.AppendLine(x.version.ToString & vbTab & x.releaseYear.ToString & vbTab & x.stand.ToString)
        Next
        InfoTXT = wsVersionen.ToString
        Return 0
    End Function
    ''' <summary>
    ''' Fetches one drawing and stores it by MIME type, named after the drawing's number. A TIFF
    ''' becomes a resized JPEG, and in dialogue mode the TIFF itself is kept as well. PostScript is
    ''' saved unchanged as .eps. An empty result or a Nothing entry writes an error text file only
    ''' in dialogue mode and leaves nothing behind in production.
    ''' </summary>
    Public Sub Download_Blickfangzeichnung(DrawingID As String, ImageFolder As String)
        ' Application wie bei clsNPKKDownload (ist mit PKKDoc-Dialog verbunden):
        '   downloadDrawing -->"Ordner 'image' erstellen"
        '                   -->"ImageFile schreiben"
        '                   --> "clsPKKUtil.ImageXPDF_Convert()"   (Formate nach JPG konvertieren)
        '
        Dim myIDs() As String = {DrawingID}
        Dim drawings As ch.crbonline.crbpartner.Drawing() = mLANLAVIKOnline.downloadDrawing(myIDs)

        If drawings.Length = 0 Then
            If My.Application.ProgramWithDialogue Then
                Speichere_Blickfangzeichnung_error(DrawingID, ImageFolder, 1)
                Exit Sub
            End If
        Else
            Dim drawing As ch.crbonline.crbpartner.Drawing = drawings(0)
            If drawing Is Nothing Then
                If My.Application.ProgramWithDialogue Then
                    Speichere_Blickfangzeichnung_error(DrawingID, ImageFolder, 2)
                    Exit Sub
                End If
            Else
                ' Any other MIME type is not stored; the debugger halts on it.
                Select Case drawing.mimeType
                    Case "image/tiff"
                        Speichere_Blickfangzeichnung_tiff(IO.Path.Combine(ImageFolder, drawing.number & ".tif"), drawing.imgData)
                        Exit Sub
                    Case "application/postscript"
                        Speichere_Blickfangzeichnung_eps(IO.Path.Combine(ImageFolder, drawing.number & ".eps"), drawing.imgData)
                        Exit Sub
                    Case Else
                        Debugger.Break()
                End Select
            End If
        End If
    End Sub
    ''' <summary>
    ''' Decodes the TIFF bytes and scales the image so its longer side is 96 pixels, keeping the
    ''' aspect ratio, then saves it as JPEG. Images smaller than 96 pixels are enlarged as well.
    ''' </summary>
    Private Sub Speichere_Blickfangzeichnung_tiff(pathFile As String, Bytes As Byte())
        Dim ms As New IO.MemoryStream(Bytes)
        Dim bitmOriginal = New Drawing.Bitmap(ms)
        ' The output name gets "welnonex" in front of the drawing number, so "123.tif" becomes
        ' "welnonex123.tif" in the same folder.
        pathFile = IO.Path.Combine(IO.Path.GetDirectoryName(pathFile), "welnonex" & IO.Path.GetFileName(pathFile))

        ' Only dialogue mode keeps a full-size TIFF copy under the prefixed name.
        If (My.Application.ProgramWithDialogue) Then
            bitmOriginal.Save(pathFile, Drawing.Imaging.ImageFormat.Tiff)
        End If
        ' x. Resize the Bitmap
        Dim MaxSize As Integer = 96
        Dim w, h As Integer

        ' E.g. 400x300 gives 96x72, because 96/400*300 = 72. 300x500 gives 58x96, because 57.6 is
        ' rounded when it is assigned to the Integer w. A square image gives 96x96.
        If bitmOriginal.Width >= bitmOriginal.Height Then
            w = MaxSize
            h = MaxSize / bitmOriginal.Width * bitmOriginal.Height
        Else
            h = MaxSize
            w = MaxSize / bitmOriginal.Height * bitmOriginal.Width
        End If
        Dim bitmResized = New Drawing.Bitmap(bitmOriginal, New Drawing.Size(w, h))

        ' x.save the Bitmap as a JPEG file.
        Dim pathFile_Resized As String
        ' Production writes "welnonex<number>.jpg". Dialogue mode writes the same JPEG data under
        ' "welnonex<number>.jpg.bin".
        If Not (My.Application.ProgramWithDialogue) Then
            pathFile_Resized = IO.Path.ChangeExtension(pathFile, "jpg")
            bitmResized.Save(pathFile_Resized, Drawing.Imaging.ImageFormat.Jpeg)

        Else
            pathFile_Resized = IO.Path.ChangeExtension(pathFile, "jpg") & ".bin"
            bitmResized.Save(pathFile_Resized, Drawing.Imaging.ImageFormat.Jpeg)

        End If
        ' The stream is disposed last: a Bitmap created from a stream needs that stream open for
        ' as long as the Bitmap is in use, and that includes the resized copy drawn from it.
        bitmResized.Dispose()
        bitmOriginal.Dispose()
        ms.Dispose()
    End Sub
    ''' <summary>
    ''' Writes the PostScript bytes as they came; an existing file with that name is overwritten.
    ''' </summary>
    Private Sub Speichere_Blickfangzeichnung_eps(pathFile As String, Bytes As Byte())
        IO.File.WriteAllBytes(pathFile, Bytes)
    End Sub
    ''' <summary>
    ''' Writes "error1_&lt;id&gt;.txt" for a reply without drawings and "error2_&lt;id&gt;.txt" for
    ''' a Nothing entry; each file holds a short German message.
    ''' </summary>
    Private Sub Speichere_Blickfangzeichnung_error(DrawingID As String, ImageFolder As String, ErrorCode As Integer)
        Dim Fehlertext As String
        If (ErrorCode = 1) Then
            Fehlertext = "Blickfangzeichnung fehlt."
        Else
            Fehlertext = "Blickfangzeichnung fehlerhaft."
        End If
        IO.File.WriteAllText(IO.Path.Combine(ImageFolder, "error" & ErrorCode.ToString & "_" & DrawingID & ".txt"), Fehlertext)
    End Sub

    ' --- Lizenzierung NPK
    '   Wird von "Webservice_Lizenzierung.aspx" aufgerufen
    ' ------------------------------------------------------------------------------
    Public Function Create_NPKLizenzierung() As Integer
        ' Returncode:  0 - OK
        '             -1 - Fehler. Lui-Datei konnte nicht gelesen werden.
        '             -2 - Fehler. Die Dateien 'CRBlui<customerNr>.cl1' haben unterschiedliche WorkstationIDs.
        '             -3 - Fehler. Strukturierungsproblem der Lui-Dateien.
        '             -4 - Fehler. Nicht definierte Sprache in Lui-Datei.
        '             -5 - Fehler. Fehler beim Connect.

        Dim NPKliz() As String = {"0"}
        ' Merges every CRBlui*.cl1 licence in TempFolder into two files in LANLAVIKFolder.
        ' CRBlic_csd.cl1 gets the NPK chapter rights and CRBlic_cla.cl1 gets all other products.
        ' Both arrays start with a "0" placeholder in slot 0, which becomes the header after
        ' sorting, so the helper functions scan from index 1. With no licence files, both outputs
        ' hold only the header.
        Dim NPKver() As String = {"0"}
        ' This local hides the WorkstationID property for the rest of the method. It holds the ID
        ' taken from the first licence file, and both output headers use it.
        Dim WorkstationID As String = Nothing
        Dim luiString, sigString As String

        ' Files are processed in the order GetFiles returns them. A file that fails to load,
        ' parse, match the workstation or log in ends the whole run with its code, and because the
        ' outputs are written only after the loop, no output file is changed then.
        For Each ff In IO.Directory.GetFiles(TempFolder, "CRBlui*.cl1")
            Dim wsLuiString As String = mLANLAVIKFileLicence.LANLAVIKFileLic_Load(ff)
            If String.IsNullOrEmpty(wsLuiString) Then Return -1

            Dim myLUI As New clsLUI
            If Not myLUI.Dok_from_String(wsLuiString) Then Return -3

            ' True only for the first file. After it, WorkstationID holds a non-empty ID, because
            ' an empty one has already returned -2.
            If WorkstationID = Nothing Then
                WorkstationID = myLUI.Dok.Lizenz.WorkstationID
                If String.IsNullOrEmpty(WorkstationID) Then Return -2
            Else
                If Not (WorkstationID = myLUI.Dok.Lizenz.WorkstationID) Then Return -2
            End If

            ' --- Login bei LANLAVIK-Online
            Dim ListFileSig As String = Replace(IO.Path.GetFileName(ff), "CRBlui", "CRBsig", 1, -1)
            ' The signature file is the licence file's name with "CRBlui" replaced by "CRBsig", in
            ' the same folder. E.g. "CRBlui1234.cl1" pairs with "CRBsig1234.cl1", the names
            ' Customer_Register writes.
            ListFileSig = IO.Path.Combine(IO.Path.GetDirectoryName(ff), ListFileSig)
            ' Each licence logs in on its own new instance, so the version queries below run under
            ' that licence's login; they go through the private proxy field of that instance.
            Dim myLANLAVIKOnline As New clsLANLAVIKOnline
            ' The error texts from Connect are copied to this instance before -5 is returned.
            If myLANLAVIKOnline.Connect(ff, ListFileSig, WorkstationID) <> 0 Then
                ErrorTitle = myLANLAVIKOnline.ErrorTitle
                ErrorText = myLANLAVIKOnline.ErrorText
                Return -5
            End If

            Dim Kundennummer As String = myLUI.Dok.Anwender.Nummer
            Dim LizenzNr As String = myLUI.Dok.Lizenz.Nummer
            Dim Lizenz_von As String = myLUI.Dok.Lizenz.GültigVon
            Dim Lizenz_bis As String = myLUI.Dok.Lizenz.GültigBis
            Dim Spr As ch.crbonline.crbpartner.TLanguage

            ' Rights are expanded once per workplace language of the licence. Spr selects the
            ' service language for "de", "fr" and "it", while the line helpers for non-NPK
            ' products receive the workplace's language code itself.
            For Each lizSpr In myLUI.Dok.Lizenz.Arbeitsplätze
                Select Case lizSpr.Sprache
                    Case "de" : Spr = ch.crbonline.crbpartner.TLanguage.Deutsch
                    Case "fr" : Spr = ch.crbonline.crbpartner.TLanguage.Francais
                    Case "it" : Spr = ch.crbonline.crbpartner.TLanguage.Italiano
                End Select

                ' --- Alle Produkte und deren Versionen ermitteln
                For Each zuord In myLUI.Dok.Lizenzrechte
                    Select Case (zuord.Produkt)
                        Case "NPK"
                            Dim v As ch.crbonline.crbpartner.NPKVersion()
                            ' zuord.Kapitelnummer goes to the service as it is stored. The chapter
                            ' helper converts it with CInt and rejects values outside 100 to 999.
                            v = myLANLAVIKOnline.mLANLAVIKOnline.getNPKVersions(zuord.Kapitelnummer, Spr)
                            For Each x In v
                                p_Download_NPKLizenzierung_Kapitel(zuord, x, NPKliz, Lizenz_von, Lizenz_bis, Kundennummer, LizenzNr)
                            Next
                        Case "BKP"
                            Dim v As Integer()
                            v = myLANLAVIKOnline.mLANLAVIKOnline.getBKPVersions(Spr)
                            For Each x In v
                                p_Download_NPKLizenzierung_Lizenz(zuord, x, NPKver, lizSpr.Sprache, Lizenz_von, Lizenz_bis, Kundennummer, LizenzNr)
                            Next
                        Case "SKP"
                            Dim v As Integer()
                            v = myLANLAVIKOnline.mLANLAVIKOnline.getSKPVersions(Spr)
                            For Each x In v
                                p_Download_NPKLizenzierung_Lizenz(zuord, x, NPKver, lizSpr.Sprache, Lizenz_von, Lizenz_bis, Kundennummer, LizenzNr)
                            Next
                        Case "EKG"
                            Dim v As Integer()
                            v = myLANLAVIKOnline.mLANLAVIKOnline.getEKGVersions(Spr)
                            For Each x In v
                                p_Download_NPKLizenzierung_Lizenz(zuord, x, NPKver, lizSpr.Sprache, Lizenz_von, Lizenz_bis, Kundennummer, LizenzNr)
                            Next
                        Case "eBKP-H"
                            Dim v As Integer()
                            ' eBKP-H and eBKP-T use the same service call with 51 and 52, the same
                            ' pairing used in Download_GLDVersionen and Download_eBKP.
                            v = myLANLAVIKOnline.mLANLAVIKOnline.getEBKPVersions(51, Spr)
                            For Each x In v
                                p_Download_NPKLizenzierung_Lizenz(zuord, x, NPKver, lizSpr.Sprache, Lizenz_von, Lizenz_bis, Kundennummer, LizenzNr)
                            Next
                        Case "eBKP-T"
                            Dim v As Integer()
                            v = myLANLAVIKOnline.mLANLAVIKOnline.getEBKPVersions(52, Spr)
                            For Each x In v
                                p_Download_NPKLizenzierung_Lizenz(zuord, x, NPKver, lizSpr.Sprache, Lizenz_von, Lizenz_bis, Kundennummer, LizenzNr)
                            Next
                        Case "EAK"
                            Dim v As Integer()
                            v = myLANLAVIKOnline.mLANLAVIKOnline.getEAVersions(Spr)       ' Elementarkatalog (EKG) + 1= Programm (EK+)
                            For Each x In v
                                p_Download_NPKLizenzierung_Lizenz(zuord, x, NPKver, lizSpr.Sprache, Lizenz_von, Lizenz_bis, Kundennummer, LizenzNr)
                            Next
                        Case Else
                            p_Download_NPKLizenzierung_Lizenz(zuord, 0, NPKver, lizSpr.Sprache, Lizenz_von, Lizenz_bis, Kundennummer, LizenzNr)
                    End Select
                Next
            Next
        Next

        ' --- Lizenzrechte -> 1 File
        Array.Sort(NPKliz)
        ' After sorting, the placeholder "0" becomes the header "<WorkstationID><TAB><count>". &
        ' binds more weakly than -, so with three rights Length is 4 and the header ends in "3".
        NPKliz(0) = WorkstationID & vbTab & NPKliz.Length - 1
        If My.Application.ProgramWithDialogue Then
            ' In dialogue mode the merged lines are also written as plain text, one per line.
            IO.File.WriteAllLines(IO.Path.Combine(TempFolder, "(txt)CRBliccsd.cl1.txt"), NPKliz)
        End If
        ' Lines are joined with LF only. The old file is deleted before LANLAVIKFileLic_Save
        ' writes the new one.
        luiString = Join(NPKliz, vbLf)
        Dim luirfn As String = IO.Path.Combine(LANLAVIKFolder, "CRBlic_csd.cl1")
        If IO.File.Exists(luirfn) Then IO.File.Delete(luirfn)
        mLANLAVIKFileLicence.LANLAVIKFileLic_Save(luirfn, luiString)
        ' This plain-text copy with CR-LF line ends is written to TempFolder in every mode, not
        ' only in dialogue mode.
        IO.File.WriteAllText(IO.Path.Combine(TempFolder, "CRBlic_csd.cl1") & ".txt", Replace(luiString, vbLf, vbCrLf))

        ' --- Lizenzmodelle -> 1 File
        Array.Sort(NPKver)
        ' Same header scheme for the non-NPK lines, which end up in CRBlic_cla.cl1.
        NPKver(0) = WorkstationID & vbTab & NPKver.Length - 1
        If My.Application.ProgramWithDialogue Then
            IO.File.WriteAllLines(IO.Path.Combine(TempFolder, "(txt)CRBliccla.cl1.txt"), NPKver)
        End If
        sigString = Join(NPKver, vbLf)
        Dim lizfn As String = IO.Path.Combine(LANLAVIKFolder, "CRBlic_cla.cl1")
        If IO.File.Exists(lizfn) Then IO.File.Delete(lizfn)
        mLANLAVIKFileLicence.LANLAVIKFileLic_Save(lizfn, sigString)
        IO.File.WriteAllText(IO.Path.Combine(TempFolder, "CRBlic_cla.cl1") & ".txt", Replace(sigString, vbLf, vbCrLf))

        Return 0
    End Function
    ''' <summary>
    ''' Builds one NPK line of twelve tab-separated fields and appends it unless a line with the
    ''' same product, language, version and chapter already exists. The first line for a key wins,
    ''' even if a later licence carries other dates or rights. Returns 2 without adding anything for
    ''' chapters outside 100 to 999, otherwise 0.
    ''' </summary>
    Private Function p_Download_NPKLizenzierung_Kapitel(kap As clsLUI.DokLUI.E_Lizenzrechte, ver As ch.crbonline.crbpartner.NPKVersion, ByRef LizRechte() As String, ValidFrom As String, ValidUntil As String, KundenNr As String, LizenzNr As String) As Integer
        '  NPK [TAB] de [TAB] 10 [TAB] 271 [TAB] 2014-10-01 [TAB] 2030-12-31 [TAB] 1 [TAB] 0 [TAB] 2014 [TAB] 0 [TAB] Kundennummer [TAB] Lizenznr.
        '  NPK [TAB] de [TAB] 10 [TAB] 271 
        Dim lng As String = "de"
        ' The language comes from the version record, not from the workplace. A value other than
        ' the three listed leaves "de".
        Select Case ver.language
            Case ch.crbonline.crbpartner.TLanguage.Deutsch : lng = "de"
            Case ch.crbonline.crbpartner.TLanguage.Francais : lng = "fr"
            Case ch.crbonline.crbpartner.TLanguage.Italiano : lng = "it"
        End Select
        ' --- Korrekte Datumsformatierung 
        Dim GültigVon As String = CDate(ValidFrom).ToString(mFormat_Datum)
        ' CDate parses both texts with the current culture, and the result is written as
        ' year-month-day. A text it cannot parse throws, and the exception leaves
        ' Create_NPKLizenzierung uncaught.
        Dim GültigBis As String = CDate(ValidUntil).ToString(mFormat_Datum)
        Dim KapNr As Integer = CInt(kap.Kapitelnummer)
        If KapNr < 100 Or KapNr > 999 Then Return 2
        Dim VerNr As Integer = ver.version
        Dim Ben As Integer = CInt(kap.Benutzungsrecht)
        ' Benutzungsrecht maps to the two flags: 0 gives "0","0"; 1 gives "1","0"; 2 or 3 give
        ' "1","1"; any other value gives "0","0".
        Dim Dr0 As String = IIf(Ben = 1 Or Ben = 2 Or Ben = 3, "1", "0")
        Dim Dr1 As String = IIf(Ben = 2 Or Ben = 3, "1", "0")
        Dim Jahr As Integer = ver.releaseYear
        Dim Stand As Integer = ver.stand
        Dim aktLiz As String = Join({"NPK", lng, VerNr, KapNr, GültigVon, GültigBis, Dr0, Dr1, Jahr, Stand, KundenNr, LizenzNr}, vbTab)
        ' Every field in the key ends with a tab, so version 1 cannot match a line of version 10.
        ' E.g. "NPK<TAB>de<TAB>1<TAB>" is not a prefix of "NPK<TAB>de<TAB>10<TAB>...".
        Dim tmpLiz As String = "NPK" & vbTab & lng & vbTab & VerNr & vbTab & KapNr & vbTab    ' --- Vergleichsstring ohne GültigVon, GültigBis, Drucker0, Drucker1, Jahr, Stand, KundenNr, LizenzNr

        Dim NewLiz As Integer = 0
        If LizRechte Is Nothing Then
            NewLiz = 0
        Else
            NewLiz = LizRechte.Length
        End If

        Dim Found As Boolean = False
        ' Index 0 holds the header placeholder and is skipped.
        For cnt = 1 To NewLiz - 1
            If LizRechte(cnt).StartsWith(tmpLiz) Then
                Found = True
                Exit For
            End If
        Next
        If Not (Found) Then
            ' --- Lizenz eintragen
            ReDim Preserve LizRechte(NewLiz)
            LizRechte(NewLiz) = aktLiz
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Builds a non-NPK line of nine fields (product, language, version, valid from, valid until,
    ''' two flags, customer, licence) and appends it unless a line for the same product, language
    ''' and version exists. Returns 1 without adding anything for a language other than de, fr, it
    ''' or en.
    ''' </summary>
    Private Function p_Download_NPKLizenzierung_Lizenz(Lizenz As clsLUI.DokLUI.E_Lizenzrechte, Version As Integer, ByRef LizRechte() As String, SprCode As String, ValidFrom As String, ValidUntil As String, KundenNr As String, LizenzNr As String) As Integer
        ' --- BKP-Lizenzen
        ' z.B.  BKP [TAB] de [TAB] 2007 [TAB] 2010-01-01 [TAB] 2020-12-31 --> WorkStationID-Lizenz = clsWSLIC
        '       BKP [TAB] de [TAB] 2007 [TAB] 2010-01-01 [TAB] 2020-12-31  [TAB] 0 [TAB] 0 [TAB] Kundennummer [TAB] Lizenznr.


        Select Case SprCode
            Case "de", "fr", "it", "en"
                ' --- ok
            Case Else
                Return 1
        End Select

        Dim Produkt As String = Lizenz.Produkt
        Dim Ver As Integer = Version
        Dim tmpLiz As String = Produkt & vbTab & SprCode & vbTab & Ver.ToString

        Dim Ben As Integer = CInt(Lizenz.Benutzungsrecht)
        Dim Dr0 As String = IIf(Ben = 1 Or Ben = 2 Or Ben = 3, "1", "0")
        Dim Dr1 As String = IIf(Ben = 2 Or Ben = 3, "1", "0")
        ' ValidFrom and ValidUntil are copied as stored in the licence, without the date
        ' reformatting that the NPK lines get.
        Dim aktLiz As String = Join({tmpLiz, ValidFrom, ValidUntil, Dr0, Dr1, KundenNr, LizenzNr}, vbTab)

        Dim CntLiz As Integer = 0
        If LizRechte Is Nothing Then
            CntLiz = 0
        Else
            CntLiz = LizRechte.Length
        End If

        Dim Found As Boolean = False
        For cnt = 1 To CntLiz - 1
            If LizRechte(cnt).StartsWith(tmpLiz) Then
                Found = True
                Exit For
            End If
        Next
        If Not (Found) Then
            ' --- Lizenz eintragen
            ReDim Preserve LizRechte(CntLiz)
            LizRechte(CntLiz) = aktLiz
        End If

        Return 0
    End Function

    ' --- BKP
    ' ----------------------------------------------
    Public Function Download_GLDVersionen(Sprache As String) As Integer
        ' BKP, SKP, EKG, eBKP  :  2017 [ CR-LF ] 2020

        Dim wsVersionen As New Text.StringBuilder

        ' Queries six version lists in a fixed order and writes "BKP", "SKP", "MKP", "EKG",
        ' "eBKP-H" and "eBKP-T" lines, each "<product><TAB><year>", into InfoTXT. If one call
        ' throws, the exception reaches the caller and InfoTXT is left unchanged.
        Dim myErrorTitle As String = "Fehler Download GLD Versionen"
        Dim BKPVersions() As Integer
        Dim SKPVersions() As Integer
        Dim MKPVersions() As Integer
        Dim EKGVersions() As Integer
        Dim eBKPVersions() As Integer
        Dim LanlavikOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch

        Select Case Sprache
            Case "de" : LanlavikOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Case "fr" : LanlavikOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
            Case "it" : LanlavikOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
            Case "en" : LanlavikOnlineLanguage = ch.crbonline.crbpartner.TLanguage.English
            Case Else
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültige Sprache ({0})", Sprache)
                Return -1
        End Select

        ' --- Aller BKP-Katalog-Versionen ermitteln
        BKPVersions = mLANLAVIKOnline.getBKPVersions(LanlavikOnlineLanguage)
        For Each x In BKPVersions
            wsVersionen.AppendLine("BKP" & vbTab & x)
        Next

        ' --- Aller SKP-Katalog-Versionen ermitteln
        SKPVersions = mLANLAVIKOnline.getSKPVersions(LanlavikOnlineLanguage)
        For Each x In SKPVersions
            wsVersionen.AppendLine("SKP" & vbTab & x)
        Next

        ' --- Aller MKP-Katalog-Versionen ermitteln
        MKPVersions = mLANLAVIKOnline.getMKPVersions(LanlavikOnlineLanguage)
        For Each x In MKPVersions
            wsVersionen.AppendLine("MKP" & vbTab & x)
        Next

        ' --- Aller EKG-Katalog-Versionen ermitteln
        EKGVersions = mLANLAVIKOnline.getEKGVersions(LanlavikOnlineLanguage)
        For Each x In EKGVersions
            wsVersionen.AppendLine("EKG" & vbTab & x)
        Next

        ' --- Aller eBKP-H-Katalog-Versionen ermitteln
        eBKPVersions = mLANLAVIKOnline.getEBKPVersions(51, LanlavikOnlineLanguage)
        For Each x In eBKPVersions
            wsVersionen.AppendLine("eBKP-H" & vbTab & x)
        Next

        ' --- Aller eBKP-T-Katalog-Versionen ermitteln
        eBKPVersions = mLANLAVIKOnline.getEBKPVersions(52, LanlavikOnlineLanguage)
        For Each x In eBKPVersions
            wsVersionen.AppendLine("eBKP-T" & vbTab & x)
        Next

        InfoTXT = wsVersionen.ToString
        Return 0
    End Function
    ''' <summary>
    ''' Turns the .cc1 path into the .cc2 path by replacing its last character, e.g. "...bcc17.cc1"
    ''' becomes "...bcc17.cc2". If Download_BKP_Datei returns "" for an unknown type, unknown
    ''' language or empty version list, Substring gets length -1 and throws.
    ''' </summary>
    Public ReadOnly Property BKP_DateiPfad(BKPTyp As String, Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String) As String
        Get
            BKP_DateiPfad = Download_BKP_Datei(BKPTyp, Sprache, Versionsjahr, LANLAVIKFolder)
            BKP_DateiPfad = BKP_DateiPfad.Substring(0, BKP_DateiPfad.Length - 1) & "2"
        End Get
    End Property
    ''' <summary>
    ''' Year 0 is resolved to the newest version the service lists for this type and language; any
    ''' other year is used as given, without a range check. Returns "" for an unknown language or
    ''' type, or when no version is listed.
    ''' </summary>
    Private ReadOnly Property Download_BKP_Datei(BKPTyp As String, Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String) As String
        Get
            Dim LANLAVIKOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Select Case Sprache
                Case "de" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
                Case "fr" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
                Case "it" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
                Case "en" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.English
                Case Else
                    Return ""
            End Select

            ' --- bch = Baukosten, BeKB Hochbau, 2012
            Dim tmpTyp As String
            Select Case BKPTyp
                Case "BKP" : tmpTyp = "bcc"
                Case "SKP" : tmpTyp = "bch"
                Case "MKP" : tmpTyp = "bcm"
                Case Else : Return ""
            End Select

            If Versionsjahr = 0 Then
                ' --- Aktuellstes Versionsjahr ermitteln
                Dim versionenListe() As Integer = Nothing
                Select Case BKPTyp
                    Case "BKP" : versionenListe = mLANLAVIKOnline.getBKPVersions(LANLAVIKOnlineLanguage)
                    Case "SKP" : versionenListe = mLANLAVIKOnline.getSKPVersions(LANLAVIKOnlineLanguage)
                    Case "MKP" : versionenListe = mLANLAVIKOnline.getMKPVersions(LANLAVIKOnlineLanguage)
                End Select
                If versionenListe Is Nothing OrElse versionenListe.Length = 0 Then Return ""
                ' The loop keeps the largest value, starting from 0, so {2012, 2017} yields 2017
                ' in any order.
                For cnt = 0 To versionenListe.Length - 1
                    If versionenListe(cnt) > Versionsjahr Then Versionsjahr = versionenListe(cnt)
                Next
            End If

            Dim wsFilen As String
            ' Language comes first and the year last, unlike NPK: "BKP", "de" and 2017 give
            ' "LANLAVIKde_bcc17.cc1".
            wsFilen = "LANLAVIK" & Sprache.ToLower & "_" & tmpTyp & (Versionsjahr Mod 100).ToString("00") & ".cc1"
            Return IO.Path.Combine(LANLAVIKFolder, wsFilen)
        End Get
    End Property
    ''' <summary>
    ''' Downloads BKP, SKP or MKP into a new clsBKP. Year 0 means the newest available version. The
    ''' resolved year is used both for the download and for the file names, so the path helpers get
    ''' a non-zero year and do not query the service again.
    ''' </summary>
    Public Function Download_BKP(BKPTyp As String, Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String, Optional MitXMLDatei As Boolean = True) As Integer

        ' Return =  0 - donwload korrekt
        ' Return =  1 - unbekannter Typ
        ' Return = -1 - inhaltl. Fehler (z.B. unerlaubte Sprache, Version)

        Dim myErrorTitle As String = "Fehler Download " & BKPTyp

        ' --- Sprache prüfen
        Dim LANLAVIKOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
        Select Case Sprache
            Case "de" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Case "fr" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
            Case "it" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
            Case "en" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.English
            Case Else
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültige Sprache ({0})", Sprache)
                Return -1
        End Select

        ' Only 0 is resolved. Any other year outside the range, and a resolved year outside it,
        ' are rejected by the second check with -1.
        If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
            If Versionsjahr = 0 Then
                ' --- Aktuellstes Versionsjahr ermitteln
                Dim versionenListe() As Integer = Nothing
                Select Case BKPTyp
                    Case "BKP" : versionenListe = mLANLAVIKOnline.getBKPVersions(LANLAVIKOnlineLanguage)
                    Case "SKP" : versionenListe = mLANLAVIKOnline.getSKPVersions(LANLAVIKOnlineLanguage)
                    Case "MKP" : versionenListe = mLANLAVIKOnline.getMKPVersions(LANLAVIKOnlineLanguage)
                    Case Else : Return 1
                End Select
                ' An empty version list is reported as a missing licence (-1), not as a technical
                ' error.
                If versionenListe Is Nothing OrElse versionenListe.Length = 0 Then
                    ErrorTitle = myErrorTitle
                    ErrorText = "Keine Lizenz vorhanden"
                    Return -1
                End If
                For cnt = 0 To versionenListe.Length - 1
                    If versionenListe(cnt) > Versionsjahr Then Versionsjahr = versionenListe(cnt)
                Next
            End If
            If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültiges Versionsjahr ({0})", Versionsjahr)
                Return -1
            End If
        End If

        Dim webServiceResult As ch.crbonline.crbpartner.BKPStructure
        Select Case BKPTyp
            Case "BKP" : webServiceResult = mLANLAVIKOnline.downloadBKP(LANLAVIKOnlineLanguage, Versionsjahr)
            Case "SKP" : webServiceResult = mLANLAVIKOnline.downloadSKP(LANLAVIKOnlineLanguage, Versionsjahr)
            Case "MKP" : webServiceResult = mLANLAVIKOnline.downloadMKP(LANLAVIKOnlineLanguage, Versionsjahr)
            Case Else : Return 1
        End Select

        If webServiceResult Is Nothing Then
            ErrorTitle = myErrorTitle
            ErrorText = "Problem beim Download."
            Return 1
        Else
            ' A new builder is created for each call; the type is carried only by the file name
            ' and by the header fields from the service.
            bkp = New clsBKP
            bkp.Setze_Gliederung(webServiceResult.description, webServiceResult.title, Sprache, webServiceResult.version, webServiceResult.version)

            ' subNodes is read without a Nothing check at every level, so the service has to send
            ' empty arrays for leaves.
            For cnt = 0 To webServiceResult.subNodes.Length - 1
                Download_BKP_Position(webServiceResult.subNodes(cnt))
            Next

            Dim wsXmlString As String = bkp.Dok_as_String
            wsXmlString = p_XMLFilestringNotStructured(wsXmlString)

            If Not (My.Application.ProgramWithDialogue) Then
                ' --- Produktion:  Datei "CRBhc"s17.cc2" als Ch5-Zip-File
                '     Wird als Liste in der LANLAVIK-Online.exe verwendet.
                Dim downloadFilePath As String = BKP_DateiPfad(BKPTyp, Sprache, Versionsjahr, LANLAVIKFolder)
                p_CC2File_Save(downloadFilePath, wsXmlString)
                Return 0

            Else
                ' --- Entwicklung
                If MitXMLDatei Then
                    Dim wsFilen As String = Path.GetFileName(Download_BKP_Datei(BKPTyp, Sprache, Versionsjahr, LANLAVIKFolder))
                    System.IO.File.WriteAllText(IO.Path.Combine(LANLAVIKFolder, "(xml)" & wsFilen & ".xml"), wsXmlString)
                Else
                    '*** No File ***
                End If

                ' --- CC1
                Dim LANLAVIKOnlineFile = Download_BKP_Datei(BKPTyp, Sprache, Versionsjahr, LANLAVIKFolder)
                ' In dialogue mode the .cc1.bin goes straight into LANLAVIKFolder, not into a "CC1"
                ' subfolder as for NPK.
                LANLAVIKOnlineFile = LANLAVIKOnlineFile & ".bin"
                mLANLAVIKFileCatalogue.LANLAVIKFileCat_Save(LANLAVIKOnlineFile, wsXmlString)
                Return 0
            End If
        End If

        Return 0
    End Function
    ''' <summary>
    ''' Recursive in pre-order: each node is written before its children, so the builder keeps the
    ''' service's order.
    ''' </summary>
    Private Sub Download_BKP_Position(p As ch.crbonline.crbpartner.BKPNode)
        bkp.Setze_Position(p.number, p.title, p.description, p.hint)
        For cnt = 0 To p.subNodes.Length - 1
            Download_BKP_Position(p.subNodes(cnt))
        Next
    End Sub

    ' --- EKG
    ' ----------------------------------------------
    Public ReadOnly Property EKG_DateiPfad(Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String) As String
        Get
            ' Same last-character swap as BKP_DateiPfad. An empty result from Download_EKG_Datei,
            ' e.g. for an unknown language with year 0, makes Substring throw.
            EKG_DateiPfad = Download_EKG_Datei(Sprache, Versionsjahr, LANLAVIKFolder)
            EKG_DateiPfad = EKG_DateiPfad.Substring(0, EKG_DateiPfad.Length - 1) & "2"
        End Get
    End Property
    ''' <summary>
    ''' The language is checked only when the year has to be resolved. With a given year, any
    ''' language text goes into the name lower-cased and unchecked.
    ''' </summary>
    Private ReadOnly Property Download_EKG_Datei(Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String) As String
        Get
            If Versionsjahr = 0 Then
                ' --- Aktuellstes Versionsjahr ermitteln
                Dim LANLAVIKOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
                Select Case Sprache
                    Case "de" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
                    Case "fr" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
                    Case "it" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
                    Case "en" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.English
                    Case Else
                        Return ""
                End Select
                Dim versionenListe() As Integer = Nothing
                versionenListe = mLANLAVIKOnline.getEKGVersions(LANLAVIKOnlineLanguage)
                If versionenListe Is Nothing OrElse versionenListe.Length = 0 Then Return ""
                For cnt = 0 To versionenListe.Length - 1
                    If versionenListe(cnt) > Versionsjahr Then Versionsjahr = versionenListe(cnt)
                Next
            End If

            ' --- Dateipfad aufbauen
            Dim wsFilen As String
            ' "de" and 2017 give "LANLAVIKde_cce17.cc1".
            wsFilen = "LANLAVIK" & Sprache.ToLower & "_cce" & (Versionsjahr Mod 100).ToString("00") & ".cc1"
            Return IO.Path.Combine(LANLAVIKFolder, wsFilen)
        End Get
    End Property
    ''' <summary>
    ''' Downloads the EKG catalogue into a new clsEKG, with the same year rule as Download_BKP (0
    ''' means newest) and the same production and dialogue outputs.
    ''' </summary>
    Public Function Download_EKG(Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String, Optional MitXMLDatei As Boolean = True) As Integer
        ' Return =  0 - donwload korrekt
        ' Return =  1 - technischer Fehler
        ' Return = -1 - inhaltl. Fehler (z.B. unerlaubte Sprache, Version)

        Dim myErrorTitle As String = "Fehler Download EKG"
        Dim LANLAVIKOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
        Select Case Sprache
            Case "de" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Case "fr" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
            Case "it" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
            Case "en" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.English
            Case Else
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültige Sprache ({0})", Sprache)
                Return -1
        End Select

        If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
            If Versionsjahr = 0 Then
                Dim versionenListe() As Integer = Nothing
                versionenListe = mLANLAVIKOnline.getEKGVersions(LANLAVIKOnlineLanguage)
                If versionenListe Is Nothing OrElse versionenListe.Length = 0 Then
                    ErrorTitle = myErrorTitle
                    ErrorText = "Keine Lizenz vorhanden"
                    Return -1
                End If
                For cnt = 0 To versionenListe.Length - 1
                    If versionenListe(cnt) > Versionsjahr Then Versionsjahr = versionenListe(cnt)
                Next
            End If
            If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültiges Versionsjahr ({0})", Versionsjahr)
                Return -1
            End If
        End If

        Dim webServiceResult As ch.crbonline.crbpartner.EKGStructure
        webServiceResult = mLANLAVIKOnline.downloadEKG(LANLAVIKOnlineLanguage, Versionsjahr)
        If webServiceResult Is Nothing Then
            ErrorTitle = myErrorTitle
            ErrorText = "Problem beim Download."
            Return 1
        Else
            ekg = New clsEKG
            ' EKG passes Nothing as the first argument, where the BKP download passes the
            ' service's description.
            ekg.Setze_Gliederung(Nothing, webServiceResult.title, Sprache, webServiceResult.version, webServiceResult.version)

            For cnt = 0 To webServiceResult.subNodes.Length - 1
                Download_EKG_Position(webServiceResult.subNodes(cnt))
            Next

            Dim wsXmlString As String = ekg.Dok_as_String
            wsXmlString = p_XMLFilestringNotStructured(wsXmlString)

            If Not (My.Application.ProgramWithDialogue) Then
                ' --- Produktion:  Datei "CRBhce17.cc2" als Ch5-Zip-File
                '     Wird als Liste in der LANLAVIK-Online.exe verwendet.
                Dim downloadFilePath As String = EKG_DateiPfad(Sprache, Versionsjahr, LANLAVIKFolder)
                p_CC2File_Save(downloadFilePath, wsXmlString)
                Return 0

            Else

                ' --- Entwicklung
                '     XML-File zur kontrolle speichern.
                If MitXMLDatei Then
                    Dim wsFilen As String = Path.GetFileName(Download_EKG_Datei(Sprache, Versionsjahr, LANLAVIKFolder))
                    System.IO.File.WriteAllText(IO.Path.Combine(LANLAVIKFolder, "(xml)" & wsFilen & ".xml"), wsXmlString)
                Else
                    '* no File *
                End If

                ' --- CC1
                Dim LANLAVIKOnlineFile = Download_EKG_Datei(Sprache, Versionsjahr, LANLAVIKFolder)
                LANLAVIKOnlineFile = LANLAVIKOnlineFile & ".bin"
                mLANLAVIKFileCatalogue.LANLAVIKFileCat_Save(LANLAVIKOnlineFile, wsXmlString)
                Return 0
            End If
        End If
    End Function
    ''' <summary>
    ''' Writes only number, title and hint; the other position fields stay at their defaults.
    ''' Pre-order like the BKP walk, and subNodes must be an array at every node.
    ''' </summary>
    Private Sub Download_EKG_Position(p As ch.crbonline.crbpartner.EKGNode)
        ekg.Setze_Position(p.number, p.title, , p.hint, , , , , , )
        For cnt = 0 To p.subNodes.Length - 1
            Download_EKG_Position(p.subNodes(cnt))
        Next
    End Sub

    ' --- eBKP
    ' ----------------------------------------------
    Public ReadOnly Property eBKP_DateiPfad(eBKPTyp As String, Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String) As String
        Get
            eBKP_DateiPfad = Download_eBKP_Datei(eBKPTyp, Sprache, Versionsjahr, LANLAVIKFolder)
            eBKP_DateiPfad = eBKP_DateiPfad.Substring(0, eBKP_DateiPfad.Length - 1) & "2"
        End Get
    End Property
    ''' <summary>
    ''' Same pattern as Download_BKP_Datei, with eBKP-H mapped to the tag cceb and eBKP-T to cceu,
    ''' and the version lists fetched with 51 or 52.
    ''' </summary>
    Private ReadOnly Property Download_eBKP_Datei(eBKPTyp As String, Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String) As String
        Get
            Dim LANLAVIKOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Select Case Sprache
                Case "de" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
                Case "fr" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
                Case "it" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
                Case "en" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.English
                Case Else
                    Return ""
            End Select

            Dim tmpTyp As String
            Select Case eBKPTyp
                Case "eBKP-H" : tmpTyp = "cceb"
                Case "eBKP-T" : tmpTyp = "cceu"
                Case Else : Return ""
            End Select

            If Versionsjahr = 0 Then
                ' --- Aktuellstes Versionsjahr ermitteln
                Dim versionenListe() As Integer = Nothing
                Select Case eBKPTyp
                    Case "eBKP-H" : versionenListe = mLANLAVIKOnline.getEBKPVersions(51, LANLAVIKOnlineLanguage)
                    Case "eBKP-T" : versionenListe = mLANLAVIKOnline.getEBKPVersions(52, LANLAVIKOnlineLanguage)
                End Select
                If versionenListe Is Nothing OrElse versionenListe.Length = 0 Then Return ""
                For cnt = 0 To versionenListe.Length - 1
                    If versionenListe(cnt) > Versionsjahr Then Versionsjahr = versionenListe(cnt)
                Next
            End If

            Dim wsFilen As String
            wsFilen = "LANLAVIK" & Sprache.ToLower & "_" & tmpTyp & (Versionsjahr Mod 100).ToString("00") & ".cc1"
            Return IO.Path.Combine(LANLAVIKFolder, wsFilen)
        End Get
    End Property
    ''' <summary>
    ''' Downloads eBKP-H or eBKP-T into a new clsEKG stored in the shared ekg field, so any EKG
    ''' loaded before is replaced. Same year rule as Download_BKP. In dialogue mode the position
    ''' codes are checked for ascending order before the document is saved.
    ''' </summary>
    Public Function Download_eBKP(eBKPTyp As String, Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String, Optional MitXMLDatei As Boolean = True) As Integer
        ' Return =  0 - donwload korrekt
        ' Return =  1 - unbekannter Typ
        ' Return = -1 - inhaltl. Fehler (z.B. unerlaubte Sprache, Version)

        Dim myErrorTitle As String = "Fehler Download " & eBKPTyp

        Dim LANLAVIKOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
        Select Case Sprache
            Case "de" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Case "fr" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
            Case "it" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
            Case "en" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.English
            Case Else
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültige Sprache ({0})", Sprache)
                Return -1
        End Select

        ' --- Aktuellstes Versionsjahr ermitteln
        If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
            If Versionsjahr = 0 Then
                Dim versionenListe() As Integer = Nothing
                Select Case eBKPTyp
                    Case "eBKP-H" : versionenListe = mLANLAVIKOnline.getEBKPVersions(51, LANLAVIKOnlineLanguage)
                    Case "eBKP-T" : versionenListe = mLANLAVIKOnline.getEBKPVersions(52, LANLAVIKOnlineLanguage)
                    Case Else : Return 1
                End Select
                If versionenListe Is Nothing OrElse versionenListe.Length = 0 Then
                    ErrorTitle = myErrorTitle
                    ErrorText = "Keine Lizenz vorhanden"
                    Return -1
                End If
                For cnt = 0 To versionenListe.Length - 1
                    If versionenListe(cnt) > Versionsjahr Then Versionsjahr = versionenListe(cnt)
                Next
            End If
        End If

        If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
            ErrorTitle = myErrorTitle
            ErrorText = String.Format("Ungültiges Versionsjahr ({0})", Versionsjahr)
            Return -1
        End If

        Dim webServiceResult As ch.crbonline.crbpartner.eBKP_Structure
        Select Case eBKPTyp
            Case "eBKP-H" : webServiceResult = mLANLAVIKOnline.downloadEBKP(51, LANLAVIKOnlineLanguage, Versionsjahr)
            Case "eBKP-T" : webServiceResult = mLANLAVIKOnline.downloadEBKP(52, LANLAVIKOnlineLanguage, Versionsjahr)
            Case Else : Return 1
        End Select

        If webServiceResult Is Nothing Then
            ErrorTitle = myErrorTitle
            ErrorText = "Problem beim Download."
            Return 1
        Else
            ekg = New clsEKG
            ekg.Setze_Gliederung(webServiceResult.title, webServiceResult.abbreviatedTitle, Sprache, webServiceResult.version, webServiceResult.version)

            For cnt = 0 To webServiceResult.subNodes.Length - 1
                Download_eBKP_Position(webServiceResult.subNodes(cnt))
            Next

            ' The check runs on the filled builder before it is serialised. A wrong order shows a
            ' message box and halts in the debugger, but the save still follows.
            If My.Application.ProgramWithDialogue Then eBKP_TesteCodeReihenfolge(ekg, eBKPTyp, Versionsjahr, LANLAVIKFolder)

            Dim wsXmlString As String = ekg.Dok_as_String
            wsXmlString = p_XMLFilestringNotStructured(wsXmlString)

            If Not (My.Application.ProgramWithDialogue) Then
                ' --- Produktion:  Datei "LANLAVIK<zzz>s17.cc2" als Ch5-Zip-File
                '     Wird als Liste in der LANLAVIK-Online.exe verwendet.
                Dim downloadFilePath As String = eBKP_DateiPfad(eBKPTyp, Sprache, Versionsjahr, LANLAVIKFolder)
                p_CC2File_Save(downloadFilePath, wsXmlString)
                Return 0

            Else

                ' --- Entwicklung
                If MitXMLDatei Then
                    Dim wsFilen As String = Path.GetFileName(Download_eBKP_Datei(eBKPTyp, Sprache, Versionsjahr, LANLAVIKFolder))
                    System.IO.File.WriteAllText(IO.Path.Combine(LANLAVIKFolder, "(xml)" & wsFilen & ".xml"), wsXmlString)
                Else
                    '*** no File ***
                End If

                ' --- CC1
                Dim LANLAVIKOnlineFile = Download_eBKP_Datei(eBKPTyp, Sprache, Versionsjahr, LANLAVIKFolder)
                LANLAVIKOnlineFile = LANLAVIKOnlineFile & ".bin"
                mLANLAVIKFileCatalogue.LANLAVIKFileCat_Save(LANLAVIKOnlineFile, wsXmlString)
                Return 0
            End If
        End If

        Return 0
    End Function
    Private Sub Download_eBKP_Position(p As ch.crbonline.crbpartner.eBKP_Node)

        ' --- Kriterium um Positionen eBKP-T Version 2017 zu übergehen
        If Not (String.IsNullOrEmpty(p.costExamples)) Then Return
        ' Both early returns come before the recursion, so a skipped node takes its whole subtree
        ' with it.
        If (p.referenceQuantities Is Nothing OrElse p.referenceQuantities.Length = 0) Then Return

        Dim HinweistextKosten As String = p.costDefinition
        If String.IsNullOrEmpty(HinweistextKosten) Then HinweistextKosten = Nothing

        Dim HinweistextMenge As String = p.hint
        If String.IsNullOrEmpty(HinweistextMenge) Then HinweistextMenge = Nothing

        Dim Mengeneinheit As String = ekg.Mengeneinheit(p.referenceQuantities(0).unit, , p.referenceQuantities(0).uneceCode)
        Dim Bezugsgrösse As String
        Dim wsRefShort As String = p.referenceQuantities(0).unitReferenceShort
        ' Without a short reference text there is no Bezugsgrösse; the long reference text goes in
        ' front of the quantity hint instead, separated by a blank line. E.g. long text "R" and
        ' hint "H" give "R", LF, LF, "H"; with no hint the result is just "R".
        If String.IsNullOrEmpty(wsRefShort) Then
            Bezugsgrösse = Nothing
            If String.IsNullOrEmpty(HinweistextMenge) Then
                HinweistextMenge = p.referenceQuantities(0).unitReference
            Else
                HinweistextMenge = p.referenceQuantities(0).unitReference & vbLf & vbLf & HinweistextMenge
            End If
        Else
            Bezugsgrösse = ekg.Bezugsgrösse(wsRefShort, p.referenceQuantities(0).unitReference)
        End If

        ' --- 2. Mengeneinheit
        Dim Mengeneinheit_B As String = Nothing
        Dim Bezugsgrösse_B As String = Nothing
        ' A second reference quantity, if present, adds a second unit. Its Bezugsgrösse is set
        ' only when it has a short text, and its long text is otherwise dropped. Any quantity past
        ' the second is ignored.
        If p.referenceQuantities.Length >= 2 Then
            Mengeneinheit_B = ekg.Mengeneinheit(p.referenceQuantities(1).unit, , p.referenceQuantities(1).uneceCode)
            wsRefShort = p.referenceQuantities(1).unitReferenceShort
            If Not String.IsNullOrEmpty(wsRefShort) Then
                Bezugsgrösse_B = ekg.Bezugsgrösse(wsRefShort, p.referenceQuantities(1).unitReference)
            End If
        End If

        ' --- Nummer = Code
        Dim wsNumb As String = p.levelCode

        ekg.Setze_Position(wsNumb, p.title, , HinweistextKosten, Mengeneinheit, HinweistextMenge, Bezugsgrösse, , Mengeneinheit_B, Bezugsgrösse_B)
        ' Children are written after their parent, in service order, under the same skip rules.
        For cnt = 0 To p.subNodes.Length - 1
            Download_eBKP_Position(p.subNodes(cnt))
        Next
    End Sub
    ''' <summary>
    ''' Dialogue-mode check that expands each code to a fixed-width key and halts when a key is not
    ''' greater than the previous one. The listing is written to
    ''' "&lt;type&gt;_V'&lt;year&gt;_Log.txt" in LANLAVIKFolder.
    ''' </summary>
    Private Sub eBKP_TesteCodeReihenfolge(eBKP As clsEKG, eBKPTyp As String, Versionsjahr As Integer, LANLAVIKFolder As String)
        Dim tmpLog, tmpCode As String
        tmpLog = ""
        tmpCode = ""
        Dim x As clsEKG.DokEKG.E_Body = eBKP.Dok.Body
        For i = 0 To x.Position.Length - 1
            Dim wsCode As String = x.Position(i).Code

            ' Codes longer than one character are expanded. The first character stays, then each
            ' dot-separated part is padded to two digits, except the third part, which gets three.
            ' E.g. "C1.2.3" becomes "C0102003"; Val turns a non-numeric part into 0.
            If wsCode.Length > 1 Then
                ' --- Für Programmtest (Reihnfolge Code) Erzeugung eines lange Codes
                tmpLog = tmpLog & wsCode & vbTab
                Dim ss() As String = Split(Mid(wsCode, 2), ".")
                Dim tmp As String = ""
                For j = 0 To UBound(ss)
                    Dim wsLen As String = "00"
                    If j = 2 Then wsLen = "000"
                    tmp = tmp & Val(ss(j)).ToString(wsLen)
                Next
                wsCode = Left(wsCode, 1) & tmp

                tmpLog = tmpLog & wsCode
            Else
                ' A one-character code starts a new block in the log after a blank line and is
                ' compared unchanged.
                tmpLog = tmpLog & vbCrLf & wsCode & vbTab
            End If
            tmpLog = tmpLog & vbTab & x.Position(i).Text & vbCrLf

            ' String comparison with the previous expanded code; an equal code also counts as out
            ' of order. E.g. "C0102003" after "C0102004" triggers the warning.
            If wsCode <= tmpCode Then
                MsgBox("A C H T U N G" & vbCrLf & "Reihenfolge stimmt nicht!", MsgBoxStyle.Critical)
                Debugger.Break()
            End If
            tmpCode = wsCode
        Next
        IO.File.WriteAllText(IO.Path.Combine(LANLAVIKFolder, eBKPTyp & "_V'" & Versionsjahr.ToString & "_Log.txt"), tmpLog)
    End Sub

    ' --- Files OldStyle
    ' ------------------
    Public Function Download_FilesOldStyle(Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String, Optional MitXMLDatei As Boolean = True) As Integer
        ' Return =  0 - donwload korrekt
        ' Return =  1 - technischer Fehler
        ' Return = -1 - inhaltl. Fehler (z.B. unerlaubte Sprache)

        Dim myErrorTitle As String = "Fehler Download Files OldStyle"
        Dim LANLAVIKOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
        Select Case Sprache
            Case "de" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Case "fr" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
            Case "it" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
            Case "en" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.English
            Case Else
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültige Sprache ({0})", Sprache)
                ' An unknown language returns 1 here, where the catalogue downloads return -1.
                Return 1
        End Select

        If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
            ErrorTitle = myErrorTitle
            ErrorText = String.Format("Ungültiges Versionsjahr ({0})", Versionsjahr)
            Return -1
        End If

        ' The four raw files are saved in LANLAVIKFolder under their service names, without
        ' extension, replacing older copies. A file the service does not deliver shows a message
        ' box in every mode, the loop goes on, and the method still returns 0.
        Dim fileNames As String() = {
            "ABO3510",            ' --- Aboverzeichnis
            "PRD2510",            ' --- Verzeichnis Produkte- und Leistungsbeschriebe
            "PRD2520",            ' --- Produkteliste nach Priorität und Produktnorm
            "PRD2550"}            ' --- Übersicht über die Produktnormen
        For Each filename In fileNames
            Dim webServiceResult As Byte() = mLANLAVIKOnline.downloadFile(filename, LANLAVIKOnlineLanguage, Versionsjahr)
            If webServiceResult IsNot Nothing Then
                System.IO.File.WriteAllBytes(IO.Path.Combine(LANLAVIKFolder, filename), webServiceResult)
            Else
                MsgBox("Die Datei [" & filename & "] ist fehlerhaft oder nicht vorhanden.", MsgBoxStyle.Critical)
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Writes MEH2510.txt in LANLAVIKFolder with one line per unit of measure,
    ''' "symbol&lt;TAB&gt;symbolNPK&lt;TAB&gt;title". Lines are separated by CR-LF, with no line
    ''' break after the last one.
    ''' </summary>
    Public Function Download_OldFile_MEH2510(Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String, Optional MitXMLDatei As Boolean = True) As Integer
        ' Return =  0 - donwload korrekt
        ' Return =  1 - technischer Fehler
        ' Return = -1 - inhaltl. Fehler (z.B. unerlaubte Sprache)

        Dim myErrorTitle As String = "Fehler Download MEH2510 OldStyle"
        Dim LANLAVIKOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
        Select Case Sprache
            Case "de" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Case "fr" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
            Case "it" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
            Case "en" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.English
            Case Else
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültige Sprache ({0})", Sprache)
                Return 1
        End Select

        If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
            ErrorTitle = myErrorTitle
            ErrorText = String.Format("Ungültiges Versionsjahr ({0})", Versionsjahr)
            Return -1
        End If

        Dim downloadFilename As String = "MEH2510"
        Dim localFilename As String = downloadFilename & ".txt"
        mLANLAVIKOnline.downloadFile(downloadFilename, LANLAVIKOnlineLanguage, Versionsjahr)
        ' The file content comes from getUnitsOfMeasure; a Nothing reply shows a message box and
        ' still returns 0.
        Dim webServiceResult As ch.crbonline.crbpartner.UnitOfMeasure() = mLANLAVIKOnline.getUnitsOfMeasure(LANLAVIKOnlineLanguage, Versionsjahr)
        If Not (webServiceResult Is Nothing) Then
            Dim wsPfadn As String = IO.Path.Combine(LANLAVIKFolder, localFilename)
            Dim tmpString As String = ""
            For Each x In webServiceResult
                If tmpString <> "" Then tmpString = tmpString & vbCrLf
                tmpString = tmpString & x.symbol & vbTab & x.symbolNPK & vbTab & x.title
            Next
            System.IO.File.WriteAllText(wsPfadn, tmpString)
        Else
            MsgBox("Die Datei [" & localFilename & "] ist fehlerhaft oder nicht vorhanden.", MsgBoxStyle.Critical)
        End If

        Return 0
    End Function

    ' --- All Files OldStyle
    ' ------------------
    Public Function Download_AllFilesOldStyle(Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String, SubFolder As String) As Integer
        ' Return =  0 - donwload korrekt
        ' Return =  1 - technischer Fehler
        ' Return = -1 - inhaltl. Fehler (z.B. unerlaubte Sprache)
        ' Return = -2 - Ordner bereits vorhanden.

        Dim myErrorTitle As String = "Fehler Download AllFiles OldStyle"
        Dim LANLAVIKOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
        Select Case Sprache
            Case "de" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Case "fr" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
            Case "it" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
            Case "en" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.English
            Case Else
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültige Sprache ({0})", Sprache)
                Return 1
        End Select

        If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
            ErrorTitle = myErrorTitle
            ErrorText = String.Format("Ungültiges Versionsjahr ({0})", Versionsjahr)
            Return -1
        End If

        ' The target is LANLAVIKFolder\SubFolder and must not exist yet. An existing folder
        ' returns -2 before anything is downloaded, so an earlier download in it is not
        ' overwritten.
        Dim newPathForDownload As String = IO.Path.Combine(LANLAVIKFolder, SubFolder)
        If IO.Directory.Exists(newPathForDownload) Then
            ErrorTitle = myErrorTitle
            ErrorText = String.Format("Ordner:  {0}", newPathForDownload) & vbCrLf &
                        "Der Ordner ist bereits vorhanden."
            Return -2
        End If

        ' The folder is created before the service call. If that call throws, the empty folder
        ' stays, and a retry with the same SubFolder then returns -2.
        IO.Directory.CreateDirectory(newPathForDownload)
        Dim webServiceResult As ch.crbonline.crbpartner.LANLAVIKFile() =
            mLANLAVIKOnline.downloadAllFiles(LANLAVIKOnlineLanguage, Versionsjahr)

        ' Each returned file is written under its own name, with its bytes unchanged.
        For Each x In webServiceResult
            System.IO.File.WriteAllBytes(IO.Path.Combine(newPathForDownload, x.name), x.contents)
        Next

        Return 0
    End Function

    ' --- Files OldStyle (SIATEST)
    ' ----------------------------
    Public Function Download_FilesOldStyle_SIATEST(Sprache As String, Versionsjahr As Integer, LANLAVIKFolder As String) As Integer
        ' Return =  0 - donwload korrekt
        ' Return =  1 - technischer Fehler
        ' Return = -1 - inhaltl. Fehler (z.B. unerlaubte Sprache)

        Dim myErrorTitle As String = "Fehler Download Files OldStyle SIATEST"
        Dim LANLAVIKOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
        Select Case Sprache
            Case "de" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Case "fr" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
            Case "it" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
            Case "en" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.English
            Case Else
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültige Sprache ({0})", Sprache)
                Return 1
        End Select

        If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
            ErrorTitle = myErrorTitle
            ErrorText = String.Format("Ungültiges Versionsjahr ({0})", Versionsjahr)
            Return -1
        End If

        ' The second archive's name follows the language: "SIATEST_NPK.zip" for de and en,
        ' "SIATEST_CAN.zip" for fr, "SIATEST_CPN.zip" for it.
        Dim fileNames = {"Win_SIATEST.zip", "SIATEST_NPK.zip"}
        If LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais Then
            fileNames(1) = fileNames(1).Replace("NPK", "CAN")
        End If
        If LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano Then
            fileNames(1) = fileNames(1).Replace("NPK", "CPN")
        End If

        ' Same saving and message-box handling as Download_FilesOldStyle: a missing file does not
        ' stop the loop, and the result is 0.
        For Each filename In fileNames
            Dim webServiceResult As Byte() =
                mLANLAVIKOnline.downloadFile(filename, LANLAVIKOnlineLanguage, Versionsjahr)

            If webServiceResult IsNot Nothing Then
                System.IO.File.WriteAllBytes(IO.Path.Combine(LANLAVIKFolder, filename), webServiceResult)
            Else
                MsgBox("Die Datei [" & filename & "] ist fehlerhaft oder nicht vorhanden.", MsgBoxStyle.Critical)
            End If
        Next

        Return 0
    End Function
    ''' <summary>
    ''' Downloads a ZIP archive by name and extracts one entry into CopyTo. The codes used are 1 for
    ''' the language (English is not accepted), 2 for the year, 3 for a failed download and 4 for a
    ''' missing entry.
    ''' </summary>
    Public Function Download_SIATEST_Katalogsdatei(ZIPFilename As String, Filename As String, Sprache As String, Versionsjahr As Integer, CopyTo As String) As Integer
        ' Return =  0 - donwload korrekt
        ' Return =  1 - technischer Fehler
        ' Return = -1 - inhaltl. Fehler (z.B. unerlaubte Sprache)

        Dim myErrorTitle As String = "Fehler Download SIATEST-Katalogsdatei"

        Dim LANLAVIKOnlineLanguage As ch.crbonline.crbpartner.TLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
        Select Case Sprache
            Case "de" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Deutsch
            Case "fr" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Francais
            Case "it" : LANLAVIKOnlineLanguage = ch.crbonline.crbpartner.TLanguage.Italiano
            Case Else
                ErrorTitle = myErrorTitle
                ErrorText = String.Format("Ungültige Sprache ({0})", Sprache)
                Return 1
        End Select
        If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
            ErrorTitle = myErrorTitle
            ErrorText = String.Format("Ungültiges Versionsjahr ({0})", Versionsjahr)
            Return 2
        End If

        ' Zip-File downloaden
        Dim webServiceResult As Byte() =
            mLANLAVIKOnline.downloadFile(ZIPFilename, LANLAVIKOnlineLanguage, Versionsjahr)

        If webServiceResult Is Nothing Then
            ErrorTitle = myErrorTitle
            ErrorText = "Problem beim Download."
            Return 3
        Else
            ' Extract Katalogdatei
            Dim pathDestPath = IO.Path.Combine(CopyTo, Filename)
            ' ExtractToFile without an overwrite flag throws if the target exists, so an old copy
            ' is deleted first. That copy is then gone even when the entry turns out to be
            ' missing.
            If IO.File.Exists(pathDestPath) Then IO.File.Delete(pathDestPath)

            ' The archive is read from memory, so only the one extracted entry is written to disk.
            Using zippedStream = New MemoryStream(webServiceResult)
                Using archive = New System.IO.Compression.ZipArchive(zippedStream, IO.Compression.ZipArchiveMode.Read)
                    ' GetEntry matches the entry's full path inside the archive, so Filename must
                    ' include any folder part of the entry name.
                    Dim entry = archive.GetEntry(Filename)
                    If entry IsNot Nothing Then

                        entry.ExtractToFile(pathDestPath)

                    Else
                        ErrorTitle = myErrorTitle
                        ErrorText = String.Format("Problem beim Expandieren. ({0} nicht vorhanden)", Filename)
                        Return 4
                    End If
                End Using
            End Using
        End If

        ' OK
        Return 0
    End Function

    ' --- Lizenzierung
    ' ------------------
    ' ------------------------------------------------------------------------------
    Public Function Licence_Info(customerID As String, licenseID As String, ByRef Info As String) As Integer
        ' --- Returncode = 0:  OK
        '                 1:  Fehler Download 
        '                99:  catch-Fehler
        Try
            ' --- Dieser Positions-Block ist identisch bei  "clsLANLAVIKOnline.vb"
            '     Lizenzierung  und  Download  und Lizenzierung
            ' ---------------------------------------------------------------------
            mLANLAVIKLicence = New ch.crbonline.connect.LicenceService17
            If mUseDefaultCredentials Then mLANLAVIKLicence.UseDefaultCredentials = True
            ' ---------------------------------------------------------------------

            ' --- Info holen
            Dim x As ch.crbonline.connect.LicenceInfo = mLANLAVIKLicence.getLicenceInfo(customerID, licenseID)

            If x Is Nothing Then
                ErrorTitle = "Fehler Lizenz-Information"
                ErrorText = String.Format("Kein Zugriff auf diese Lizenz [getLicenceInfo]")
                Return -1
            End If

            ' --- 3. Text der Information bilden
            Dim myInfo As New Text.StringBuilder
            ' The text is in INI style with the sections [Customer], [Licence], [Quantities] and
            ' [Rights], each holding key=value lines. Quantities has one line per language, and
            ' Rights one "product=chapter<TAB>usage" line per right.
            myInfo.AppendLine("[Customer]")
            myInfo.AppendLine("ID=" & x.CustomerID)
            myInfo.AppendLine("FirstName=" & x.CustomerFirstName)
            myInfo.AppendLine("LastName=" & x.CustomerLastName)
            myInfo.AppendLine("Address=" & x.CustomerAddress)
            myInfo.AppendLine("City=" & x.CustomerCity)
            myInfo.AppendLine("ZIP=" & x.CustomerZIP)
            myInfo.AppendLine("Country=" & x.CustomerCountry)
            myInfo.AppendLine("[Licence]")
            myInfo.AppendLine("ValidFrom=" & x.ValidFrom.ToString(mFormat_Datum))
            myInfo.AppendLine("ValidUntil=" & x.ValidUntil.ToString(mFormat_Datum))
            myInfo.AppendLine("State=" & x.State.ToString)
            myInfo.AppendLine("LicenceClass=" & x.LicenceClass.ToString)
            myInfo.AppendLine("[Quantities]")
            For Each qty In x.Quantities
                myInfo.AppendLine(qty.Language & "=" & qty.Value.ToString)
            Next
            myInfo.AppendLine("[Rights]")
            For Each rou In x.Rights
                myInfo.AppendLine(rou.Product & "=" & rou.Chapter & vbTab & rou.UsageType.ToString)
            Next
            Info = myInfo.ToString

            ' --- Return = OK
            Return 0

        Catch ex As Exception
            ' Any exception returns 99 with its message in ErrorText; dialogue mode shows the
            ' message in a box first.
            If My.Application.ProgramWithDialogue Then
                MsgBox("ERR: " & ex.Message)
            End If
            ErrorTitle = "Fehler Lizenzierung LANLAVIK-Online - Information"
            ErrorText = String.Format("Fehler [getLicenceInfo] : " & vbCrLf & ex.Message)
            Return 99
        Finally
            ' --- Dieser Positions-Block ist identisch bei  "clsLANLAVIKOnline.vb"
            '     Lizenzierung  und  Download  und Lizenzierung
            ' ---------------------------------------------------------------------
            mLANLAVIKLicence = Nothing
            ' ---------------------------------------------------------------------
        End Try
    End Function
    ''' <summary>
    ''' Fetches the unlock info and signature for the WorkstationID property and stores them in
    ''' TempFolder as "CRBlui&lt;licenseNr&gt;.cl1" and "CRBsig&lt;licenseNr&gt;.cl1", the pair
    ''' Create_NPKLizenzierung later reads. Returns 0 on success, 1 for service code 100 or a failed
    ''' save, and 99 for an exception.
    ''' </summary>
    Public Function Customer_Register(customerID As String, licenseID As String, licenseNr As String) As Integer
        ' --- Returncode = 0:  OK
        '                 1:  Fehler Download 
        '                99:  catch-Fehler
        Try
            ' --- Dieser Positions-Block ist identisch bei  "clsLANLAVIKOnline.vb"
            '     Lizenzierung  und  Download  und Lizenzierung
            ' ---------------------------------------------------------------------
            mLANLAVIKLicence = New ch.crbonline.connect.LicenceService17
            If mUseDefaultCredentials Then mLANLAVIKLicence.UseDefaultCredentials = True
            ' ---------------------------------------------------------------------

            ' --- Unlock-File (LUI + Sig) holen
            Dim luiString, sigString As String
            luiString = Nothing
            sigString = Nothing
            ' The service fills luiString and sigString through ByRef parameters. WorkstationID
            ' must be set on this instance beforehand.
            Dim ReturnCode As Integer = mLANLAVIKLicence.getLicenceUnlockInfo(customerID, licenseID, WorkstationID, luiString, sigString)
            ' Only code 100 is treated as an error at this point.
            If ReturnCode = 100 Then     ' --- unused license has been blocked
                ErrorTitle = "Fehler Lizenzierung LANLAVIK-Online"
                ErrorText = String.Format("Unkorrekte Kundennummer ({0}) oder Lizenznummer ({1}).", customerID, licenseID)
                Return 1
            End If

            ' --- Dateien schreiben
            If My.Application.ProgramWithDialogue Then
                Dim fnLui As String = String.Format("CRBlui{0}.cl1", licenseNr.ToString)
                System.IO.File.WriteAllText(IO.Path.Combine(TempFolder, "(xml)" & fnLui & ".xml"), luiString)

                Dim fnSig As String = String.Format("CRBsig{0}.cl1", licenseNr.ToString)
                System.IO.File.WriteAllText(IO.Path.Combine(TempFolder, "(xml)" & fnSig & ".txt"), sigString)
            End If

            ' --- LANLAVIK-Online:  License-File speichern und loggin
            '     Bemerkung:  Serialisiertes Object ins XML-File.
            ' ------------------------------------------------------------------------------
            Dim LuiFileName As String = String.Format("CRBlui{0}.cl1", licenseNr.ToString)
            Dim SigFileName As String = String.Format("CRBsig{0}.cl1", licenseNr.ToString)
            Dim tmpLuiKatalog As String = System.IO.Path.Combine(TempFolder, LuiFileName)
            Dim tmpSigKatalog As String = System.IO.Path.Combine(TempFolder, SigFileName)

            ' The old files are removed first, so after a failed save no older licence file with
            ' that number remains.
            If IO.File.Exists(tmpLuiKatalog) Then IO.File.Delete(tmpLuiKatalog)
            If IO.File.Exists(tmpSigKatalog) Then IO.File.Delete(tmpSigKatalog)

            Dim ReturnCode_luiString As Integer = mLANLAVIKFileLicence.LANLAVIKFileLic_Save(tmpLuiKatalog, luiString)
            Dim ReturnCode_sigString As Integer = mLANLAVIKFileLicence.LANLAVIKFileLic_Save(tmpSigKatalog, sigString)
            ' If either save fails the result is 1, and the other file may already have been
            ' written.
            If ReturnCode_luiString <> 0 Or ReturnCode_sigString <> 0 Then
                ErrorTitle = "Fehler Lizenzierung LANLAVIK-Online"
                ErrorText = String.Format("Fehler beim Speichern der LUI-Datei.")
                Return 1
            End If

            ' --- Return = OK
            Return 0

        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then
                MsgBox("ERR: " & ex.Message)
            End If
            ErrorTitle = "Fehler Lizenzierung LANLAVIK-Online"
            ErrorText = String.Format("Fehler [getLicenceUnlockInfo] : " & vbCrLf & ex.Message)
            Return 99

        Finally
            ' --- Dieser Positions-Block ist identisch bei  "clsLANLAVIKOnline.vb"
            '     Lizenzierung  und  Download  und Lizenzierung
            ' ---------------------------------------------------------------------
            mLANLAVIKLicence = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Signs the WorkstationID property off for the given licence. Only an exception gives a result
    ''' other than 0, namely 99.
    ''' </summary>
    Public Function Unregister(customerID As String, licenseID As String) As Integer
        ' --- Returncode = 0:  OK
        '                 1:  Fehler Download 
        '                99:  catch-Fehler
        Try
            ' --- Dieser Positions-Block ist identisch bei  "clsLANLAVIKOnline.vb"
            '     Lizenzierung  und  Download  und Lizenzierung
            ' ---------------------------------------------------------------------
            mLANLAVIKLicence = New ch.crbonline.connect.LicenceService17
            If mUseDefaultCredentials Then mLANLAVIKLicence.UseDefaultCredentials = True
            ' ---------------------------------------------------------------------

            ' --- Abmelden
            mLANLAVIKLicence.unSubscribeWorkStation(customerID, licenseID, WorkstationID)

            ' --- Return = OK
            Return 0

        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then
                MsgBox("ERR: " & ex.Message)
            End If
            ErrorTitle = "Fehler Lizenzierung LANLAVIK-Online"
            ErrorText = String.Format("Fehler [unSubscribeWorkStation] : " & vbCrLf & ex.Message)
            Return 99
        Finally
            ' --- Dieser Positions-Block ist identisch bei  "clsLANLAVIKOnline.vb"
            '     Lizenzierung  und  Download  und Lizenzierung
            ' ---------------------------------------------------------------------
            mLANLAVIKLicence = Nothing
            ' ---------------------------------------------------------------------
        End Try
    End Function
    ''' <summary>
    ''' Fills WS_Id with the IDs of the subscribed workstations and returns their count; e.g. three
    ''' workstations resize WS_Id to three entries and return 3. A Nothing or empty reply, or any
    ''' exception, returns 0 and leaves WS_Id as it was.
    ''' </summary>
    Public Function RegisteredWorkstations(customerID As String, licenseID As String, ByRef WS_Id() As String) As Integer
        ' --- Returncode = Anzahl registrierte Arbeitsstationen
        '                99:  catch-Fehler
        Try
            ' --- Dieser Positions-Block ist identisch bei  "clsLANLAVIKOnline.vb"
            '     Lizenzierung  und  Download  und Lizenzierung
            ' ---------------------------------------------------------------------
            mLANLAVIKLicence = New ch.crbonline.connect.LicenceService17
            If mUseDefaultCredentials Then mLANLAVIKLicence.UseDefaultCredentials = True
            ' ---------------------------------------------------------------------

            ' --- Registrierte Arbeitsstationen ermitteln
            Dim AktiveWorkstations() As ch.crbonline.connect.WorkStation
            AktiveWorkstations = mLANLAVIKLicence.getSubscribedWorkStations(customerID, licenseID)

            If AktiveWorkstations Is Nothing Then
                MsgBox("Kein Zugriff auf 'getSubscribedWorkStations'.", MsgBoxStyle.Critical)
                ' Return Nothing in an Integer function gives 0. The message box appears in every
                ' mode, not only in dialogue mode.
                Return Nothing
            End If
            If AktiveWorkstations.Length = 0 Then
                Return Nothing
            End If

            ' ReDim Preserve also works on a Nothing array and keeps old entries up to the new
            ' size.
            ReDim Preserve WS_Id(AktiveWorkstations.Length - 1)
            For i = 0 To AktiveWorkstations.Length - 1
                WS_Id(i) = AktiveWorkstations(i).id
            Next

            ' --- OK
            Return AktiveWorkstations.Length

        Catch
            Return 0

        Finally
            ' --- Dieser Positions-Block ist identisch bei  "clsLANLAVIKOnline.vb"
            '     Lizenzierung  und  Download  und Lizenzierung
            ' ---------------------------------------------------------------------
            mLANLAVIKLicence = Nothing
        End Try
    End Function

    ' --- Logon-Logoff
    ' ------------------
    ' ------------------------------------------------------------------------------
    Public Function Connect(file_lui As String, file_sig As String, workstationID As String) As Integer
        ' Logs this instance in with a licence and signature pair after checking that the licence
        ' belongs to workstationID. Returns 0 on success, 1 for another workstation, 2 when the
        ' login returns a non-zero code, which is kept in ErrorText, and 99 for any exception,
        ' which sets no error text.
        Dim luiString As String
        Dim sigString As String
        Try
            luiString = mLANLAVIKFileLicence.LANLAVIKFileLic_Load(file_lui)
            sigString = mLANLAVIKFileLicence.LANLAVIKFileLic_Load(file_sig)

            ' An unreadable licence yields "" here, so the comparison fails for any non-empty
            ' workstationID.
            Dim x As String = p_GetWorkstationID(luiString)
            If (x <> workstationID) Then
                ErrorTitle = "Fehler beim Verbinden mit LANLAVIK-Online"
                ErrorText = "Unkorrekte Workstation-ID."
                Return 1
            End If

            ' --- Login LANLAVIK-Online
            Dim ReturnCode As Integer
            ' The login is made on this instance's proxy, so the session belongs to it; Disconnect
            ' logs it out again.
            ReturnCode = mLANLAVIKOnline.loginWithLicenceUnlockInfo(luiString, sigString)

            If ReturnCode <> 0 Then
                ErrorTitle = "Fehler beim Login (LUI/SIG)"
                ErrorText = ReturnCode.ToString
                Return 2
            End If

            Return 0

        Catch ex As Exception
            Return 99
        End Try
    End Function
    ''' <summary>
    ''' Reads the text of licenceunlockinfo/licence/workstation below the document root. Malformed
    ''' XML and a missing node both give "", because InnerText on the Nothing node throws inside the
    ''' Try.
    ''' </summary>
    Private Function p_GetWorkstationID(luiString As String) As String
        Try
            ' --- Einschränkung auf LANLAVIK-Arbeitsstation  XML --> WS-ID
            Dim luiXML As New Xml.XmlDocument
            luiXML.LoadXml(luiString)
            Return luiXML.SelectSingleNode("licenceunlockinfo/licence/workstation").InnerText.ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Errors during logout are ignored, so the call also returns quietly when no session exists.
    ''' </summary>
    Public Sub Disconnect()
        Try
            mLANLAVIKOnline.logout()
        Catch
        End Try
    End Sub

    ' --- Abmelden einer Arbeitsstation
    ' ------------------
    ' ------------------------------------------------------------------------------
    Public Function SubscribeWorkstation(customerID As String, licenseID As String, licenseNr As String, workstationID As String, workstationNr As Integer) As Integer
        ' --- Returncode = 0:  OK
        '                 1:  Fehler Download 
        '                99:  catch-Fehler
        Try
            ' --- Dieser Positions-Block ist identisch bei  "clsLANLAVIKOnline.vb"
            '     Lizenzierung  und  Download  und Lizenzierung
            ' ---------------------------------------------------------------------
            mLANLAVIKLicence = New ch.crbonline.connect.LicenceService17
            If mUseDefaultCredentials Then mLANLAVIKLicence.UseDefaultCredentials = True
            ' ---------------------------------------------------------------------

            ' --- Unlock-File (LUI + SIG) holen
            Dim luiString, sigString As String
            luiString = Nothing
            sigString = Nothing
            ' Code 0: the pair is saved when workstationNr > 0. Code 100: wrong customer or
            ' licence number. Code 1: the workstation limit is reached, and ErrorText lists the
            ' subscribed IDs. Any other code returns 0 without writing files.
            Dim ReturnCode As Integer = mLANLAVIKLicence.getLicenceUnlockInfo(customerID, licenseID, workstationID, luiString, sigString)

            If ReturnCode = 0 Then
                ' A workstationNr of 0 or less still registers the workstation with the service,
                ' but no local files are stored.
                If workstationNr > 0 Then
                    ' --- LANLAVIK-Online:  License-File speichern (mit WS-Nummer)
                    '   Bemerkung:  Serialisiertes Object ins XML-File.
                    '-------------------------------------------------------------------------------
                    Dim wsFn_lui As String = String.Format("CRBwslic_{0}_lui{1}.cl1", workstationNr.ToString, licenseNr.ToString)
                    ' The names carry both numbers: workstation 3 and licence 1234 give
                    ' "CRBwslic_3_lui1234.cl1" and "CRBwslic_3_sig1234.cl1" in LANLAVIKFolder.
                    Dim wsFn_sig As String = String.Format("CRBwslic_{0}_sig{1}.cl1", workstationNr.ToString, licenseNr.ToString)
                    Dim tmpLuiKatalog As String = System.IO.Path.Combine(LANLAVIKFolder, wsFn_lui)
                    Dim tmpSigKatalog As String = System.IO.Path.Combine(LANLAVIKFolder, wsFn_sig)

                    If IO.File.Exists(tmpLuiKatalog) Then IO.File.Delete(tmpLuiKatalog)
                    If IO.File.Exists(tmpSigKatalog) Then IO.File.Delete(tmpSigKatalog)

                    Dim ReturnCode_luiString As Integer = mLANLAVIKFileLicence.LANLAVIKFileLic_Save(tmpLuiKatalog, luiString)
                    Dim ReturnCode_sigString As Integer = mLANLAVIKFileLicence.LANLAVIKFileLic_Save(tmpSigKatalog, sigString)
                    If ReturnCode_luiString <> 0 Or ReturnCode_sigString <> 0 Then
                        ErrorTitle = "Fehler Lizenzierung LANLAVIK-Online"
                        ErrorText = String.Format("Fehler beim Speichern der LUI-Datei.") &
                                    vbCrLf & "FileLUI = " & wsFn_lui &
                                    vbCrLf & "FileSIG = " & wsFn_sig
                        Return 1
                    End If
                End If

                Return 0
            End If
            If ReturnCode = 100 Then
                ' --- unused license has been blocked
                ErrorTitle = "Fehler Lizenzierung LANLAVIK-Online"
                ErrorText = String.Format("Unkorrekte Kundennummer ({0}) oder Lizenznummer ({1}).", customerID, licenseID)
                Return 1
            End If


            If ReturnCode = 1 Then
                ' --- WorkStation ist beim customer unbekannt aber für licenceID konnte ein LUI getsellt werden 
                Dim AktiveWorkstations() As ch.crbonline.connect.WorkStation
                AktiveWorkstations = mLANLAVIKLicence.getSubscribedWorkStations(customerID, licenseID)

                Dim AW_IDs As String
                ' IDs are joined with CR-LF; a Nothing reply shows "?" instead.
                If AktiveWorkstations IsNot Nothing Then
                    AW_IDs = Nothing
                    For Each x In AktiveWorkstations
                        If AW_IDs IsNot Nothing Then AW_IDs = AW_IDs & vbCrLf
                        AW_IDs = AW_IDs & x.id
                    Next
                Else
                    AW_IDs = "?"
                End If

                Dim customerLizenzNr As String
                ' Only the first four characters of licenseID are shown, e.g. "12345678" appears
                ' as "1234...". A shorter ID makes Substring throw, and "(?)" is shown instead.
                Try
                    customerLizenzNr = String.Format("(Kundennummer = {0}, Lizenznummer = {1}...)", customerID, licenseID.Substring(0, 4))
                Catch ex As Exception
                    customerLizenzNr = "(?)"
                End Try

                ErrorTitle = "LANLAVIK-Online:  Lizenzierung Arbeitsstationen"
                ErrorText = "Die Anzahl der möglichen Arbeitsstationen ist überschritten." & vbCrLf &
                            customerLizenzNr & vbCrLf & vbCrLf &
                            "Aktuell angemeldete Arbeitsstationen:" & vbCrLf &
                            AW_IDs
                Return 1    ' --- max. flows reached
            End If

            ' --- OK
            Return 0

        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then
                MsgBox("ERR: " & ex.Message)
            End If
            ErrorTitle = "Fehler Lizenzierung LANLAVIK-Online"
            ErrorText = String.Format("Fehler [getLicenceUnlockInfo] : " & vbCrLf & ex.Message)
            Return 99

        Finally
            ' --- Dieser Positions-Block ist identisch bei  "clsLANLAVIKOnline.vb"
            '     Lizenzierung  und  Download  und Lizenzierung
            ' ---------------------------------------------------------------------
            mLANLAVIKLicence = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Signs workstationID off at the service, then deletes the local pair that
    ''' SubscribeWorkstation wrote for the same workstation and licence numbers. If the service call
    ''' throws, the files stay and 99 is returned.
    ''' </summary>
    Public Function UnsubscribeWorkstation(customerID As String, licenseID As String, licenseNr As String, workstationID As String, workstationNr As Integer) As Integer
        ' --- Returncode = 0:  OK
        '                 1:  Fehler Download 
        '                99:  catch-Fehler
        Try
            ' --- Dieser Positions-Block ist identisch bei  "clsLANLAVIKOnline.vb"
            '     Lizenzierung  und  Download  und Lizenzierung
            ' ---------------------------------------------------------------------
            mLANLAVIKLicence = New ch.crbonline.connect.LicenceService17
            If mUseDefaultCredentials Then mLANLAVIKLicence.UseDefaultCredentials = True
            ' ---------------------------------------------------------------------

            ' --- Unlock-File (LUI + Sig) holen
            '     Leeres LUI löschen
            ' ------------------------------------------------------------------------------
            mLANLAVIKLicence.unSubscribeWorkStation(customerID, licenseID, workstationID)

            ' --- LANLAVIK-Online:  License-File (LUI + SIG) löschen
            ' ------------------------------------------------------------------------------
            If workstationNr > 0 Then
                Dim wsFn_lui As String = String.Format("CRBwslic_{0}_lui{1}.cl1", workstationNr.ToString, licenseNr.ToString)
                Dim wsFn_sig As String = String.Format("CRBwslic_{0}_sig{1}.cl1", workstationNr.ToString, licenseNr.ToString)
                Dim tmpLuiKatalog As String = System.IO.Path.Combine(LANLAVIKFolder, wsFn_lui)
                Dim tmpSigKatalog As String = System.IO.Path.Combine(LANLAVIKFolder, wsFn_sig)
                If IO.File.Exists(tmpLuiKatalog) Then IO.File.Delete(tmpLuiKatalog)
                If IO.File.Exists(tmpSigKatalog) Then IO.File.Delete(tmpSigKatalog)
            End If

            ' --- Return = OK
            Return 0

        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then
                MsgBox("ERR: " & ex.Message)
            End If
            ErrorTitle = "Fehler Lizenzierung LANLAVIK-Online"
            ErrorText = String.Format("Fehler [unSubscribeWorkStation] : " & vbCrLf & ex.Message)
            Return 99
        Finally
            ' --- Dieser Positions-Block ist identisch bei  "clsLANLAVIKOnline.vb"
            '     Lizenzierung  und  Download  und Lizenzierung
            ' ---------------------------------------------------------------------
            mLANLAVIKLicence = Nothing
            ' ---------------------------------------------------------------------
        End Try
    End Function
    ''' <summary>
    ''' Appends one "licenseNr&lt;TAB&gt;id" line per subscribed workstation to the caller's
    ''' StringBuilder, which must not be Nothing. Reusing one builder across several licences
    ''' collects all of them. A Nothing reply adds nothing and still returns 0.
    ''' </summary>
    Public Function SubscribedWorkstations(customerID As String, licenseID As String, licenseNr As String, ByRef sb As Text.StringBuilder) As Integer

        ' --- Anmeldung Arbeitsstationen
        ' ------------------
        ' ------------------------------------------------------------------------------
        ' --- Returncode = 0:  OK
        '                99:  catch-Fehler
        Try
            ' --- Dieser Positions-Block ist identisch bei  "clsLANLAVIKOnline.vb"
            '     Lizenzierung  und  Download  und Lizenzierung
            ' ---------------------------------------------------------------------
            mLANLAVIKLicence = New ch.crbonline.connect.LicenceService17
            If mUseDefaultCredentials Then mLANLAVIKLicence.UseDefaultCredentials = True
            ' ---------------------------------------------------------------------

            ' --- Registrierte Arbeitsstationen ermitteln
            Dim AktiveWorkstations() As ch.crbonline.connect.WorkStation
            AktiveWorkstations = mLANLAVIKLicence.getSubscribedWorkStations(customerID, licenseID)
            If AktiveWorkstations IsNot Nothing Then
                ' --- Format:  "Lizenznummer"    TAB    "Arbeitsstation"
                For Each x In AktiveWorkstations
                    sb.AppendLine(licenseNr & vbTab & x.id)
                Next
            End If

            ' --- OK
            Return 0

        Catch ex As Exception
            ErrorTitle = "Fehler Lizenzierung LANLAVIK-Online"
            ErrorText = String.Format("Fehler [getSubscribedWorkStations] : " & vbCrLf & ex.Message)
            Return 99

        Finally
            ' --- Dieser Positions-Block ist identisch bei  "clsLANLAVIKOnline.vb"
            '     Lizenzierung  und  Download  und Lizenzierung
            ' ---------------------------------------------------------------------
            mLANLAVIKLicence = Nothing
        End Try
    End Function

    ' --- Support
    ' ------------------
    Private Function p_XMLFilestringNotStructured(XMLFileString As String) As String
        ' Removes every CR-LF together with the run of spaces after it and leaves all other text
        ' unchanged. E.g. "<a>", CR-LF, "  <b/>", CR-LF, "</a>" becomes "<a><b/></a>". It works on
        ' raw text, so the same happens inside element text; a bare LF and tabs are kept.
        Dim sb As New Text.StringBuilder(XMLFileString.Length)
        Dim iStart As Integer = 1
        While True
            ' Positions are 1-based, as InStr and Mid expect; a result of 0 means no further
            ' CR-LF, and the rest is copied as it is.
            Dim iCRLF As Integer = InStr(iStart, XMLFileString, vbCrLf)
            If iCRLF = 0 Then
                sb.Append(Mid(XMLFileString, iStart))
                Return sb.ToString
            Else
                sb.Append(Mid(XMLFileString, iStart, iCRLF - iStart))
                iStart = iCRLF + 2
                ' Skips the spaces that follow the line break, so the next copy starts at the
                ' first other character.
                While iStart < XMLFileString.Length
                    If Mid(XMLFileString, iStart, 1) = " " Then
                        iStart = iStart + 1
                    Else
                        Exit While
                    End If
                End While
            End If
        End While
    End Function
    ''' <summary>
    ''' Writes Content into a new ZIP archive with one entry named "f", replacing any file already
    ''' at FilePath, then overwrites the first four bytes of the file with "CC2 ".
    ''' </summary>
    Private Sub p_CC2File_Save(FilePath As String, Content As String)

        Try
            ' --- Content speichern
            ' -----------------------------------------------------------
            Using fsO As New IO.FileStream(FilePath, IO.FileMode.Create)
                ' The archive has to be closed before the header is patched. The ZIP writer only
                ' finishes the file, including its central directory, when it is disposed.
                Using zip As New System.IO.Compression.ZipArchive(fsO, IO.Compression.ZipArchiveMode.Create)
                    Dim newFile As System.IO.Compression.ZipArchiveEntry = zip.CreateEntry("f")
                    Using sw As New IO.BinaryWriter(newFile.Open())
                        ' Encoding.UTF8.GetBytes adds no byte-order mark, so the entry holds just
                        ' the UTF-8 text.
                        Dim bufferN As Byte() = System.Text.Encoding.UTF8.GetBytes(Content)
                        sw.Write(bufferN)
                    End Using
                End Using
            End Using

            ' --- Dateikennung "CC2 " in Kopfdaten
            '     Es wird keine Signatur gesetzt; alle Informationen stehen in der Datei (ZIP).
            ' -----------------------------------------------------------
            Dim fs As IO.FileStream = IO.File.Open(FilePath, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.None)
            ' These four bytes are where a ZIP file carries its local-header signature, so
            ' standard ZIP tools do not open the result unchanged. The file is opened without
            ' sharing while they are written.
            fs.WriteByte(CByte(AscW("C"c)))
            fs.WriteByte(CByte(AscW("C"c)))
            fs.WriteByte(CByte(AscW("2"c)))
            fs.WriteByte(CByte(AscW(" "c)))
            fs.Close()

        Catch ex As Exception
            ' Any failure removes the partial file. Errors while deleting are ignored; the
            ' failure itself goes on to the caller.
            Try
                If IO.File.Exists(FilePath) Then IO.File.Delete(FilePath)
            Catch
            End Try
            Throw
        End Try
    End Sub

End Class
