Public Class clsIfA18_Dokumente

    ''' <summary>
    ''' Each entry links a requested file name, with its Typ, KPosNr, VarNr and ID, to the name
    ''' actually handed out for it in DateinameCRBX.
    ''' </summary>
    Private Structure DateiDef
        Dim Typ As String
        Dim KPosNr As Integer
        Dim VarNr As Integer
        Dim ID As Integer
        Dim Dateiname As String
        Dim DateinameCRBX As String
    End Structure
    ''' <summary>
    ''' Stays Nothing until the first DateinameEinmalig call, then grows by one element per call
    ''' through ReDim Preserve.
    ''' </summary>
    Dim Dateien As DateiDef() = Nothing

    Private Structure PRDDef
        Dim KPosNr As Integer
        Dim VarNr As Integer
        Dim ID As Integer
        Dim Textzeilen As String
    End Structure
    Dim PRDs As PRDDef() = Nothing

    Public Function DateinameEinmalig(ByVal Typ As String,
                              ByVal KPosNr As Integer,
                              ByVal VarNr As Integer,
                              ByVal ID As Integer,
                              ByVal Dateiname As String) As String

        ' 11-06-20 neues Rename

        Dim Neuname As String = Dateiname
        Dim n As Integer
        ' With no recorded entries yet, the requested name is returned unchanged.
        If Dateien Is Nothing Then
            n = 0
        Else
            n = Dateien.Length
            Dim PasstNicht As Boolean
            Dim PruefNr As Integer = 1
            Dim i As Integer = PruefNr
            ' On the first pass the plain Dateiname is tried; each clash raises i, so the next
            ' tries are IfA18_RenameFile(Dateiname, "2"), then "3", and so on until no recorded
            ' name matches.
            Do
                If i = PruefNr Then   ' erster Versuch
                    Neuname = Dateiname
                Else
                    Neuname = IfA18_RenameFile(Dateiname, i.ToString)
                End If
                PasstNicht = True
                For j = n - 1 To 0 Step -1
                    ' The comparison ignores case, so "A.pdf" clashes with "a.PDF"; names produced
                    ' by earlier renames are checked too.
                    If String.Compare(Neuname, Dateien(j).DateinameCRBX, True) = 0 Then
                        PasstNicht = False
                        i += 1
                        Exit For
                    End If
                Next
            Loop Until PasstNicht
        End If

        ' The entry is appended even if the same key was recorded before, so asking twice for one
        ' file gives two entries with different names.
        n += 1
        ReDim Preserve Dateien(n - 1)
        With Dateien(n - 1)
            .Typ = Typ
            .KPosNr = KPosNr
            .VarNr = VarNr
            .ID = ID
            .Dateiname = Dateiname
            .DateinameCRBX = Neuname
        End With
        Return Neuname

    End Function

    ''' <summary>
    ''' Matches on Typ, KPosNr, VarNr and the requested name, case-sensitively and without ID; the
    ''' first match wins, and an unknown file gets its own name back.
    ''' </summary>
    Public Function DateinameCRBX(ByVal Typ As String,
                           ByVal KPosNr As Integer,
                           ByVal VarNr As Integer,
                           ByVal Dateiname As String) As String
        If Dateien IsNot Nothing Then
            For Each Datei In Dateien
                If Typ = Datei.Typ AndAlso
                    KPosNr = Datei.KPosNr AndAlso
                    VarNr = Datei.VarNr AndAlso
                    Dateiname = Datei.Dateiname Then
                    Return Datei.DateinameCRBX
                End If
            Next
        End If
        Return Dateiname
    End Function

    ''' <summary>
    ''' Appends without checking for an existing entry with the same KPosNr and VarNr.
    ''' </summary>
    Public Sub PRD_hinzufügen(ByVal KPosNr As Integer,
                       ByVal VarNr As Integer,
                       ByVal ID As Integer,
                       ByVal Textzeilen As String)
        Dim n As Integer
        If PRDs Is Nothing Then
            n = 0
        Else
            n = PRDs.Length
        End If
        n += 1
        ReDim Preserve PRDs(n - 1)
        With PRDs(n - 1)
            .KPosNr = KPosNr
            .VarNr = VarNr
            .ID = ID
            .Textzeilen = Textzeilen
        End With
    End Sub

    ''' <summary>
    ''' Returns the earliest entry for KPosNr and VarNr, ignoring ID, or Nothing when none exists.
    ''' </summary>
    Public Function PRD_Textzeilen(ByVal KPosNr As Integer,
                                    ByVal VarNr As Integer) As String
        If PRDs IsNot Nothing Then
            For Each PRD In PRDs
                If PRD.KPosNr = KPosNr AndAlso PRD.VarNr = VarNr Then
                    Return PRD.Textzeilen
                End If
            Next
        End If
        Return Nothing
    End Function

End Class
