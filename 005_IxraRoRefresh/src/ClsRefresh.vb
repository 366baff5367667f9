' Refreshes stored licence files through two web services. LizenzLesen reads each unlock-info file
' in the folder and fetches fresh unlock info and a signature for it. It then logs in with them
' and turns each right of use into entries in the shared mLizenz buffer. LizenzErsetzen depends on
' a successful LizenzLesen, because it writes mLUI, mSIG and mLizenz back to disk. When the
' program runs with dialogue, a suffix is added to every file path whose age is checked and to
' every path that is written.
Imports System.IO
Imports System.Xml

Public Class ClsRefresh

	''' <summary>
	''' One licence entry. Typ, Sprache, Versionsjahr and Kapitelnummer together form its identity,
	''' which is used both to reject duplicates and to sort. Kapitelnummer, Ausgabejahr and
	''' Kapitelstand are set only for NPK and are 0 for all other types.
	''' </summary>
	Private Structure LizDef
		Dim Typ As String
		Dim Sprache As String
		Dim Versionsjahr As Integer
		Dim Kapitelnummer As Integer
		Dim GültigVon As DateTime
		Dim GültigBis As DateTime
		Dim Leserecht As Boolean
		Dim Vollzugriff As Boolean
		Dim Ausgabejahr As Integer
		Dim Kapitelstand As Integer
		Dim Kundennummer As String
		Dim Lizenznummer As String
	End Structure

	Private mLANLAVIKOnlineWS_License As ch.crbonline.connect.LicenceService17
	Private mLANLAVIKOnlineWS_Data As ch.crbonline.crbpartner.PartnerService17

	Private mCL1 As New clsLANLAVIKFileLicence

	Private mLANLAVIKOrdner As String
	''' <summary>
	''' Parallel arrays indexed by file: a path, the unlock info fetched for it and the signature
	''' fetched for it share the same index.
	''' </summary>
	Private mLizenzdateien() As String
	Private mLUI() As String
	Private mSIG() As String
	Private mLUI_Anzahl As Integer
	''' <summary>
	''' Only the first mLizenzAnzahl slots hold entries, and mLizenzDim is the number of slots added
	''' when the array grows.
	''' </summary>
	Private mLizenz() As LizDef
	Private mLizenzAnzahl As Integer
	Private mLizenzDim As Integer

	Private mDateiendungsZusatz As String = Nothing

	Public Sub New(LANLAVIKOrdner As String)
		mLANLAVIKOrdner = LANLAVIKOrdner

		mLANLAVIKOnlineWS_License = New ch.crbonline.connect.LicenceService17

		mLANLAVIKOnlineWS_Data = New ch.crbonline.crbpartner.PartnerService17
		' The cookie container keeps the cookies set by the login call, so the version queries and
		' logout that follow are sent in that session.
		mLANLAVIKOnlineWS_Data.CookieContainer = New Net.CookieContainer
		' Timeout is in milliseconds, so 3,000,000 allows a call to run for up to 50 minutes.
		mLANLAVIKOnlineWS_Data.Timeout = 3000000

		If My.Application.ProgramWithDialogue Then
			mDateiendungsZusatz = "_x2"
		End If
	End Sub

	''' <summary>
	''' Returns False without contacting any service if no file matches or none is old enough. After
	''' that, any parse, validation or service failure ends the whole run with False.
	''' </summary>
	Public Function LizenzLesen() As Boolean
		Try
			mLizenzdateien = Directory.GetFiles(mLANLAVIKOrdner, "CRBwslic_*_lui*.cl1")
			mLUI_Anzahl = mLizenzdateien.Length

			If mLUI_Anzahl = 0 Then
				Return False
			End If

			' A refresh runs only if at least one file is MinTageAlter or more days old. With 28,
			' a file written 30 days ago qualifies and one written 27 days ago does not. If the
			' file is missing, GetLastWriteTime returns its 1601 default, so the file counts as
			' old.
			Dim MinTageAlter As Integer = 28

			Dim WithDialogue As Boolean = False
			If My.Application.ProgramWithDialogue Then
				MinTageAlter = 0
			End If

			For i As Integer = 0 To mLUI_Anzahl - 1
				Dim FileAge As Date = File.GetLastWriteTime(mLizenzdateien(i) & mDateiendungsZusatz)

				If DateDiff(DateInterval.Day, FileAge, Now) >= MinTageAlter Then
					WithDialogue = True
					Exit For
				End If
			Next

			If Not WithDialogue Then
				Return False
			End If

			Array.Resize(mLUI, mLUI_Anzahl)
			Array.Resize(mSIG, mLUI_Anzahl)

			Dim CustomerID(mLUI_Anzahl - 1) As String
			Dim LicenseID(mLUI_Anzahl - 1) As String
			Dim WorkstationID(mLUI_Anzahl - 1) As String

			' Starts with 10000 slots. p_Hinzufügen grows the array by the same amount when it is
			' full, and the array is trimmed after the loop.
			mLizenzDim = 10000
			ReDim Preserve mLizenz(mLizenzDim - 1)
			mLizenzAnzahl = 0

			Dim xD As New XmlDocument

			For l As Integer = 0 To mLUI_Anzahl - 1
				Dim xIn As String = mCL1.LANLAVIKFileLic_Load(mLizenzdateien(l))
				xD.LoadXml(xIn)

				Dim xN As XmlNode = xD.SelectSingleNode("licenceunlockinfo")

				CustomerID(l) = xN.SelectSingleNode("customer/@nr").Value
				LicenseID(l) = xN.SelectSingleNode("licence/@nr").Value
				WorkstationID(l) = xN.SelectSingleNode("licence/workstation").InnerText

				Dim LizLanguages() As String = Nothing
				Dim LizQuantity() As Integer = Nothing

				' Each quantity element gives one language, taken lowercased from its first
				' attribute, and a count. Only de, fr or it with a count of at least 1 is
				' accepted.
				Dim xNL_Quantity As XmlNodeList = xN.SelectNodes("licence/quantity")

				If xNL_Quantity.Count < 1 Then
					Return False
				End If

				Dim LizNumber As Integer = xNL_Quantity.Count

				ReDim Preserve LizLanguages(LizNumber - 1)
				ReDim Preserve LizQuantity(LizNumber - 1)

				For k As Integer = 0 To LizNumber - 1
					Dim xN2 As XmlNode = xNL_Quantity.Item(k)
					LizLanguages(k) = xN2.Attributes.Item(0).InnerText.ToLower
					LizQuantity(k) = CInt(xN2.InnerText)

					If Not {"de", "fr", "it"}.Contains(LizLanguages(k)) Then
						Return False
					End If

					If LizQuantity(k) < 1 Then
						Return False
					End If
				Next

				' Fills mLUI(l) and mSIG(l) by reference. After a successful login, p_Logout is
				' reached on every path: at the end of the pass, on a failed add, or in the catch.
				If Not p_GetLicenseUnlockInfo(CustomerID(l), LicenseID(l), WorkstationID(l), mLUI(l), mSIG(l)) Then
					Return False
				End If

				If Not p_Login(mLUI(l), mSIG(l)) Then
					Return False
				End If

				' Validity dates and rights of use are read from the freshly fetched unlock info,
				' not from the stored file.
				xD.LoadXml(mLUI(l))
				xN = xD.SelectSingleNode("licenceunlockinfo")

				Dim validfrom As String = xN.SelectSingleNode("licence/validfrom").InnerText
				Dim validuntil As String = xN.SelectSingleNode("licence/validuntil").InnerText

				Dim xNL_ROU As XmlNodeList = xN.SelectNodes("rightofuse")

				' Every right of use is paired with every licensed language. For example, 3 rights
				' and 2 languages give 6 calls. Usage type "2" means full access; any other type
				' means read only.
				For j As Integer = 0 To xNL_ROU.Count - 1
					Dim Produkt As String = xNL_ROU.Item(j).SelectSingleNode("product").InnerText
					Dim Chapter As String = xNL_ROU.Item(j).SelectSingleNode("chapter").InnerText
					Dim Use As String = xNL_ROU.Item(j).SelectSingleNode("usagetype").InnerText

					For k As Integer = 0 To LizNumber - 1
						If Not p_Hinzufügen_Lizenz(Produkt, LizLanguages(k), Chapter, (Use = "2"), validfrom, validuntil, CustomerID(l), LicenseID(l)) Then
							p_Logout()
							Return False
						End If
					Next
				Next

				p_Logout()
			Next

			' If nothing was added, this becomes ReDim Preserve to upper bound -1, which leaves an
			' empty array and an empty sort.
			ReDim Preserve mLizenz(mLizenzAnzahl - 1)

			Dim keys(mLizenzAnzahl - 1) As String

			For i As Integer = 0 To mLizenzAnzahl - 1
				With mLizenz(i)
					' The key is compared as text, so chapter 102 sorts before chapter 23.
					' Array.Sort reorders mLizenz in step with keys.
					keys(i) = .Typ & vbTab & .Sprache & vbTab & .Versionsjahr.ToString & vbTab & .Kapitelnummer.ToString
				End With
			Next

			Array.Sort(keys, mLizenz)

			Return True
		Catch ex As Exception
			p_Logout()
			Return False
		End Try
	End Function

	''' <summary>
	''' Counts as success only when the service returns 0. An exception is treated as failure.
	''' </summary>
	Private Function p_GetLicenseUnlockInfo(CustomerID As String, LicenseID As String, WorkstationID As String, ByRef LUI As String, ByRef SIG As String) As Boolean
		Try
			Dim result As Boolean = (mLANLAVIKOnlineWS_License.getLicenceUnlockInfo(CustomerID, LicenseID, WorkstationID, LUI, SIG) = 0)
			Return result
		Catch ex As Exception
			Return False
		End Try
	End Function

	Private Function p_Login(LUI As String, SIG As String) As Boolean
		Try
			Dim result As Boolean = (mLANLAVIKOnlineWS_Data.loginWithLicenceUnlockInfo(LUI, SIG) = 0)
			Return result
		Catch ex As Exception
			Return False
		End Try
	End Function

	Private Function p_Logout() As Boolean
		Try
			mLANLAVIKOnlineWS_Data.logout()
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Copies version, release year and stand into three parallel arrays of the same length, so
	''' index i in each array describes the same version. A null or empty reply is a failure.
	''' </summary>
	Private Function p_GetNPKVersions(Kapitel As String, Sprache As String, ByRef Versionsjahr() As Integer, ByRef Ausgabejahr() As Integer, ByRef Kapitelstand() As Integer) As Boolean
		Try
			Dim xNL_Version() As ch.crbonline.crbpartner.NPKVersion = mLANLAVIKOnlineWS_Data.getNPKVersions(Kapitel, p_TLanguage(Sprache))

			If xNL_Version Is Nothing Then
				Return False
			End If

			Dim xNLanz As Integer = xNL_Version.Length

			If xNLanz < 1 Then
				Return False
			End If

			ReDim Preserve Versionsjahr(xNLanz - 1)
			ReDim Preserve Ausgabejahr(xNLanz - 1)
			ReDim Preserve Kapitelstand(xNLanz - 1)

			For j As Integer = 0 To xNLanz - 1
				Versionsjahr(j) = xNL_Version(j).version
				Ausgabejahr(j) = xNL_Version(j).releaseYear
				Kapitelstand(j) = xNL_Version(j).stand
			Next

			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	Private Function p_TLanguage(Sprachcode As String) As ch.crbonline.crbpartner.TLanguage
		Select Case Sprachcode.ToLower
			Case "de"
				Return ch.crbonline.crbpartner.TLanguage.Deutsch
			Case "fr"
				Return ch.crbonline.crbpartner.TLanguage.Francais
			Case "it"
				Return ch.crbonline.crbpartner.TLanguage.Italiano
			Case "en"
				Return ch.crbonline.crbpartner.TLanguage.English
			Case Else
				Return ch.crbonline.crbpartner.TLanguage.Deutsch
		End Select
	End Function

	Private Function p_GetBKPVersions(Sprache As String, ByRef Versionsjahr() As Integer) As Boolean
		Try
			Dim xI() As Integer = mLANLAVIKOnlineWS_Data.getBKPVersions(p_TLanguage(Sprache))
			If xI Is Nothing Then
				Return False
			End If

			If xI.Length < 1 Then
				Return False
			End If

			Versionsjahr = xI
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	Private Function p_GetSKPVersions(Sprache As String, ByRef Versionsjahr() As Integer) As Boolean
		Try
			Dim xI() As Integer = mLANLAVIKOnlineWS_Data.getSKPVersions(p_TLanguage(Sprache))
			If xI Is Nothing Then
				Return False
			End If

			If xI.Length < 1 Then
				Return False
			End If

			Versionsjahr = xI
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Maps each EBKP type to the product number the service expects. Any other type fails before
	''' the service is called.
	''' </summary>
	Private Function p_GetEBKPVersions(Typ As String, Sprache As String, ByRef Versionsjahr() As Integer) As Boolean
		Try
			Dim Product As Integer
			Select Case Typ.ToUpper
				Case "EBKP-H"
					Product = 51
				Case "EBKP-T"
					Product = 52
				Case "EBKP-S"
					Product = 53
				Case Else
					Return False
			End Select

			Dim xI() As Integer = mLANLAVIKOnlineWS_Data.getEBKPVersions(Product, p_TLanguage(Sprache))
			If xI Is Nothing Then
				Return False
			End If

			If xI.Length < 1 Then
				Return False
			End If

			Versionsjahr = xI
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Adds one entry per version year. A failed SKP lookup falls back to the single year 2006, and
	''' an unknown product gets one entry with year 0. Exceptions from CInt or CDate are not caught
	''' here and end LizenzLesen through its catch.
	''' </summary>
	Private Function p_Hinzufügen_Lizenz(Produkt As String, SprachCode As String, Chapter As String, Vollzugriff As Boolean, validfrom As String, validuntil As String, CustomerID As String, LicenseID As String) As Boolean
		Dim Versionsjahr() As Integer = Nothing
		Dim Ausgabejahr() As Integer = Nothing
		Dim Kapitelstand() As Integer = Nothing
		Dim istNPK As Boolean = False

		Select Case Produkt.ToUpper
			Case "NPK"
				istNPK = True
				If Not p_GetNPKVersions(Chapter, SprachCode, Versionsjahr, Ausgabejahr, Kapitelstand) Then
					Return False
				End If
			Case "BKP"
				If Not p_GetBKPVersions(SprachCode, Versionsjahr) Then
					Return False
				End If
			Case "SKP"
				If Not p_GetSKPVersions(SprachCode, Versionsjahr) Then
					ReDim Versionsjahr(0)
					Versionsjahr(0) = 2006
				End If
			Case "EBKP-H", "EBKP-T", "EBKP-S"
				If Not p_GetEBKPVersions(Produkt, SprachCode, Versionsjahr) Then
					Return False
				End If
			Case Else
				ReDim Versionsjahr(0)
		End Select

		For i As Integer = 0 To Versionsjahr.Length - 1
			Dim Liz As LizDef

			Liz.Typ = Produkt
			Liz.Sprache = SprachCode
			Liz.Versionsjahr = Versionsjahr(i)
			Liz.Kapitelnummer = If(istNPK, CInt(Chapter), 0)
			Liz.GültigVon = CDate(validfrom)
			Liz.GültigBis = CDate(validuntil)
			Liz.Leserecht = True
			Liz.Vollzugriff = Vollzugriff
			Liz.Ausgabejahr = If(istNPK, Ausgabejahr(i), 0)
			Liz.Kapitelstand = If(istNPK, Kapitelstand(i), 0)
			Liz.Kundennummer = CustomerID
			Liz.Lizenznummer = LicenseID

			' The return value is ignored, so a duplicate identity is skipped and the first entry
			' with that identity is kept.
			p_Hinzufügen(Liz)
		Next

		Return True
	End Function

	Private Function p_Hinzufügen(Liz As LizDef) As Boolean
		For i As Integer = 0 To mLizenzAnzahl - 1
			If mLizenz(i).Typ = Liz.Typ AndAlso
				mLizenz(i).Sprache = Liz.Sprache AndAlso
				mLizenz(i).Versionsjahr = Liz.Versionsjahr AndAlso
				mLizenz(i).Kapitelnummer = Liz.Kapitelnummer Then
				Return False
			End If
		Next

		' Grows the array when the count passes its length. For example, the 10001st entry grows
		' it from 10000 to 20000 slots.
		mLizenzAnzahl += 1
		If mLizenzAnzahl > mLizenz.Length Then
			ReDim Preserve mLizenz(mLizenz.Length + mLizenzDim - 1)
		End If

		mLizenz(mLizenzAnzahl - 1) = Liz
		Return True
	End Function

	Public Sub Test()
	End Sub

	''' <summary>
	''' Any exception returns False, and files saved before the exception stay written.
	''' </summary>
	Public Function LizenzErsetzen() As Boolean
		Try
			Dim CRBlicFileName_cla As String = Path.Combine(mLANLAVIKOrdner, "CRBlic_cla.cl1")
			Dim CRBlicFileName_csd As String = Path.Combine(mLANLAVIKOrdner, "CRBlic_csd.cl1")

			Dim xOld_cla As String = mCL1.LANLAVIKFileLic_Load(CRBlicFileName_cla)
			Dim xOld_csd As String = mCL1.LANLAVIKFileLic_Load(CRBlicFileName_csd)

			' Only the text before the first tab of each old file is kept as the header. If there
			' is no tab, IndexOf returns -1, Substring throws, and the method returns False.
			Dim xClaHead As String = xOld_cla.Substring(0, xOld_cla.IndexOf(vbTab))
			Dim xCsdHead As String = xOld_csd.Substring(0, xOld_csd.IndexOf(vbTab))

			Dim xANZ_Liz As Integer = 0
			Dim xANZ_Pk As Integer = 0
			' Slot 0 is reserved for the header, so entries fill slots from 1 upward.
			' mLizenzAnzahl+1 slots is enough even if every entry falls into one list.
			Dim xLizenzenliste(mLizenzAnzahl) As String
			Dim xPCKliste(mLizenzAnzahl) As String

			For i As Integer = 0 To mLizenzAnzahl - 1
				With mLizenz(i)
					' NPK entries go to the csd list with chapter, release year and stand columns;
					' all other entries go to the cla list. Dates are written as yyyy-MM-dd and
					' flags as 1 or 0.
					If String.Compare(mLizenz(i).Typ, "NPK", True) = 0 Then
						xANZ_Pk += 1
						xPCKliste(xANZ_Pk) = .Typ & vbTab & .Sprache & vbTab & .Versionsjahr.ToString & vbTab & .Kapitelnummer.ToString & vbTab & .GültigVon.ToString("yyyy-MM-dd") & vbTab & .GültigBis.ToString("yyyy-MM-dd") & vbTab & If(.Leserecht, "1", "0") & vbTab & If(.Vollzugriff, "1", "0") & vbTab & .Ausgabejahr.ToString & vbTab & .Kapitelstand.ToString & vbTab & .Kundennummer & vbTab & .Lizenznummer
					Else
						xANZ_Liz += 1
						xLizenzenliste(xANZ_Liz) = .Typ & vbTab & .Sprache & vbTab & .Versionsjahr.ToString & vbTab & .GültigVon.ToString("yyyy-MM-dd") & vbTab & .GültigBis.ToString("yyyy-MM-dd") & vbTab & If(.Leserecht, "1", "0") & vbTab & If(.Vollzugriff, "1", "0") & vbTab & .Kundennummer & vbTab & .Lizenznummer
					End If
				End With
			Next

			' The header line is the kept head followed by a tab and the entry count. For example,
			' 3 NPK entries give head, tab, 3.
			xPCKliste(0) = xCsdHead & vbTab & xANZ_Pk.ToString

			xLizenzenliste(0) = xClaHead & vbTab & xANZ_Liz.ToString

			ReDim Preserve xPCKliste(xANZ_Pk)
			ReDim Preserve xLizenzenliste(xANZ_Liz)

			Dim xNew_cla As String = Join(xLizenzenliste, vbLf)
			Dim xNew_csd As String = Join(xPCKliste, vbLf)

			If My.Application.ProgramWithDialogue Then	  'Vergleich mit dem Original (keine Änderung darf entstehen)
				If xNew_cla = xOld_cla Then
					'OK
					Stop
				Else
					'Falsch!!!
					Stop
				End If

				If xNew_csd = xOld_csd Then
					'OK
					Stop
				Else
					'Falsch!!!!!
					Stop
				End If
			End If

			Dim xLUI_FileNames_sig(mLUI_Anzahl - 1) As String

			For i As Integer = 0 To mLUI_Anzahl - 1
				'Neuer Code ab 2020-07-20
				'Vorher crbwslic_firma.cl1_x2
				'Neu		 crbwslic_firma_sig.cl1_x2
				xLUI_FileNames_sig(i) = mLizenzdateien(i)
				' The search lowercases the name, but Mid writes at the same position in the
				' original, so name_LUI1.cl1 becomes name_sig1.cl1.
				Dim xPos As Integer = xLUI_FileNames_sig(i).ToLower.LastIndexOf("_lui")
				Mid(xLUI_FileNames_sig(i), 1 + xPos, 4) = "_sig"
			Next

			For i As Integer = 0 To mLUI_Anzahl - 1
				' When the suffix is set, every save goes to a suffixed path and the files that
				' were read are left unchanged.
				mCL1.LANLAVIKFileLic_Save(mLizenzdateien(i) & mDateiendungsZusatz, mLUI(i))
				mCL1.LANLAVIKFileLic_Save(xLUI_FileNames_sig(i) & mDateiendungsZusatz, mSIG(i))
			Next

			mCL1.LANLAVIKFileLic_Save(CRBlicFileName_cla & mDateiendungsZusatz, xNew_cla)
			mCL1.LANLAVIKFileLic_Save(CRBlicFileName_csd & mDateiendungsZusatz, xNew_csd)

			If My.Application.ProgramWithDialogue Then
				Stop
			End If

			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function
End Class
