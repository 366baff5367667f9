''' <summary>
''' Keeps a table of records parsed from tab-separated lines and answers lookups on it by chapter
''' and position number. Setzen fills the table and must run before any lookup, and each call
''' replaces the previous contents. Every lookup goes through p_SuchePos, a linear search on the
''' combined key KapitelNr * 1000000 + PositionNr, where chapter records carry the chapter number
''' alone as key. Einfügepunkt also parses a record's insertion field into a row and a column
''' number.
''' </summary>
Public Class clsIfA92_SME
    Private SME() As SMEDef
    ''' <summary>
    ''' Count of valid entries in SME; searches stop here, so after Setzen(Nothing) the entries left
    ''' in the array are ignored.
    ''' </summary>
    Private AnzSME As Integer

    Private Structure SMEDef
        Dim KapPosNr As Integer
        Dim Suchtitel As String
        Dim Mengeneinheit As String 'Für Kapitel wird im Suchtitel ein Tab gefolgt von der Mengeneinheit hinzugefügt
        Dim Einfügeposition As String
    End Structure

    Public Sub New()

    End Sub

    Public Sub Setzen(ByVal SMEZeilen() As String)
        'Setzt die Inhalte der Strukturvariablen entsprechend den übergebenen Zeilen
        If SMEZeilen Is Nothing Then
            AnzSME = 0
            Exit Sub
        End If
        AnzSME = SMEZeilen.Length
        ' ReDim without Preserve discards earlier entries, so a column left empty below keeps its
        ' field at Nothing.
        ReDim SME(AnzSME - 1)
        For i As Integer = 0 To AnzSME - 1
            ' Each line needs at least four tab-separated columns and a numeric first one, e.g.
            ' "3000012<Tab>title<Tab>m2<Tab>1=5,3;2=7"; otherwise the indexing or CInt throws out
            ' of Setzen, which has no handler.
            Dim SpaltenWerte() As String = Split(SMEZeilen(i), vbTab)
            With SME(i)
                .KapPosNr = CInt(SpaltenWerte(0))
                If Not String.IsNullOrEmpty(SpaltenWerte(1)) Then .Suchtitel = SpaltenWerte(1)
                If Not String.IsNullOrEmpty(SpaltenWerte(2)) Then .Mengeneinheit = SpaltenWerte(2)
                If Not String.IsNullOrEmpty(SpaltenWerte(3)) Then .Einfügeposition = SpaltenWerte(3)
            End With
        Next i
    End Sub

    Public Function Einfügepunkt(ByVal KapitelNr As Integer, ByVal PositionNr As Integer, ByVal VariableNr As Integer, ByRef Zeile As Integer, ByRef Spalte As Integer) As Boolean
        'Gibt abhängig von der Kapitel- und Positionsnummer die Position zurück, an der der Wert einmetrisiert werden soll.
        'Da in Zeile/Spalte an einer Kapitel-/Positionsposition mehrere Werte stehen können (z.B. Angebotsmenge, -EP, -GB, angesetzte Menge, EP, GB) muß eine Variablen-Nr. zur Unterscheidung angegeben werden
        Try
            Dim idx As Integer = p_SuchePos(KapitelNr, PositionNr)
            If idx >= 0 Then
                Dim EP As String = SME(idx).Einfügeposition
                If Not String.IsNullOrEmpty(EP) Then
                    ' The insertion field is a semicolon list of VariableNr=row,col tokens; with
                    ' "1=5,3;2=7", VariableNr 1 gives row 5, column 3, and the first token whose
                    ' number matches wins.
                    Dim Tokens() As String = Split(EP, ";")
                    For i As Integer = 0 To Tokens.Length - 1
                        Dim GTIdx As Integer = InStr(Tokens(i), "=")
                        ' A token without "=", e.g. an empty one, is passed over.
                        If GTIdx = 0 Then Continue For
                        ' Val reads the leading number, so an empty left side counts as 0.
                        If Val(Left(Tokens(i), GTIdx - 1)) = VariableNr Then
                            Dim Adressangabe As String = Mid(Tokens(i), GTIdx + 1)
                            Dim KomIdx As Integer = InStr(Adressangabe, ",")
                            If KomIdx > 0 Then
                                Zeile = CInt(Val(Left(Adressangabe, KomIdx - 1)))
                                Spalte = CInt(Val(Mid(Adressangabe, KomIdx + 1)))
                            Else
                                ' Without a comma the address is a column only and the row
                                ' defaults to 1, so "2=7" yields row 1, column 7.
                                Zeile = 1
                                Spalte = CInt(Val(Adressangabe))
                            End If
                            Return True
                        End If
                    Next
                End If
            End If
            ' When nothing matches, Zeile and Spalte keep the values the caller passed in.
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function p_SuchePos(ByVal KapitelNr As Integer, ByVal PositionNr As Integer) As Integer
        Try
            ' Chapter 3, position 12 gives key 3000012; a KapitelNr of 2148 or more overflows
            ' Integer, and the Catch turns that into -1.
            Dim PosNr As Integer = (KapitelNr * 1000000) + PositionNr
            ' With duplicate keys the first entry in the array wins.
            For i As Integer = 0 To AnzSME - 1
                If SME(i).KapPosNr = PosNr Then Return i
            Next
        Catch ex As Exception
            Return -1
        End Try
        Return -1
    End Function

    Public Function Suchtitel(ByVal KapitelNr As Integer, ByVal PositionNr As Integer) As String
        Try
            Dim idx As Integer = p_SuchePos(KapitelNr, PositionNr)
            ' Nothing comes back both for a missing key and for an empty column, so callers can't
            ' tell the two apart.
            If idx >= 0 Then Return SME(idx).Suchtitel
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Mengeneinheit(ByVal KapitelNr As Integer, ByVal PositionNr As Integer) As String
        Try
            Dim idx As Integer = p_SuchePos(KapitelNr, PositionNr)
            If idx >= 0 Then Return SME(idx).Mengeneinheit
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Kapiteltitel(ByVal KapitelNr As Integer) As String
        Try
            Dim idx As Integer = p_SucheKap(KapitelNr)
            If idx >= 0 Then
                Dim Ktitel As String = SME(idx).Suchtitel
                ' The tab is added only when a unit exists, e.g. a title with unit "m3" becomes
                ' title & Tab & "m3"; a missing title with a unit yields just Tab & "m3".
                If Not String.IsNullOrEmpty(SME(idx).Mengeneinheit) Then Ktitel = Ktitel & vbTab & SME(idx).Mengeneinheit
                Return Ktitel
            Else : Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function p_SucheKap(ByVal KapitelNr As Integer) As Integer
        'KapitelNr. ist immer 2stellig (mit führender 0 bei Nrn. < 10), daher kann man p_Suche benutzen 
        Return p_SuchePos(0, KapitelNr)
    End Function

    Public Function KapitelVorhanden(ByVal KapitelNr As Integer) As Boolean
        Try
            Dim idx As Integer = p_SucheKap(KapitelNr)
            If idx >= 0 Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
