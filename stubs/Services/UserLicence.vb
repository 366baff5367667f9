' Stand-in for the user-licence web service (contract BauSLLicense.BauUserLicenceService, SOAP 1.1
' as 002's basicHttpBinding client sends it): NOT the real service. It grants nothing: every
' operation answers a refusal text for the given user.
Module UserLicence

    ''' <summary>The reply to one SOAP request of 002 (operation from the SOAPAction), or Nothing.</summary>
    Public Function Answer(ByVal action As String, ByVal body As String) As String
        Dim op As String = action.Substring(action.LastIndexOf("/"c) + 1)
        Select Case op
            Case "UserLicenceSubscribe", "UserLicenceUnsubscribe", "UserLicenceInfoLANLAVIK"
                Dim text As String = String.Format("Keine Benutzerlizenz für '{0}' (Stellvertreter, {1} abgelehnt)",
                                                   SoapValue(body, "UserID"), op)
                Return SoapEnvelope(New XElement(op & "Response", New XElement(op & "Result", text)).ToString())
        End Select
        Return Nothing
    End Function

End Module
