' Stand-in for the data service ch.crbonline.crbpartner.PartnerService17 (005, 007): NOT the real
' service. SOAP 1.1 document/literal, namespace http://www.crbnet.ch/partner17, path /PartnerService17.
' The login (loginWithLicenceUnlockInfo) is always refused with a non-zero result; logout answers
' empty.

Module PartnerService17

    Private Const Ns As String = "http://www.crbnet.ch/partner17"

    ''' <summary>The reply to one request, or Nothing for an operation the service has not.</summary>
    Public Function Answer(ByVal action As String, ByVal body As String) As String
        Dim op As String = action.Substring(action.LastIndexOf("/"c) + 1)
        Select Case op
            Case "loginWithLicenceUnlockInfo"
                Return SoapEnvelope("<loginWithLicenceUnlockInfoResponse xmlns=""" & Ns & """><loginWithLicenceUnlockInfoResult>1</loginWithLicenceUnlockInfoResult></loginWithLicenceUnlockInfoResponse>")
            Case "logout"
                Return SoapEnvelope("<logoutResponse xmlns=""" & Ns & """ />")
        End Select
        Return Nothing
    End Function

End Module
