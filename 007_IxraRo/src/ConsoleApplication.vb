''' <summary>
''' Runs one command read from a parameter file and reports the outcome through a status file. Main
''' checks the two command-line arguments with IsOK and reads key=value lines. It then checks the
''' temp and output folders, hands them to the shared conLANLAVIKOnline client, and dispatches the
''' command to one handler. Handlers read their own keys with p_GetPar, call the client, and end by
''' writing "OK." or an error title and text to fileError, with data results in companion files
''' named fileError plus ".txt" or ".pdf". Download handlers connect through LANLAVIKOnline_Connect,
''' which sets isConnected, and Main's Finally disconnects whenever that flag is set.
''' </summary>
Public Class ConsoleApplication
    ''' <summary>
    ''' One client instance serves the whole run; Main sets its workstation ID and folders before
    ''' any handler uses it.
    ''' </summary>
    Private conLANLAVIKOnline As New clsLANLAVIKOnline
    ''' <summary>
    ''' Raw lines of the parameter file, split on CRLF; p_GetPar searches them from the first line
    ''' on.
    ''' </summary>
    Private ParameterLines As String()
    Private pathLANLAVIKFolder As String
    Private pathTempFolder As String
    ''' <summary>
    ''' Status file that every handler overwrites; data results use the same path with ".txt" or
    ''' ".pdf" appended.
    ''' </summary>
    Private fileError As String
    Private workstationID As String
    ''' <summary>
    ''' Set only after every LUI/signature pair has connected; Main's Finally reads it to decide on
    ''' disconnecting, and some downloads read it to connect at most once.
    ''' </summary>
    Private isConnected As Boolean

    Public Sub Main()
        Try
            isConnected = False
            ParameterLines = Nothing
            ' If the arguments or the parameter file fail IsOK, Main shows a critical dialogue and
            ' returns before fileError is known, so no status file is written.
            If Not IsOK(ParameterLines) Then
                ReDim ParameterLines(6)
                ParameterLines(0) = "command=register customer"
                ParameterLines(1) = "customerID=000000"
                ParameterLines(2) = "licenceID=0000000"
                ParameterLines(3) = "workstationID=1002-admin"
                ParameterLines(4) = "pathLANLAVIKFolder=E:\Daten\Beispiel Bau\Kataloge\LANLAVIK"
                ParameterLines(5) = "pathTempFolder=C:\Users\user01\AppData\Local\Beispiel\Bau\LANLAVIKOnline"
                ParameterLines(6) = "fileError=C:\Users\user01\AppData\Local\Beispiel\Bau\LANLAVIKOnline\ErrFile.txt"
                MsgBox("Stop", MsgBoxStyle.Critical)
                Return
            End If

            Dim cmd As String = p_GetPar("command")
            fileError = p_GetPar("fileError")
            ' Without a status file there is nowhere to report anything, so the run ends silently.
            If String.IsNullOrEmpty(fileError) Then
                Return
            End If
            ' Replaces any earlier result, so the caller cannot mistake a leftover "OK." for this
            ' run's outcome.
            p_WriteError("LANLAVIK-Online", "")

            ' Licence info needs only the customer and licence IDs, so it runs before the folder
            ' checks and without a workstation ID.
            If cmd = "get licence info" Then
                LANLAVIKOnline_Lizenz_Info()
                Return
            End If

            workstationID = p_GetPar("workstationID")
            pathTempFolder = p_GetPar("pathTempFolder")
            ' Both folders must be given and must exist; each missing or absent folder is reported
            ' with its own message and ends the run before any command runs.
            If String.IsNullOrEmpty(pathTempFolder) Then
                p_WriteError("Fehler", "Der Temp-Ordner muss definiert sein.")
                Return
            End If
            If Not IO.Directory.Exists(pathTempFolder) Then
                p_WriteError("Der Ordner existiert nicht.", $"Ordner: {pathTempFolder}")
                Return
            End If

            pathLANLAVIKFolder = p_GetPar("pathLANLAVIKFolder")
            If String.IsNullOrEmpty(pathLANLAVIKFolder) Then
                p_WriteError("Fehler", "Der Ausgabe-Ordner muss definiert sein.")
                Return
            End If
            If Not IO.Directory.Exists(pathLANLAVIKFolder) Then
                p_WriteError("Der Ordner existiert nicht.", $"Ordner: {pathLANLAVIKFolder}")
                Return
            End If

            ' Set before dispatch so that every handler's calls on the client see the same
            ' workstation and folders.
            conLANLAVIKOnline.WorkstationID = workstationID
            conLANLAVIKOnline.LANLAVIKFolder = pathLANLAVIKFolder
            conLANLAVIKOnline.TempFolder = pathTempFolder

            ' Only the download commands call LANLAVIKOnline_Connect. The customer and workstation
            ' commands pass their IDs straight to conLANLAVIKOnline.
            Select Case cmd
                Case "register customer" : LANLAVIKOnline_Kunde_Registrieren()
                Case "subscribe workstation" : LANLAVIKOnline_Arbeitsstation_Anmelden()
                Case "unsubscribe workstation" : LANLAVIKOnline_Arbeitsstation_Abmelden()
                Case "get workstations" : LANLAVIKOnline_Arbeitsstationen()

                Case "download NPK versions" : Download_NPKVersionen()
                Case "download worksection versions" : Download_KapitelVersionen()
                Case "download worksection list" : Download_Kapitelverzeichnis()
                Case "download worksections" : Download_Kapitel()
                Case "download worksection agd" : Download_NPK_Blickfangzeichnung()
                Case "download worksection info" : Download_KapitelInfo()
                Case "download NPK-BKP" : Download_NPK_BKP()

                Case "download GLD versions" : Download_GLDVersionen()

                Case "download BKP" : Download_BKP("BKP")
                Case "download SKP" : Download_BKP("SKP")
                Case "download MKP" : Download_BKP("MKP")
                Case "download EKG" : Download_EKG()
                Case "download eBKP-H" : Download_eBKP("eBKP-H")
                Case "download eBKP-T" : Download_eBKP("eBKP-T")

                Case "download SIATEST_NPK" : Download_Katalogsdatei()

                ' Command names must match exactly; anything else is reported together with the
                ' command text that was given.
                Case Else
                    p_WriteError("LANLAVIK-Online", $"Unbekannter Befehl ({cmd})")
            End Select

        Catch ex As Exception
            ' Exceptions are shown only in dialogue mode. Otherwise the status file keeps its last
            ' content, at least the "LANLAVIK-Online" title written above.
            If My.Application.ProgramWithDialogue Then MsgBox("Fehler: " & ex.Message)
        Finally
            ' Runs after every return and exception; LANLAVIKOnline_Disconnect swallows its own
            ' errors, so this cleanup cannot throw from Finally.
            If isConnected Then
                LANLAVIKOnline_Disconnect(workstationID)
            End If
        End Try
    End Sub

    ' ============================================================
    ' Funktionen
    ' ------------------------------------------------------------

    Private Function p_GetPar(command As String) As String
        ' Returns the value of the first line whose trimmed key equals the argument. For
        ' "customerID=000000", InStr finds "=" at position 11, the key is the first 10 characters
        ' and the value is everything after the "=", trimmed. Lines without "=" are skipped,
        ' further "=" characters stay in the value, and a missing key gives "".
        For i = 0 To ParameterLines.Length - 1
            Dim line = ParameterLines(i)
            Dim p = InStr(line, "=")
            If p > 0 AndAlso line.Substring(0, p - 1).Trim = command Then
                Return line.Substring(p).Trim
            End If
        Next
        Return ""
    End Function

    Private Function p_GetParInt(command As String) As Integer
        Try
            ' An absent key gives "", which CInt rejects, so missing and non-numeric values both
            ' come back as 0; callers treat 0 as "not given".
            Return CInt(p_GetPar(command))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the status file with two lines, title then text. A failed write is shown only in
    ''' dialogue mode and is otherwise lost.
    ''' </summary>
    Private Sub p_WriteError(Titel As String, Text As String)
        Try
            Dim lines() As String = {Titel, Text}
            System.IO.File.WriteAllLines(fileError, lines)
        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then MsgBox("Error: WriteAllLines.")
        End Try
    End Sub

    Private Sub p_WriteErrorOK()
        Try
            ' "OK." replaces the whole file, which is how the caller tells success apart from any
            ' title and text pair.
            System.IO.File.WriteAllText(fileError, "OK.")
        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then MsgBox("(Error: WriteAllText.")
        End Try
    End Sub

    Private Function IsOK(ByRef ParameterLines As String()) As Boolean
        Try
            ' Exactly two arguments are expected: the parameter file path first, then a check
            ' string tested by ParX_testen.
            If My.Application.CommandLineArgs.Count <> 2 Then
                Return False
            End If
            If Not ParX_testen() Then
                Return False
            End If
            Dim ParameterFile As String = My.Application.CommandLineArgs(0).Trim
            Dim content As String = My.Computer.FileSystem.ReadAllText(ParameterFile)
            ' An empty parameter file counts as failure, just like an unreadable one caught below.
            If String.IsNullOrEmpty(content) Then
                Return False
            End If
            ' Only CRLF separates lines; ParameterLines is assigned only here, so on any failure
            ' Main's field stays Nothing.
            ParameterLines = Split(content, vbCrLf)
            Return True
        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then MsgBox("Fehler in der Parameterdatei.")
            Return False
        End Try
    End Function

    Private Function ParX_testen() As Boolean
        Dim px As String = My.Application.CommandLineArgs(1).Trim
        ' The check string must be 30 characters long, and three of its characters must match the
        ' current date in the sortable "s" format (yyyy-MM-ddTHH:mm:ss). Character 17 is compared
        ' with the last digit of the year, character 5 with the second digit of the month, and
        ' character 26 with the second digit of the day. No other character is checked.
        If px.Length <> 30 Then
            Return False
        End If
        Dim today As String = Date.Today.ToString("s")
        If Mid(px, 17, 1) <> Mid(today, 4, 1) Then
            Return False
        ElseIf Mid(px, 5, 1) <> Mid(today, 7, 1) Then
            Return False
        ElseIf Mid(px, 26, 1) <> Mid(today, 10, 1) Then
            Return False
        End If
        Return True
    End Function

    Private Sub Log__Clear()
        IO.File.Delete("C:\Temp\Prog\Log.txt")
    End Sub

    Private Sub Log__WriteLine(Text As String)
        Log__Write(Text & vbCrLf)
    End Sub

    Private Sub Log__Write(Text As String)
        ' AppendAllText creates the log file when it is absent, but not its folder.
        IO.File.AppendAllText("C:\Temp\Prog\Log.txt", Text)
    End Sub

    ' ============================================================
    '   LANLAVIK-Online
    ' ------------------------------------------------------------

    Private Sub LANLAVIKOnline_Lizenz_Info()
        Try
            Dim customerID As String = p_GetPar("customerID")
            Dim licenceID As String = p_GetPar("licenceID")

            Dim Info As String = Nothing
            ' A non-zero result means failure, and the client's ErrorTitle and ErrorText are
            ' reported as they stand.
            Dim res As Integer = conLANLAVIKOnline.Licence_Info(customerID, licenceID, Info)
            If res <> 0 Then
                p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                Return
            End If

            ' The licence text goes to the companion .txt file first, then the status becomes
            ' "OK.", so the caller reads the .txt only after success.
            IO.File.WriteAllText(fileError & ".txt", Info)
            p_WriteErrorOK()

        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then MsgBox("Info: " & ex.Message)
            p_WriteError("LANLAVIK-Online: Fehler bei der Information", ex.Message)
        End Try
    End Sub

    Private Sub LANLAVIKOnline_Kunde_Registrieren()
        Try
            Dim customerID As String = p_GetPar("customerID")
            Dim licenceID As String = p_GetPar("licenceID")
            ' Several customers can be handled in one run as tab-separated lists, with the i-th
            ' customer paired with the i-th licence. An absent key splits to one empty string, so
            ' missing IDs still make one empty pair.
            Dim customerIDs() As String = Split(customerID, vbTab)
            Dim licenceIDs() As String = Split(licenceID, vbTab)

            If customerIDs.Length <> licenceIDs.Length Then
                p_WriteError("Kunden-/Lizenznummern", "Es müssen gleich viele Kunden- wie Lizenznummern vorhanden sein.")
                Return
            End If

            For i = 0 To customerIDs.Length - 1
                Dim ind As Integer = 1 + i
                ' The third argument is the 1-based position in the list as text, so two pairs are
                ' registered as "1" and then "2"; the first failure stops the loop.
                Dim res As Integer = conLANLAVIKOnline.Customer_Register(customerIDs(i), licenceIDs(i), ind.ToString)
                If res <> 0 Then
                    If My.Application.ProgramWithDialogue Then MsgBox("FehlerNr = " & res.ToString & vbCrLf & conLANLAVIKOnline.ErrorTitle & vbCrLf & conLANLAVIKOnline.ErrorText)
                    p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                    Return
                End If
            Next

            Dim resx As Integer = 0
            Dim ET As String = Nothing
            Dim EM As String = Nothing
            ' The licence creation runs once, after all pairs have been registered.
            resx = conLANLAVIKOnline.Create_NPKLizenzierung()
            If resx <> 0 Then
                ' Stored now, so that the message reported later is the one from
                ' Create_NPKLizenzierung and not whatever the Unregister calls leave in the
                ' client.
                ET = conLANLAVIKOnline.ErrorTitle
                EM = conLANLAVIKOnline.ErrorText
            End If

            ' Every pair is unregistered whether or not the licence creation succeeded; the stored
            ' result decides the status only afterwards.
            For i = 0 To customerIDs.Length - 1
                conLANLAVIKOnline.Unregister(customerIDs(i), licenceIDs(i))
            Next

            If resx <> 0 Then
                p_WriteError(ET, EM)
                Return
            End If

            p_WriteErrorOK()

        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then MsgBox("2: " & ex.Message)
            p_WriteError("LANLAVIK-Online: Fehler bei der Registrierung", ex.Message)
        End Try
    End Sub

    Private Sub LANLAVIKOnline_Arbeitsstation_Anmelden()
        Try
            Dim customerID As String = p_GetPar("customerID")
            Dim licenceID As String = p_GetPar("licenceID")
            Dim licenceNr As Integer = p_GetParInt("licenceNr")
            Dim workstationID_user As String = p_GetPar("workstationID_user")
            Dim workstationNr_user As String = p_GetPar("workstationNr_user")

            Dim customerIDs() As String = Split(customerID, vbTab)
            Dim licenceIDs() As String = Split(licenceID, vbTab)

            If customerIDs.Length <> licenceIDs.Length Then
                p_WriteError("Kunden-/Lizenznummern", "Es müssen gleich viele Kunden- wie Lizenznummern vorhanden sein.")
                Return
            End If

            For i = 0 To customerIDs.Length - 1
                Dim lnr As Integer = 1 + i
                ' Without licenceNr, each pair gets its 1-based position. With licenceNr above
                ' zero, every pair uses that number, so licenceNr=5 sends "5" for all pairs.
                If licenceNr > 0 Then
                    lnr = licenceNr
                End If
                ' CInt throws on an empty or non-numeric workstationNr_user, which ends in the
                ' Catch with the "Anmeldung" title.
                Dim res As Integer = conLANLAVIKOnline.SubscribeWorkstation(customerIDs(i), licenceIDs(i), CStr(lnr), workstationID_user, CInt(workstationNr_user))
                If res <> 0 Then
                    If My.Application.ProgramWithDialogue Then MsgBox("FehlerNr = " & res.ToString & vbCrLf & conLANLAVIKOnline.ErrorTitle & vbCrLf & conLANLAVIKOnline.ErrorText)
                    p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                    Return
                End If
            Next
            p_WriteErrorOK()

        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then MsgBox("2: " & ex.Message)
            p_WriteError("LANLAVIK-Online: Fehler bei der Anmeldung", ex.Message)
        End Try
    End Sub

    Private Sub LANLAVIKOnline_Arbeitsstation_Abmelden()
        Try
            Dim customerID As String = p_GetPar("customerID")
            Dim licenceID As String = p_GetPar("licenceID")
            Dim licenceNr As Integer = p_GetParInt("licenceNr")
            Dim workstationID_user As String = p_GetPar("workstationID_user")
            Dim workstationNr_user As String = p_GetPar("workstationNr_user")

            Dim customerIDs() As String = Split(customerID, vbTab)
            Dim licenceIDs() As String = Split(licenceID, vbTab)

            If customerIDs.Length <> licenceIDs.Length Then
                p_WriteError("Kunden-/Lizenznummern", "Es müssen gleich viele Kunden- wie Lizenznummern vorhanden sein.")
                Return
            End If

            ' Uses the same pairing and numbering as the subscribe handler, but unsubscribes each
            ' pair; the first non-zero result stops the loop.
            For i = 0 To customerIDs.Length - 1
                Dim lnr As Integer = 1 + i
                If licenceNr > 0 Then
                    lnr = licenceNr
                End If
                Dim res As Integer = conLANLAVIKOnline.UnsubscribeWorkstation(customerIDs(i), licenceIDs(i), CStr(lnr), workstationID_user, CInt(workstationNr_user))
                If res <> 0 Then
                    If My.Application.ProgramWithDialogue Then MsgBox("FehlerNr = " & res.ToString & vbCrLf & conLANLAVIKOnline.ErrorTitle & vbCrLf & conLANLAVIKOnline.ErrorText)
                    p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                    Return
                End If
            Next
            p_WriteErrorOK()

        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then MsgBox("2: " & ex.Message)
            p_WriteError("LANLAVIK-Online: Fehler bei der Abmeldung", ex.Message)
        End Try
    End Sub

    Private Sub LANLAVIKOnline_Arbeitsstationen()
        Try
            Dim customerID As String = p_GetPar("customerID")
            Dim licenceID As String = p_GetPar("licenceID")
            Dim licenceNr As Integer = p_GetParInt("licenceNr")

            Dim customerIDs() As String = Split(customerID, vbTab)
            Dim licenceIDs() As String = Split(licenceID, vbTab)

            If customerIDs.Length <> licenceIDs.Length Then
                p_WriteError("Kunden-/Lizenznummern", "Es müssen gleich viele Kunden- wie Lizenznummern vorhanden sein.")
                Return
            End If

            ' One builder collects the output of every pair, so the .txt file holds all lists in
            ' pair order.
            Dim os As New Text.StringBuilder
            For i = 0 To customerIDs.Length - 1
                Dim lnr As Integer = 1 + i
                If licenceNr > 0 Then
                    lnr = licenceNr
                End If
                Dim res As Integer = conLANLAVIKOnline.SubscribedWorkstations(customerIDs(i), licenceIDs(i), CStr(lnr), os)
                If res <> 0 Then
                    p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                    Return
                End If
            Next

            ' Written only when every pair succeeded; an earlier failure returns before this,
            ' leaving the .txt file untouched.
            IO.File.WriteAllText(fileError & ".txt", os.ToString)
            p_WriteErrorOK()

        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then MsgBox("2: " & ex.Message)
            p_WriteError("LANLAVIK-Online: Fehler bei der Anmeldung", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 on success and 1 on failure. On failure the status file is already written, so
    ''' callers only return.
    ''' </summary>
    Private Function LANLAVIKOnline_Connect(workstationID As String) As Integer

        If String.IsNullOrEmpty(workstationID) Then
            p_WriteError("LANLAVIK Online", "Fehlende Workstation-ID.")
            Return 1
        End If
        Dim folder As String = pathTempFolder
        Dim LUIPattern As String = "crblui*.cl1"
        Dim SigPattern As String = "crbsig*.cl1"
        Dim ls As Integer = 0

        ' A workstation ID with at least three space-separated parts and a positive number in the
        ' second part uses per-licence files in the LANLAVIK folder. For example, "ws 3 x" gives
        ' CRBwslic_3_lui*.cl1. "1002-admin" has one part, so it uses crblui*.cl1 in the temp
        ' folder. Val reads only the leading number, and a non-numeric part gives 0.
        Dim lssplit() As String = Split(workstationID, " ")
        If lssplit.Length >= 3 Then
            ls = CInt(Val(lssplit(1)))
            If ls > 0 Then
                folder = pathLANLAVIKFolder
                LUIPattern = $"CRBwslic_{ls}_lui*.cl1"
                SigPattern = $"CRBwslic_{ls}_sig*.cl1"
            End If
        End If

        ' Directory.GetFiles throws if the folder is missing; callers catch that and report it
        ' with their own title.
        Dim luis As String() = IO.Directory.GetFiles(folder, LUIPattern)
        Dim sigs As String() = IO.Directory.GetFiles(folder, SigPattern)
        ' At least one file of each kind is required, and the counts must match.
        If luis.Length = 0 Or sigs.Length = 0 OrElse Not luis.Length = sigs.Length Then
            p_WriteError("LUI's", "Fehlende oder unkorrekte LUI's.")
            Return 1
        End If

        ' The i-th LUI file is paired with the i-th signature file in the order GetFiles lists
        ' them, and each pair is connected with the same workstation ID.
        For i = 0 To luis.Length - 1
            Dim res As Integer = conLANLAVIKOnline.Connect(luis(i), sigs(i), workstationID)
            If res <> 0 Then
                ' isConnected is still False here, so Main's Finally would not disconnect; the
                ' client is disconnected here, and its error text is reported afterwards.
                conLANLAVIKOnline.Disconnect()
                p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                Return 1
            End If
        Next

        Me.isConnected = True
        Return 0
    End Function

    ''' <summary>
    ''' Always returns 0 and swallows exceptions, so it can run from Main's Finally without
    ''' replacing the status already written.
    ''' </summary>
    Private Function LANLAVIKOnline_Disconnect(workstationID As String) As Integer
        Try
            conLANLAVIKOnline.Disconnect()
            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Function Create_NPKLizenzListe() As Boolean
        Try
            ' Returns True only after a connection and a successful licence creation, with "OK."
            ' written. Every False path has already written a status.
            If LANLAVIKOnline_Connect(workstationID) <> 0 Then
                Return False
            End If

            If conLANLAVIKOnline.Create_NPKLizenzierung <> 0 Then
                p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                Return False
            End If
            p_WriteErrorOK()
            Return True
        Catch ex As Exception
            p_WriteError("LANLAVIK-Online: Fehler beim Kreieren der NPK-Lizenzdatei", ex.Message)
            Return False
        End Try
    End Function

    Private Sub Download_NPKVersionen()
        Try
            ' An absent language is passed on as "". The version list from InfoTXT goes to the
            ' .txt file.
            Dim language As String = p_GetPar("language")

            If LANLAVIKOnline_Connect(workstationID) <> 0 Then
                Return
            End If

            If conLANLAVIKOnline.Download_NPKVersionen(language) <> 0 Then
                p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                Return
            End If

            IO.File.WriteAllText(fileError & ".txt", conLANLAVIKOnline.InfoTXT)
            p_WriteErrorOK()

        Catch ex As Exception
            p_WriteError("LANLAVIK-Online: Fehler beim Download NPK Versionen", ex.Message)
        End Try
    End Sub

    Private Sub Download_KapitelVersionen()
        Try
            Dim worksection As String = p_GetPar("worksections")
            Dim language As String = p_GetPar("language")

            ' Only the first comma-separated number in "worksections" is used, so "3,5" gives 3.
            ' An empty value makes CInt throw before any connection, and the Catch reports it.
            Dim iWs As Integer = CInt(Split(worksection, ",")(0))

            If LANLAVIKOnline_Connect(workstationID) <> 0 Then
                Return
            End If

            If conLANLAVIKOnline.Download_KapitelVersionen(iWs, language) <> 0 Then
                p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                Return
            End If

            IO.File.WriteAllText(fileError & ".txt", conLANLAVIKOnline.InfoTXT)
            p_WriteErrorOK()

        Catch ex As Exception
            p_WriteError("LANLAVIK-Online: Fehler beim Download der NPK-Kapitelversionen", ex.Message)
        End Try
    End Sub

    Private Sub Download_Kapitelverzeichnis()
        Try
            Dim language As String = p_GetPar("language")
            Dim versions As String = p_GetPar("versions")

            ' Each comma-separated version is handled on its own; a non-numeric entry throws and
            ' ends the loop through the Catch.
            Dim sVersions() As String = Split(versions, ",")
            For Each v As String In sVersions
                Dim iV As Integer = CInt(v)
                ' A version is downloaded only when its directory file is missing from
                ' pathLANLAVIKFolder. If every file exists, no connection is made and the status
                ' is "OK.".
                If IO.File.Exists(conLANLAVIKOnline.NPKKapitelVerzeichnis_DateiPfad(language, iV, pathLANLAVIKFolder)) = False Then
                    ' Connects at most once, at the first missing file.
                    If Not Me.isConnected Then
                        If LANLAVIKOnline_Connect(workstationID) <> 0 Then
                            Return
                        End If
                    End If
                    If conLANLAVIKOnline.Download_NPKKapitelVerzeichnis(language, iV, pathLANLAVIKFolder, True) <> 0 Then
                        p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                        Return
                    End If
                End If
            Next

            p_WriteErrorOK()

        Catch ex As Exception
            p_WriteError("LANLAVIK-Online: Fehler beim Download NPK-Kapitelverzeichnis", ex.Message)
        End Try
    End Sub

    Private Sub Download_Kapitel()
        Try
            Dim worksection As String = p_GetPar("worksections")
            Dim language As String = p_GetPar("language")
            Dim versions As String = p_GetPar("versions")

            Dim sWorksections() As String = Split(worksection, ",")
            Dim sVersions() As String = Split(versions, ",")

            ' Versions form the outer loop and worksections the inner one. Versions "7,8" with
            ' worksections "1,2" check (1,7), (2,7), (1,8) and (2,8) in that order.
            For Each v As String In sVersions
                Dim iV As Integer = CInt(v)
                For Each ws As String In sWorksections
                    Dim iWs As Integer = CInt(ws)
                    If IO.File.Exists(conLANLAVIKOnline.NPKKapitel_DateiPfad(iWs, language, iV, pathLANLAVIKFolder)) = False Then
                        If Not Me.isConnected Then
                            If LANLAVIKOnline_Connect(workstationID) <> 0 Then
                                Return
                            End If
                        End If
                        ' The status file is overwritten with the current item before each
                        ' download, so a caller watching it sees progress; "OK." or an error
                        ' replaces it at the end.
                        Dim msg As String = $"Kapitel={iWs},  Versionsjahr={iV},  Sprache={language}"
                        p_WriteError("Download:", msg)
                        If conLANLAVIKOnline.Download_NPKKapitel(iWs, language, iV, pathLANLAVIKFolder, True) <> 0 Then
                            p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                            Return
                        End If
                    End If
                Next
            Next

            p_WriteErrorOK()

        Catch ex As Exception
            p_WriteError("LANLAVIK-Online: Fehler beim Download NPK-Kapitel", ex.Message)
        End Try
    End Sub

    Private Sub Download_KapitelInfo()
        Try
            ' These keys are singular ("worksection", "version"), unlike the comma-separated
            ' plural keys of the chapter downloads.
            Dim worksection As String = p_GetPar("worksection")
            Dim language As String = p_GetPar("language")
            Dim version As String = p_GetPar("version")
            Dim infotype As String = p_GetPar("infotype")

            If LANLAVIKOnline_Connect(workstationID) <> 0 Then
                Return
            End If

            If conLANLAVIKOnline.Download_NPKInfo(CInt(worksection), language, CInt(version), infotype, pathLANLAVIKFolder) <> 0 Then
                p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                Return
            End If

            ' The PDF bytes go to the status path plus ".pdf".
            IO.File.WriteAllBytes(fileError & ".pdf", conLANLAVIKOnline.InfoPDF)
            p_WriteErrorOK()

        Catch ex As Exception
            p_WriteError("LANLAVIK-Online: Fehler beim Download NPKInfo", ex.Message)
        End Try
    End Sub

    Private Sub Download_NPK_BKP()
        Try
            Dim language As String = p_GetPar("language")
            Dim version As String = p_GetPar("version")

            If LANLAVIKOnline_Connect(workstationID) <> 0 Then
                Return
            End If

            ' Here the version is required: an empty value makes CInt throw, and the Catch reports
            ' it.
            If conLANLAVIKOnline.Download_NPK_BKP(language, CInt(version), pathLANLAVIKFolder) <> 0 Then
                p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                Return
            End If
            p_WriteErrorOK()

        Catch ex As Exception
            p_WriteError("LANLAVIK-Online: Fehler beim Download NPK-BKP", ex.Message)
        End Try
    End Sub

    Private Sub Download_NPK_Blickfangzeichnung()
        Try
            Dim nr As String = p_GetPar("nr")

            ' No drawing numbers means there is nothing to do, which is reported as "OK." without
            ' connecting.
            If String.IsNullOrEmpty(nr) Then
                p_WriteErrorOK()
                Return
            End If

            If LANLAVIKOnline_Connect(workstationID) <> 0 Then
                Return
            End If

            ' The drawings go into an "agd" subfolder of the LANLAVIK folder, created when absent.
            Dim pathAGD As String = IO.Path.Combine(pathLANLAVIKFolder, "agd")
            If Not IO.Directory.Exists(pathAGD) Then
                IO.Directory.CreateDirectory(pathAGD)
            End If

            ' Each comma-separated number is passed on as text, untrimmed.
            Dim drawingNrs As String() = Split(nr, ",")
            For Each drawingNr In drawingNrs
                conLANLAVIKOnline.Download_Blickfangzeichnung(drawingNr, pathAGD)
            Next
            p_WriteErrorOK()

        Catch ex As Exception
            p_WriteError("LANLAVIK-Online: Fehler beim Download Blickfangzeichnung", ex.Message)
        End Try
    End Sub

    Private Sub Download_GLDVersionen()
        Try
            Dim language As String = p_GetPar("language")

            If LANLAVIKOnline_Connect(workstationID) <> 0 Then
                Return
            End If

            If conLANLAVIKOnline.Download_GLDVersionen(language) <> 0 Then
                p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                Return
            End If

            ' The GLD version list goes to the .txt file, as with the NPK versions.
            IO.File.WriteAllText(fileError & ".txt", conLANLAVIKOnline.InfoTXT)
            p_WriteErrorOK()

        Catch ex As Exception
            p_WriteError("LANLAVIK-Online: Fehler beim Download GLD Versionen", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Serves the "BKP", "SKP" and "MKP" commands. The type is passed to the client and appears in
    ''' the error title.
    ''' </summary>
    Private Sub Download_BKP(BKPTyp As String)
        Try
            Dim language As String = p_GetPar("language")
            Dim version As String = p_GetPar("version")

            Dim versionInt As Integer = 0
            ' An absent version is passed as 0; a non-numeric one throws and is reported by the
            ' Catch.
            If Not String.IsNullOrEmpty(version) Then
                versionInt = CInt(version)
            End If

            If LANLAVIKOnline_Connect(workstationID) <> 0 Then
                Return
            End If

            If conLANLAVIKOnline.Download_BKP(BKPTyp, language, versionInt, pathLANLAVIKFolder, True) <> 0 Then
                p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                Return
            End If
            p_WriteErrorOK()

        Catch ex As Exception
            p_WriteError("LANLAVIK-Online: Fehler beim Download " & BKPTyp, ex.Message)
        End Try
    End Sub

    Private Sub Download_EKG()
        Try
            Dim language As String = p_GetPar("language")
            Dim version As String = p_GetPar("version")

            ' Handles the version the same way as Download_BKP: absent gives 0.
            Dim versionInt As Integer = 0
            If Not String.IsNullOrEmpty(version) Then
                versionInt = CInt(version)
            End If

            If LANLAVIKOnline_Connect(workstationID) <> 0 Then
                Return
            End If

            If conLANLAVIKOnline.Download_EKG(language, versionInt, pathLANLAVIKFolder, True) <> 0 Then
                p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                Return
            End If
            p_WriteErrorOK()

        Catch ex As Exception
            p_WriteError("LANLAVIK-Online: Fehler beim Download EKG", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Serves "eBKP-H" and "eBKP-T"; unlike Download_BKP, the error title does not name the type.
    ''' </summary>
    Private Sub Download_eBKP(eBKPTyp As String)
        Try
            Dim language As String = p_GetPar("language")
            Dim version As String = p_GetPar("version")

            Dim versionInt As Integer = 0
            If Not String.IsNullOrEmpty(version) Then
                versionInt = CInt(version)
            End If

            If LANLAVIKOnline_Connect(workstationID) <> 0 Then
                Return
            End If

            If conLANLAVIKOnline.Download_eBKP(eBKPTyp, language, versionInt, pathLANLAVIKFolder, True) <> 0 Then
                p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                Return
            End If
            p_WriteErrorOK()

        Catch ex As Exception
            p_WriteError("LANLAVIK-Online: Fehler beim Download eBKP", ex.Message)
        End Try
    End Sub

    Private Sub Download_Katalogsdatei()
        Try
            Dim language As String = p_GetPar("language")
            Dim version As String = p_GetPar("version")
            Dim pathCopyTo As String = p_GetPar("pathCopyTo")

            Dim catalogue As String = "NPK"
            ' The language picks the file prefix. For example, "fr" gives SIATEST_CAN.zip and
            ' SIATEST_CAN.lanlavik. Only de, fr and it are accepted.
            Select Case language
                Case "de" : catalogue = "NPK"
                Case "fr" : catalogue = "CAN"
                Case "it" : catalogue = "CPN"
                Case Else
                    p_WriteError("LANLAVIK Online", "Ungültige Sprachde der Katalogsdatei.")
                    Return
            End Select
            Dim fileNameZip = $"SIATEST_{catalogue}.zip"
            Dim fileNameKdf = $"SIATEST_{catalogue}.lanlavik"

            ' Unlike the other downloads, this one requires a version year, and a missing value is
            ' reported before connecting.
            Dim versionInt As Integer
            If Not String.IsNullOrEmpty(version) Then
                versionInt = CInt(version)
            Else
                p_WriteError("LANLAVIK Online", "Fehlendes Versionsjahr der Katalogsdatei.")
                Return
            End If

            ' An absent pathCopyTo gives "", which Directory.Exists rejects, so a missing key is
            ' reported the same way as a missing folder.
            If IO.Directory.Exists(pathCopyTo) = False Then
                p_WriteError("LANLAVIK Online", "Kopierordner (CopyTo) nicht vorhanden.")
                Return
            End If

            ' Connects only if no earlier step has already connected.
            If Not Me.isConnected Then
                If LANLAVIKOnline_Connect(workstationID) <> 0 Then
                    Return
                End If
            End If

            ' The zip and catalogue file names follow the language chosen above, and the result
            ' goes to pathCopyTo.
            If conLANLAVIKOnline.Download_SIATEST_Katalogsdatei(fileNameZip, fileNameKdf, language, versionInt, pathCopyTo) <> 0 Then
                p_WriteError(conLANLAVIKOnline.ErrorTitle, conLANLAVIKOnline.ErrorText)
                Return
            End If
            p_WriteErrorOK()

        Catch ex As Exception
            p_WriteError("LANLAVIK-Online: Fehler beim Download Katalogsdatei", ex.Message)
        End Try

    End Sub
End Class
