' Registers a workstation for one or more customer and licence pairs with the LANLAVIK online
' services and saves the licence rights it collects as two local text files. Customer_Register
' drives the work: p_Customer_Register fetches an unlock info and key per pair and logs in with
' them, and p_Customer_Register_LUI then turns each parsed LUI into rights lines. Rights are
' gathered in two string arrays passed ByRef all the way down, with NPK chapter rights in one and
' every other product in the other. Slot 0 of each array is kept for a header, so the duplicate
' checks start at index 1.
Imports IxraRo.ch.crbonline

Public Class clsLANLAVIKOnline2
  Private mLANLAVIKLicence As ch.crbonline.connect.LicenceService17 = New ch.crbonline.connect.LicenceService17()
  Private mLANLAVIKOnline As crbpartner.PartnerService17 = New ch.crbonline.crbpartner.PartnerService17()
  Private mLANLAVIKFileLicence As New clsLANLAVIKFileLicence()
  Private mLANLAVIKFileCatalogue As New clsLANLAVIKFileCatalogue()
  Private npkk As clsNPKK
  Private npkkv As clsNPKKV
  Private bkp As clsBKP
  Private ekg As clsEKG

  Private Const mFormat_Datum = "yyyy-MM-dd"

  Private mUseDefaultCredentials As Boolean = False


  ''' <summary>
  ''' The cookie container lets cookies set by the login call go with later calls on the same proxy.
  ''' The timeout is 3,000,000 ms, which is 50 minutes.
  ''' </summary>
  Public Sub New()
    Me.mLANLAVIKOnline.CookieContainer = New Net.CookieContainer()
    Me.mLANLAVIKOnline.Timeout = 3000000
  End Sub

  Public Property LANLAVIKFolder() As String
  Public Property TempFolder() As String
  Public Property ErrorTitle() As String
  Public Property ErrorText() As String
  Public Property ErrorNr() As Integer
  Public Property InfoPDF() As Byte()
  Public Property InfoTXT() As String


