' Runs as a command-line helper: it reads a key=value parameter file named by the first argument
' and checks a day-bound second argument. It then calls the BauSL license web service to
' subscribe, unsubscribe or query a user. The service's reply, or an error text, is written to the
' file named by the fileError parameter. Main must fill ParameterLines through IsOK before any
' parameter is read, and fileError must be set before p_WriteResult is used.
Imports System.IO

Public Class ConsoleApplication
    ''' <summary>
    ''' Lines of the parameter file, filled by IsOK through its ByRef argument and scanned by
    ''' p_GetPar.
    ''' </summary>
    Dim ParameterLines() As String
    Dim fileError As String

    Public Sub Main()
        Try

            ParameterLines = Nothing

            ' Exits without writing anything when the arguments or parameter file are invalid,
            ' since no result file is known yet.
            If Not IsOK(ParameterLines) Then Exit Sub

            fileError = p_GetPar("fileError")
            If String.IsNullOrEmpty(fileError) Then Exit Sub

            ' Empties the result file first, so an earlier reply is not taken as this run's result
            ' if a later step ends without writing.
            p_WriteResult("")

            Dim command As String = p_GetPar("command")
            Select Case command
                Case "subscribe"
                    BauSL_anmelden(abmelden:=False)
                Case "unsubscribe"
                    BauSL_anmelden(abmelden:=True)
                Case "info"
                    BauSL_info()
                Case Else
                    p_WriteResult(String.Format("Unbekannter Befehl ({0})", command))
            End Select


        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then
                MsgBox("Fehler: " & ex.Message)
            End If
        End Try
    End Sub

    Private Function p_GetPar(ByVal command As String) As String
        'Sucht in ParameterLines() die Zeile mit command=Wert
        'und liefert daraus den Wert
        For i As Integer = 0 To ParameterLines.Length - 1
            Dim z As String = ParameterLines(i)
            ' For "UserID = abc" InStr gives 8, so the key is the first 7 characters trimmed
            ' ("UserID") and the value is everything after the equals sign ("abc"). The first
            ' matching line wins, and an unmatched key yields an empty string.
            Dim p As Integer = InStr(z, "=")
            If p > 0 Then
                Dim t As String = z.Substring(0, p - 1).Trim
                If t = command Then
                    Return z.Substring(p).Trim
                End If
            End If
        Next
        Return ""
    End Function

    Private Sub p_WriteResult(ByVal Text As String)
        Try
            File.WriteAllText(fileError, Text)
        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then
                MsgBox("(Error: WriteAllText.")
            End If
        End Try
    End Sub

    Private Function IsOK(ByRef ParameterLines() As String) As Boolean
        Try
            If My.Application.CommandLineArgs.Count <> 2 Then
                Return False
            End If
            If Not ParX_testen() Then Return False

            Dim DateiName As String = My.Application.CommandLineArgs(0).Trim
            Dim AllText As String = My.Computer.FileSystem.ReadAllText(DateiName)
            If String.IsNullOrEmpty(AllText) Then Return False

            ' Splits only on CR LF, so a file with bare LF line endings becomes one line and only
            ' its first key can be found.
            ParameterLines = Split(AllText, vbCrLf)
            Return True
        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then
                MsgBox("Fehler in der Parameterdatei.")
            End If
            Return False
        End Try
    End Function

    Private Function ParX_testen() As Boolean
        Dim ParX As String = My.Application.CommandLineArgs(1).Trim
        ' The second argument must be exactly 30 characters, and three of its characters must
        ' equal three characters of today's date in sortable format, so a given value passes only
        ' on days where those characters match.
        If ParX.Length <> 30 Then Return False

        Dim s As String = Today.ToString("s")

        If Mid(ParX, 17, 1) <> Mid(s, 4, 1) Then Return False
        If Mid(ParX, 5, 1) <> Mid(s, 7, 1) Then Return False
        If Mid(ParX, 26, 1) <> Mid(s, 10, 1) Then Return False

        Return True
    End Function

    Private Sub BauSL_anmelden(ByVal abmelden As Boolean)
        Try

            Dim UserID As String = p_GetPar("UserID")
            Dim UserPassword As String = p_GetPar("UserPassword")
            Dim UserName As String = p_GetPar("UserName")
            Dim GUID As String = p_GetPar("AppGUID")

            Dim b As BauSLLicense.BauUserLicenceServiceClient
            ' The inner handler writes web-service failures into the result file and stops; the
            ' outer one catches anything raised outside that call.
            Try
                b = New BauSLLicense.BauUserLicenceServiceClient()

                Dim ErrorText As String
                If abmelden Then
                    ErrorText = b.UserLicenceUnsubscribe(UserID, UserPassword, UserName, GUID)
                Else
                    ErrorText = b.UserLicenceSubscribe(UserID, UserPassword, UserName, GUID)
                End If


                ' The text returned by the service is written unchanged as the result.
                p_WriteResult(ErrorText)
            Catch ex As Exception
                p_WriteResult("Problem beim Aufrufen des Web-Dienstes" & vbCrLf & ex.Message)
                Exit Sub
            End Try

        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then
                MsgBox("2: " & ex.Message)
            End If

            p_WriteResult("BauSL-License: Fehler bei der Registrierung" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub BauSL_info()
        Try

            Dim UserID As String = p_GetPar("UserID")

            Dim b As BauSLLicense.BauUserLicenceServiceClient
            Try
                b = New BauSLLicense.BauUserLicenceServiceClient()

                ' Only UserID is sent; failures are handled as in BauSL_anmelden.
                Dim Text As String = b.UserLicenceInfoLANLAVIK(UserID)


                p_WriteResult(Text)
            Catch ex As Exception
                p_WriteResult("Problem beim Aufrufen des Web-Dienstes" & vbCrLf & ex.Message)
                Exit Sub
            End Try

        Catch ex As Exception
            If My.Application.ProgramWithDialogue Then
                MsgBox("2: " & ex.Message)
            End If

            p_WriteResult("BauSL-License: Fehler beim Suchen von Informationen" & vbCrLf & ex.Message)
        End Try
    End Sub

End Class
