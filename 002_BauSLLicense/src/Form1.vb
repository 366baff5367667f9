' Lets a user subscribe to or unsubscribe from a licence through two buttons. Each click reads the
' name, ID and password fields, creates a new service proxy from configuration, calls the matching
' operation with a fixed application identifier and shows the reply in a message box. If anything
' fails, the exception message is shown instead.
Imports System.ServiceModel



Public Class Form1


    Private Sub btnLicenseNew_Click(sender As System.Object, e As System.EventArgs) Handles btnLicenseNew.Click
        Dim UserID As String
        Dim UserName As String
        Dim UserPassword As String
        Dim AppGUID As String


        Dim Answer As String


        ' Trim removes outer whitespace, so "  u1 " is sent as "u1".
        UserName = tbxUserName.Text.Trim
        UserID = tbxUserID.Text.Trim
        UserPassword = tbxUserPassword.Text.Trim
        AppGUID = "APP-GUID-PLACEHOLDER"

        Try


            Dim cli As BauSLLicense.BauUserLicenceServiceClient
            ' Made on each click from the configured endpoint.
            cli = New BauSLLicense.BauUserLicenceServiceClient


            Answer = cli.UserLicenceSubscribe(UserID, UserPassword, UserName, AppGUID)

            MsgBox("Antwort = " & vbCrLf & Answer)

        Catch ex As Exception
            ' Catches every exception, including a missing endpoint configuration or a call
            ' failure, and only reports its message.
            MsgBox("Problem beim Aufrufen des Web-Dienstes" & vbCrLf & ex.Message)

        End Try
    End Sub

    Private Sub btnLicenseEnd_Click(sender As System.Object, e As System.EventArgs) Handles btnLicenseEnd.Click
        Dim UserID As String
        Dim UserName As String
        Dim UserPassword As String
        Dim AppGUID As String


        Dim Answer As String


        UserName = tbxUserName.Text.Trim
        UserID = tbxUserID.Text.Trim
        UserPassword = tbxUserPassword.Text.Trim
        AppGUID = "APP-GUID-PLACEHOLDER"

        Try


            Dim cli As BauSLLicense.BauUserLicenceServiceClient
            cli = New BauSLLicense.BauUserLicenceServiceClient


            ' Uses the same inputs as the subscribe handler, and only the remote operation
            ' differs.
            Answer = cli.UserLicenceUnsubscribe(UserID, UserPassword, UserName, AppGUID)

            MsgBox("Antwort = " & vbCrLf & Answer)

        Catch ex As Exception
            MsgBox("Problem beim Aufrufen des Web-Dienstes" & vbCrLf & ex.Message)

        End Try

    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