#Region "Customer"
  ''' <summary>
  ''' customerIDs and licenseIDs are paired by index, so licenseIDs needs at least as many entries
  ''' as customerIDs. LANLAVIKFolder must be set first. Returning Nothing from this Boolean function
  ''' yields False.
  ''' </summary>
  Public Function Customer_Register(ByVal customerIDs() As String,
                                    ByVal licenseIDs() As String,
                                    ByVal workstationID As String) As Boolean
    Me.ErrorTitle = "Fehler Registrierung LANLAVIK-Online"
    ' Each array starts with one placeholder "0" in slot 0, which later becomes the header line.
    Dim NPKLizRechte() As String = New String() {"0"}
    Dim GLDLizRechte() As String = New String() {"0"}
    Dim count As Integer = customerIDs.Length
    Dim isSuccess(count - 1) As Boolean
    Dim result As Boolean = Me.p_Customer_Register(customerIDs, licenseIDs, workstationID, NPKLizRechte, GLDLizRechte, isSuccess)
    Dim i As Integer
    ' Each pair marked in isSuccess is unsubscribed from the workstation again, even when
    ' registration failed part way.
    For i = 0 To count - 1
      If isSuccess(i) Then
        Me.mLANLAVIKLicence.unSubscribeWorkStation(customerIDs(i), licenseIDs(i), workstationID)
      End If
    Next
    If result = False Then
      Return Nothing
    End If
    ''=== start debug
    If Diagnostics.Debugger.IsAttached Then Diagnostics.Debugger.Break()

    ' The rights lines are joined with LF, for example "WS1<TAB>2", then two "NPK<TAB>de<TAB>…"
    ' lines, giving one header and two rights.
    Dim NPKLizRechteTxt As String = Join(NPKLizRechte, vbLf)
    Dim NPKLizFileName As String = System.IO.Path.Combine(LANLAVIKFolder, "CRBlic_csd.cl1")
    Me.mLANLAVIKFileLicence.LANLAVIKFileLic_Save(NPKLizFileName, NPKLizRechteTxt)
    Dim GLDLizRechteTxt As String = Join(GLDLizRechte, vbLf)
    Dim GLDLizFileName As String = System.IO.Path.Combine(LANLAVIKFolder, "CRBlic_cla.cl1")
    Me.mLANLAVIKFileLicence.LANLAVIKFileLic_Save(GLDLizFileName, GLDLizRechteTxt)
    Return True
  End Function
  Private Function p_Customer_Register(ByRef customerIDs() As String,
                                  ByRef licenseIDs() As String,
                                  ByVal workstationID As String,
                                  ByRef NPKLizRechte() As String,
                                  ByRef GLDLizRechte() As String,
                                  ByRef Reg() As Boolean) As Boolean
    ' Only the return value 100 from getLicenceUnlockInfo counts as an invalid customer or licence
    ' number. Any other value is followed by a login with the returned LUI and key.
    Dim count As Integer = customerIDs.Length
    Dim LUI(count - 1) As String
    Dim Key(count - 1) As String

    For i As Integer = 0 To count - 1
      Dim ErrorInfo As String = String.Format("Unkorrekte Kundennummer ({0}) oder Lizenznummer ({1})", customerIDs(i), licenseIDs(i))
      Dim ok As Integer = Me.mLANLAVIKLicence.getLicenceUnlockInfo(customerIDs(i), licenseIDs(i), workstationID, LUI(i), Key(i))
      If ok = 100 Then
        Me.ErrorText = ErrorInfo
        Me.ErrorNr = 1
        Return False
      End If
      ' Reg is set once the unlock info has been obtained, so the caller unsubscribes this pair
      ' even if the later login or parse fails.
      Reg(i) = True
      Dim LoginInt As Integer = Me.mLANLAVIKOnline.loginWithLicenceUnlockInfo(LUI(i), Key(i))
      If LoginInt <> 0 Then
        Me.ErrorText = ErrorInfo & vbNewLine & "Fehler beim Login (" & LoginInt.ToString & ")"
        Me.ErrorNr = 2
        Return False
      End If
      Dim lui2 As New clsLUI
      If lui2.Dok_from_String(LUI(i)) = False Then
        Me.ErrorText = ErrorInfo & vbNewLine & "Die LUI kann nicht eingelesen werden"
        Me.ErrorNr = 3
        Return False
      End If

      Me.p_Customer_Register_LUI(NPKLizRechte, GLDLizRechte, lui2)
    Next

    ' After sorting, slot 0 is overwritten with the header. Subtraction binds tighter than &, so
    ' with three rights the length is 4 and the header reads "WS1<TAB>3".
    System.Array.Sort(NPKLizRechte)
    NPKLizRechte(0) = workstationID & vbTab & NPKLizRechte.Length - 1
    System.Array.Sort(GLDLizRechte)
    GLDLizRechte(0) = workstationID & vbTab & GLDLizRechte.Length - 1

    Return True
  End Function


  Private Sub p_Customer_Register_LUI(ByRef NPKLizRechte() As String,
                                      ByRef GLDLizRechte() As String,
                                      ByRef LUI As clsLUI)
    ' SprCode is declared outside the loop. For a workstation language other than de, fr or it, it
    ' keeps the value from the previous iteration.
    Dim SprCode As crbpartner.TLanguage

    Dim Kundnr As String = LUI.Dok.Anwender.Nummer
    Dim Lizenznummer As String = LUI.Dok.Lizenz.Nummer
    Dim ValidFrom As String = LUI.Dok.Lizenz.GültigVon
    Dim ValidTo As String = LUI.Dok.Lizenz.GültigBis

    ' Every licence right is processed once per workstation language. Products other than NPK go
    ' to the GLD list with the raw language string.
    For Each Sprache In LUI.Dok.Lizenz.Arbeitsplätze
      Select Case Sprache.Sprache
        Case "de"
          SprCode = crbpartner.TLanguage.Deutsch
        Case "fr"
          SprCode = crbpartner.TLanguage.Francais
        Case "it"
          SprCode = crbpartner.TLanguage.Italiano
        Case Else
      End Select

      For Each Lizenz In LUI.Dok.Lizenzrechte
        Select Case Lizenz.Produkt
          Case "NPK"
            Dim NPKVersions() As crbpartner.NPKVersion
            ' One NPK line is produced for each version the service returns for this chapter and
            ' language.
            NPKVersions = Me.mLANLAVIKOnline.getNPKVersions(Lizenz.Kapitelnummer, SprCode)
            Dim v As crbpartner.NPKVersion
            For Each v In NPKVersions
              Dim OKDown As Integer
              OKDown = Me.p_Download_NPKLizenzierung_Kapitel(Lizenz, v,
                                                  NPKLizRechte, ValidFrom, ValidTo, Kundnr, Lizenznummer)
            Next v
          Case Else
            '' ==== es wird nicht mehr nach GLD unterschieden
            Dim OKDown As Integer = Me.p_Download_NPKLizenzierung_Lizenz(Lizenz, GLDLizRechte, Sprache.Sprache, ValidFrom, ValidTo, Kundnr, Lizenznummer)
        End Select
      Next
    Next Sprache

  End Sub

  Private Function p_Download_NPKLizenzierung_Kapitel(ByVal kap As clsLUI.DokLUI.E_Lizenzrechte,
                                                       ByVal ver As crbpartner.NPKVersion,
                                                       ByRef LizRechte() As String,
                                                       ByVal ValidFrom As String,
                                                       ByVal ValidUntil As String,
                                                       ByVal KundenNr As String,
                                                       ByVal LizenzNr As String) As Integer

    ' The language defaults to "de" when the version's language matches none of the three cases.
    Dim sprCode As String = "de"
    Select Case ver.language
      Case IxraRo.ch.crbonline.crbpartner.TLanguage.Deutsch
        sprCode = "de"
      Case IxraRo.ch.crbonline.crbpartner.TLanguage.Francais
        sprCode = "fr"
      Case IxraRo.ch.crbonline.crbpartner.TLanguage.Italiano
        sprCode = "it"
    End Select

    ' CDate parses the dates using the current culture, and they are rewritten as yyyy-MM-dd. The
    ' non-NPK path keeps the raw strings.
    Dim GültigVonNPK As String = CDate(ValidFrom).ToString(mFormat_Datum)
    Dim GültigBisNPK As String = CDate(ValidUntil).ToString(mFormat_Datum)

    Dim Kapitel As Integer = CInt(kap.Kapitelnummer)
    ' Chapters outside 100–999 give return code 2, and no line is added.
    If Kapitel < 100 Or Kapitel > 999 Then
      Return 2
    End If

    Dim version As Integer = ver.version
    Dim modusNPK As Integer = CInt(kap.Benutzungsrecht)
    ' Mode 1 gives use "1" and change "0". Mode 2 or 3 gives "1" and "1". Any other mode gives "0"
    ' and "0".
    Dim rechtBenutzenNPK As String = IIf(modusNPK = 1 Or modusNPK = 2 Or modusNPK = 3, "1", "0")
    Dim rechtAendernNPK As String = IIf(modusNPK = 2 Or modusNPK = 3, "1", "0")
    Dim ReleaseYear As Integer = ver.releaseYear
    Dim Stand As Integer = ver.stand

    Dim LizRech As String = Join(New String() {"NPK", sprCode, version, Kapitel, GültigVonNPK, GültigBisNPK, rechtBenutzenNPK, rechtAendernNPK, ReleaseYear, Stand, KundenNr, LizenzNr}, vbTab)

    ' The trailing tab makes the chapter match as a whole field. The first line found for a
    ' language, version and chapter is kept, and later ones are dropped.
    Dim SearchString As String = "NPK" & vbTab & sprCode & vbTab & version & vbTab & Kapitel & vbTab

    Dim Count As Integer = If(LizRechte Is Nothing, 0, LizRechte.Length)
    Dim Found As Boolean = False
    For i As Integer = 1 To Count - 1
      If LizRechte(i).StartsWith(SearchString) Then Found = True : Exit For
    Next i

    If Found = False Then
      ' ReDim Preserve grows the array by one. Because the parameter is ByRef, the caller sees the
      ' new array.
      ReDim Preserve LizRechte(Count)
      LizRechte(Count) = LizRech
    End If
    Return 0
  End Function


  Private Function p_Download_NPKLizenzierung_Lizenz(ByVal Lizenz As clsLUI.DokLUI.E_Lizenzrechte,
                                                     ByRef LizRechte() As String,
                                                     ByVal SprCode As String,
                                                     ByVal ValidFrom As String,
                                                     ByVal ValidUntil As String,
                                                     ByVal KundenNr As String,
                                                     ByVal LizenzNr As String) As Integer

    ' Only de, fr, it and en are accepted. Any other code returns 1 without adding a line.
    Select Case SprCode
      Case "de", "fr", "it", "en"
      Case Else
        Return 1 'Unkorrekter SpracheCode
    End Select
    Dim prod As String = Lizenz.Produkt
    Dim ver As Integer = 0

    ' The version is always 0 here, so this prefix keeps one line per product and language.
    Dim searchString As String = prod & vbTab & SprCode & vbTab & ver.ToString

    Dim modusNPK As Integer = CInt(Lizenz.Benutzungsrecht)
    Dim rechtBenutzenNPK As String = IIf(modusNPK = 1 Or modusNPK = 2 Or modusNPK = 3, "1", "0")
    Dim rechtAendernNPK As String = IIf(modusNPK = 2 Or modusNPK = 3, "1", "0")

    Dim LicRecht As String = Join(New String() {searchString, ValidFrom, ValidUntil, rechtBenutzenNPK, rechtAendernNPK, KundenNr, LizenzNr}, vbTab)

    Dim Count As Integer = If(LizRechte Is Nothing, 0, LizRechte.Length)
    Dim Found As Boolean = False

    For i As Integer = 1 To Count - 1
      If LizRechte(i).StartsWith(searchString) Then Found = True : Exit For
    Next i
    If Found = False Then
      ReDim Preserve LizRechte(Count)
      LizRechte(Count) = LicRecht
    End If

    Return 0


    End Function
#End Region

End Class
