''' <summary>
''' Result of clsConvert.Convert. The console stores it as a number and writes a failure as
''' "Error N" into the status file.
''' </summary>
Public Enum ErrStatus
    Ok = 0
    ''' <summary>Neither the target nor the source has the extension .01S or .CRBX.</summary>
    Dateiendung = 1
    ''' <summary>The PBXF file does not load as a document.</summary>
    PBXFLesen = 2
    ''' <summary>The export gave no text, e.g. for a document type other than A to D.</summary>
    Export = 3
    ''' <summary>The exchange file is no SIA 451 file or its import failed, or the SME file has a line that can't be read.</summary>
    Import = 4
    ''' <summary>The imported document gave no PBXF text.</summary>
    PBXFSchreiben = 5
    ''' <summary>A file could not be read or written, or another error broke the run.</summary>
    Ausnahme = 7
End Enum

''' <summary>
''' Converts a PBXF file into an exchange file (.01S, .CRBX) or back. The direction comes from
''' the extensions: a .01S or .CRBX target is an export, a .01S or .CRBX source an import.
''' </summary>
Public Class clsConvert

    ''' <summary>
    ''' Never throws; every failure returns its ErrStatus. Detailmengen (e.g. "1-99") chooses the
    ''' detail-quantity groups of a .CRBX. Fehlerdatei is the caller's status file, which the
    ''' caller writes.
    ''' </summary>
    Public Function Convert(Quelldatei As String, Zieldatei As String, Detailmengen As String, Fehlerdatei As String,
                            SMEDatei As String, KAGDatei As String, EGLDatei As String) As ErrStatus
        Try
            Dim Export As Boolean = Array.IndexOf({".01S", ".CRBX"}, IO.Path.GetExtension(Zieldatei).ToUpper()) >= 0
            Dim Austauschformat As String = IO.Path.GetExtension(If(Export, Zieldatei, Quelldatei)).ToUpper()
            ' Code page 850, as clsIfA92_SIA451 reads the .01S file.
            Dim cp850 As Text.Encoding = Text.Encoding.GetEncoding(850)

            Dim oPBXF As New clsPBXF
            If Export Then
                oPBXF.Dok_XMLString = IO.File.ReadAllText(Quelldatei)
                If oPBXF.LastError <> 0 Then Return ErrStatus.PBXFLesen
                p_Entwicklung(oPBXF.Dok)
            End If

            Select Case Austauschformat
                Case ".01S"
                    If Export Then
                        Dim s As String = New clsIfA92().Save_Dok_to_String(oPBXF.Dok, SMEDatei, KAGDatei, EGLDatei)
                        If s Is Nothing Then Return ErrStatus.Export
                        IO.File.WriteAllText(Zieldatei, s, cp850)
                        Return ErrStatus.Ok
                    Else
                        Dim s As String = IO.File.ReadAllText(Quelldatei, cp850)
                        ' Load_Dok_from_String leaves Dok as it is for a file that is no SIA 451 file, so the file is checked first.
                        If Not New clsIfA92_SIA451().Import_Initialize(s) Then Return ErrStatus.Import
                        Call New clsIfA92().Load_Dok_from_String(oPBXF.Dok, SMEDatei, KAGDatei, EGLDatei, s)
                        If oPBXF.Dok Is Nothing Then Return ErrStatus.Import
                    End If
                Case ".CRBX"
                    If Export Then Return If(New clsIfA18().Save_Dok_to_CRBX(oPBXF.Dok, Detailmengen, SMEDatei, KAGDatei, EGLDatei, Zieldatei), ErrStatus.Ok, ErrStatus.Export)
                    If Not New clsIfA18().Load_Dok_from_CRBX(oPBXF.Dok, SMEDatei, KAGDatei, EGLDatei, Quelldatei) Then Return ErrStatus.Import
                Case Else
                    Return ErrStatus.Dateiendung
            End Select

            '   Import: Dokument als PBXF schreiben
            Dim strPBXF As String = oPBXF.Dok_XMLString
            If String.IsNullOrEmpty(strPBXF) Then Return ErrStatus.PBXFSchreiben
            IO.File.WriteAllText(Zieldatei, strPBXF)
            Return ErrStatus.Ok

        Catch ex As Exception
            Return ErrStatus.Ausnahme
        End Try
    End Function

    ''' <summary>
    ''' The window's document type and address number (modWährendEntwicklung), when set, replace
    ''' those of the document to export: the address number goes where clsIfA92 reads the
    ''' exporting contractor, ExportUntAdrNr for A and C, WerkvertragUntAdrNr for D.
    ''' </summary>
    Private Sub p_Entwicklung(Dok As clsPBXF.DokPBXF)
        With Dok.Head.Dokument
            If Entwicklung_Dokumententyp IsNot Nothing Then .Dokumententyp = Entwicklung_Dokumententyp
            If Entwicklung_Adressnummer IsNot Nothing Then
                Select Case .Dokumententyp
                    Case "A", "C"
                        .ExportUntAdrNr = CInt(Entwicklung_Adressnummer)
                    Case "D"
                        .WerkvertragUntAdrNr = CInt(Entwicklung_Adressnummer)
                End Select
            End If
        End With
    End Sub

End Class
