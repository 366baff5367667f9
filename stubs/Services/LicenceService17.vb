' Stand-in for the licence service ch.crbonline.connect.LicenceService17 (005, 007): NOT the real
' service. SOAP 1.1 document/literal, namespace http://www.crbnet.ch/licence17, path /LicenceService17.
' It grants nothing: getLicenceUnlockInfo answers 100 with no lui and no signature, getLicenceInfo
' answers no result, and the two workstation operations are refused with a SOAP fault naming the
' customer and licence asked for.

Module LicenceService17

    Private Const Ns As String = "http://www.crbnet.ch/licence17"

    ''' <summary>The reply to one request, or Nothing for an operation the service has not.</summary>
    Public Function Answer(ByVal action As String, ByVal body As String) As String
        Dim op As String = action.Substring(action.LastIndexOf("/"c) + 1)
        Select Case op
            Case "getLicenceUnlockInfo"
                Return SoapEnvelope("<getLicenceUnlockInfoResponse xmlns=""" & Ns & """><getLicenceUnlockInfoResult>100</getLicenceUnlockInfoResult></getLicenceUnlockInfoResponse>")
            Case "getLicenceInfo"
                Return SoapEnvelope("<" & op & "Response xmlns=""" & Ns & """ />")
            Case "getSubscribedWorkStations", "unSubscribeWorkStation"
                Dim text As String = String.Format("Customer {0}, licence {1}: no licence is held here.", SoapValue(body, "customerID"), SoapValue(body, "licenseID"))
                Return SoapEnvelope("<s:Fault><faultcode>s:Client</faultcode><faultstring>" & Security.SecurityElement.Escape(text) & "</faultstring></s:Fault>")
        End Select
        Return Nothing
    End Function

End Module
