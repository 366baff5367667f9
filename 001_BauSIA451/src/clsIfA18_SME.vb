''' <summary>
''' Holds a table of chapter and position entries and answers lookups on it. Setzen fills the table
''' from tab-separated text lines and must run before any query. Each entry's key packs chapter and
''' position into one integer. Chapter-level entries are stored with chapter 0 and the chapter
''' number as position. All queries find their row through p_SuchePos and return Nothing, False or
''' -1 when no row matches.
''' </summary>
Public Class clsIfA18_SME

    Private Structure SMEDef
        Dim KapPosNr As Integer
        Dim Suchtitel As String
        Dim Mengeneinheit As String
        Dim Einfügeposition As String
    End Structure

    ''' <summary>
    ''' Only the first AnzSME elements count. After Setzen(Nothing), an old array may remain but is
    ''' no longer scanned.
    ''' </summary>
    Private SME() As SMEDef
    Private AnzSME As Integer

#Region "Funktionen für alle Bildschirmformen"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Each line needs at least four tab-separated columns: key, search title, unit and insertion
    ''' position. Fewer columns raise an index exception out of this method. Empty columns leave the
    ''' field Nothing.
    ''' </summary>
    Public Sub Setzen(SMEZeilen() As String)
        If SMEZeilen Is Nothing Then
            AnzSME = 0
            Exit Sub
        End If
        AnzSME = SMEZeilen.Length
        ReDim SME(AnzSME - 1)
        Dim z As Integer
        For z = 0 To AnzSME - 1
            Dim SpaltenWerte() As String
            SpaltenWerte = Split(SMEZeilen(z), vbTab)
            With SME(z)
                ' The key must already be the packed chapter*1000000+position value that
                ' p_SuchePos searches for.
                .KapPosNr = CInt(SpaltenWerte(0))
                If Not String.IsNullOrEmpty(SpaltenWerte(1)) Then
                    .Suchtitel = SpaltenWerte(1)
                End If
                If Not String.IsNullOrEmpty(SpaltenWerte(2)) Then
                    .Mengeneinheit = SpaltenWerte(2)
                End If
                If Not String.IsNullOrEmpty(SpaltenWerte(3)) Then
                    .Einfügeposition = SpaltenWerte(3)
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Finds the row and column where the given variable is inserted. The insertion field is a
    ''' ";"-separated list of "variable=row,column" entries. With "3=2,5;4=7", variable 3 gives row
    ''' 2, column 5, and variable 4 gives row 1, column 7. The ByRef outputs are set only when True
    ''' is returned.
    ''' </summary>
    Public Function Einfügepunkt(ByVal KapitelNr As Integer, ByVal PositionNr As Integer, ByVal VariableNr As Integer, ByRef Zeile As Integer, ByRef Spalte As Integer) As Boolean
        Try
            Dim i As Integer
            i = p_SuchePos(KapitelNr, PositionNr)
            If i >= 0 Then
                Dim SMEEinfügeposition As String
                SMEEinfügeposition = SME(i).Einfügeposition
                If Not String.IsNullOrEmpty(SMEEinfügeposition) Then
                    Dim Tokens() As String, TokenNr As Integer
                    Tokens = Split(SMEEinfügeposition, ";")
                    For TokenNr = 0 To Tokens.Length - 1
                        Dim ItemPos As Integer, VNr As Double, SMEVariableWert As String
                        ' An entry without "=", e.g. an empty one, is passed over.
                        ItemPos = InStr(Tokens(TokenNr), "=")
                        If ItemPos = 0 Then Continue For
                        ' Val tolerates surrounding text, so " 3" matches variable 3. The first
                        ' matching entry wins.
                        VNr = Val(Left(Tokens(TokenNr), ItemPos - 1))
                        If VNr = VariableNr Then
                            SMEVariableWert = Mid(Tokens(TokenNr), ItemPos + 1)
                            ItemPos = InStr(SMEVariableWert, ",")
                            If ItemPos > 0 Then
                                Zeile = CInt(Val(Left(SMEVariableWert, ItemPos - 1)))
                                Spalte = CInt(Val(Mid(SMEVariableWert, ItemPos + 1)))
                            Else
                                Zeile = 1
                                Spalte = CInt(Val(SMEVariableWert))
                            End If
                            Return True
                        End If
                    Next
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Chapter 12, position 345 packs to 12000345. The search is linear and returns the first match
    ''' when keys repeat. A chapter above 2147 overflows Integer, which is caught and yields -1.
    ''' </summary>
    Private Function p_SuchePos(ByVal KapitelNr As Integer, ByVal PositionNr As Integer) As Integer
        Try
            Dim SuchKapPosNr As Integer
            SuchKapPosNr = KapitelNr * 1000000 + PositionNr
            Dim i As Integer
            For i = 0 To AnzSME - 1
                If SME(i).KapPosNr = SuchKapPosNr Then
                    Return i
                End If
            Next
        Catch ex As Exception
            Return -1
        End Try
        Return -1
    End Function


    Public Function Suchtitel(ByVal KapitelNr As Integer, ByVal PositionNr As Integer) As String
        Try
            Dim i As Integer
            i = p_SuchePos(KapitelNr, PositionNr)
            If i >= 0 Then
                Return SME(i).Suchtitel
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Mengeneinheit(ByVal KapitelNr As Integer, ByVal PositionNr As Integer) As String
        Try
            Dim i As Integer
            i = p_SuchePos(KapitelNr, PositionNr)
            If i >= 0 Then
                Return SME(i).Mengeneinheit
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the search title, followed by a tab and the unit when the unit is not empty. This
    ''' lets callers split the two values back apart.
    ''' </summary>
    Public Function Kapiteltitel(ByVal KapitelNr As Integer) As String
        Try
            Dim i As Integer
            i = p_SucheKap(KapitelNr)
            If i >= 0 Then
                Dim Titel As String
                Titel = SME(i).Suchtitel
                If Not String.IsNullOrEmpty(SME(i).Mengeneinheit) Then
                    Titel = Titel & vbTab & SME(i).Mengeneinheit
                End If
                Return Titel
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Chapter rows use the packed key 0*1000000+chapter, i.e. the bare chapter number.
    ''' </summary>
    Private Function p_SucheKap(ByVal KapitelNr As Integer) As Integer
        Return p_SuchePos(0, KapitelNr)
    End Function

    Public Function KapitelVorhanden(ByVal KapitelNr As Integer) As Boolean
        Try
            Dim i As Integer
            i = p_SucheKap(KapitelNr)
            If i >= 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region



End Class
