' Registers or removes a Windows service for the license manager by running SC commands through
' Shell. The install button checks admin rights first. It then asks IstBauRegistriert for the path
' of the service executable and passes that path to Installieren. The uninstall button does the
' same admin check and calls Deinstallieren. Both buttons show a message and close the form
' afterwards.
Imports Microsoft.Win32
Imports System.IO

Public Class Form1

    Private Sub btnInstallieren_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInstallieren.Click
        Dim Dienstprogramm As String

        If UserHasAdminRights() = False Then Exit Sub

        ' Nothing means one of the registry values or required files checked in IstBauRegistriert
        ' is missing.
        Dienstprogramm = IstBauRegistriert()
        If Dienstprogramm Is Nothing Then
            'Programm 'Valdalor Bau' ist nicht registriert.
            MsgBox("Das Programm 'Valdalor Bau' ist nicht registriert.", MsgBoxStyle.Exclamation)
            Exit Sub
        Else
            Installieren(Dienstprogramm)
            MsgBox("Der Windows-Dienst für das Lizenzverwaltungsprogramm von 'Valdalor Bau' ist angemeldet.", MsgBoxStyle.Information)
            Close()
        End If

    End Sub

    Private Function IstBauRegistriert() As String

        Dim InstallFolder As String
        Dim BauLM As String
        Dim BauLM_Svc As String
        Dim BauPppf As String
        Dim Documents As String
        Dim Usercode As String

        ' IsNullOrEmpty below catches both an absent key or value and an empty string.
        InstallFolder = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Valdalor\Bau\6", "Program", Nothing))
        Documents = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Valdalor\Bau\6", "Documents", Nothing))
        Usercode = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Valdalor\Bau\6", "Usercode", Nothing))

        'Ist Bau registriert?
        If (String.IsNullOrEmpty(InstallFolder)) Then Return Nothing
        If (String.IsNullOrEmpty(Documents)) Then Return Nothing
        If (String.IsNullOrEmpty(Usercode)) Then Return Nothing

        BauLM = Path.Combine(InstallFolder, "BauLM.exe")
        If (File.Exists(BauLM) = False) Then Return Nothing

        ' Spaces around the registry code are trimmed. For example, " 1234 " gives "BauP1234.ppf",
        ' which is expected inside the LM subfolder of Documents.
        BauPppf = "BauP" + Usercode.Trim + ".ppf"
        Documents = Path.Combine(Path.Combine(Documents, "LM"), BauPppf)
        If (File.Exists(Documents) = False) Then Return Nothing

        ' The path is returned only when the manager executable, the ppf file and this service
        ' executable all exist.
        BauLM_Svc = Path.Combine(InstallFolder, "BauLM_Svc.exe")
        If (File.Exists(BauLM_Svc) = False) Then Return Nothing

        'wenn alles i.O. dann Rückgabe BauLM_Svc
        Return BauLM_Svc

    End Function

    Private Sub Installieren(ByVal Dienstprogramm As String)

        Dim AllCommands() As String
        Dim Command As String

        Try

            ' SC needs a space after "binpath=" and "start=". The quotes around the path keep
            ' spaces in the install folder intact. "start= auto" makes the service start with
            ' Windows.
            AllCommands = New String() _
            {"SC create BauLM_Svc binpath= " & """" & Dienstprogramm & """" & " start= auto DisplayName= " & """" & "Valdalor Bau Lizenzmanager" & """" _
            , "SC description BauLM_Svc " & """" & "Dieser Dienst startet das Lizenzverwaltungsprogramm von Valdalor Bau. Das Programm Valdalor Bau muss korrekt installiert und registriert sein. Das Lizenzverwaltungsprogramm (BauLM.exe) muss korrekt funktionieren." & """" _
            , "SC start BauLM_Svc"}
            ' The order matters: create must run before description and start, because both of
            ' those address the service by name.
            For Each Command In AllCommands
                ' Each command is waited on for up to 10000 ms before the next one runs. Its exit
                ' code is not read.
                Shell(Command, AppWinStyle.Hide, True, 10000)
            Next

        Catch ex As Exception

            'Fehlermeldung - aber nicht anzeigen.

        End Try

    End Sub

    Private Sub Deinstallieren()

        Dim AllCommands() As String
        Dim Command As String

        Try

            ' Stop runs before delete, so the service is not left running once it is marked for
            ' removal.
            AllCommands = New String() _
            {"SC stop BauLM_Svc" _
            , "SC delete BauLM_Svc"}
            For Each Command In AllCommands
                Shell(Command, AppWinStyle.Hide, True, 10000)
            Next

        Catch ex As Exception

            'Fehlermeldung - aber nicht anzeigen.

        End Try

    End Sub

    Private Sub btnDeinstallieren_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeinstallieren.Click

        If UserHasAdminRights() = False Then Exit Sub

        Deinstallieren()
        'Meldung: Der Windows-Dienst für das Lizenzverwaltungsprogramm von 'Valdalor Bau' ist abgemeldet.
        MsgBox("Der Windows-Dienst für das Lizenzverwaltungsprogramm von 'Valdalor Bau' ist abgemeldet.", MsgBoxStyle.Information)
        Close()

    End Sub

    Private Function UserHasAdminRights() As Boolean
        ' Tests whether the current user is a member of the Administrators group. 
        ' He may not be carrying out an elevated mode (UAC).

        If My.User.IsInRole(Microsoft.VisualBasic.ApplicationServices.BuiltInRole.Administrator) = True Then
            'Ich bin Admin.
            Return True
        Else
            'Ich bin kein Admin.
            MsgBox("Sie benötigen Administratorenrechte, um Dienste installieren zu können.", MsgBoxStyle.Exclamation)
            ' Holding Ctrl while the message is dismissed lets a non-admin continue anyway.
            If My.Computer.Keyboard.CtrlKeyDown = True Then
                'Continue.
                Return True
            End If
            Return False
        End If
    End Function

End Class
