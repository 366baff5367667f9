Module modLANLAVIK
    ' Wenn Reserveposition -> True 
    ' 
    ' Reserveposition: Eine Kapitel- oder Positionsnummerstelle gleich 9.
    ' 
    '   Z.B.: Kapitel 0.2 -> Keine Reserveposition
    '         Kapitel 0.9 -> Reserveposition

    ''
    ' Feststellen, ob Reserveposition
    ''
    Public Function IstReserveposition(ByVal KapNr As Integer, ByVal PosNr As Integer) As Boolean

        ' Wenn eine Stelle '9', dann Reserveposition
        If (KapNr \ 100) Mod 10 = 9 Then
            Return True
        ElseIf (KapNr \ 10) Mod 10 = 9 Then
            Return True
        ElseIf KapNr Mod 10 = 9 Then
            Return True
        ElseIf (PosNr \ 10_000) Mod 10 = 9 Then
            Return True
        ElseIf (PosNr \ 1_000) Mod 10 = 9 Then
            Return True
        ElseIf (PosNr \ 100) Mod 10 = 9 Then
            Return True
        ElseIf (PosNr \ 10) Mod 10 = 9 Then
            Return True
        Else
            ' Reached only when no tested digit is 9. The ones digit of PosNr is never tested, so
            ' PosNr 109 gives False and PosNr 190 gives True.
            Return False
        End If

    End Function

    ''
    ' Text_60_nach_2x30
    ''
    Public Sub Text_60_nach_2x30(ByVal Text60 As String, ByRef Text1 As String, ByRef Text2 As String)

        ' Check
        If Len(Text60) <= 30 Then
            Text1 = Text60
            ' Short input leaves Text2 as Nothing rather than an empty string.
            Text2 = Nothing
            Exit Sub
        End If

        ' 60 Zeichen in zwei 30-stellige Texte splitten am letzten Space (oder am 30. Zeichen)
        ' Text2 darf dabei max. 30 lang sein.
        For i As Integer = 31 To 2 Step -1
            ' Scanning from position 31 down lets a space there give a 30-character Text1.
            ' Position 1 is never tested, so Text1 is never empty. The space itself is dropped.
            If Mid(Text60, i, 1) = " " Then
                Dim Hilfe1 As String = Left(Text60, i - 1)
                Dim Hilfe2 As String = Mid(Text60, i + 1)
                ' Any space further left only makes Text2 longer, so stop and cut hard.
                If Len(Hilfe2) > 30 Then Exit For
                Text1 = Hilfe1
                Text2 = Hilfe2
                Exit Sub
            End If
        Next i

        ' Nach 30 Zeichen schneiden
        Text1 = Left(Text60, 30)
        ' Input longer than 60 characters leaves Text2 longer than 30.
        Text2 = Mid(Text60, 31)

    End Sub

    ''
    ' Text_2x30_nach_60
    ''
    Public Sub Text_2x30_nach_60(ByVal Text1 As String, ByVal Text2 As String, ByRef Text As String, ByVal LANLAVIKSpr As Integer)
        Text = p_Text_2x30_nach_60(Text1, Text2, LANLAVIKSpr)
        ' Rev 1.0301: Falls Text länger als 60 -> Abschneiden
        If Text IsNot Nothing Then
            ' Two full 30-character lines joined with a space give 61 characters.
            If Text.Length > 60 Then Text = Text.Substring(0, 60)
        End If
    End Sub
    Private Function p_Text_2x30_nach_60(ByVal Text1 As String, ByVal Text2 As String, ByVal LANLAVIKSpr As Integer) As String
        ' Fall 1: Text2 leer
        If String.IsNullOrEmpty(Text2) Then
            Return Text1
        End If
        ' Fall 2: Text1 leer
        If String.IsNullOrEmpty(Text1) Then
            Return Text2
        End If
        ' Fall 3: Text1 ohne "-" am Ende
        If Not Text1.EndsWith("-") Then
            Return Text1 & " " & Text2
        End If
        ' Fall 4: Text1 mit "-" am Ende
        If Text1.Length < 2 Then
            ' A lone "-" has no character before it to test.
            Return Text1 & " " & Text2
        End If
        Dim Vorletztes As String = Text1.Substring(Text1.Length - 2, 1)
        ' Fall 4a:  Vorletzter Buchstabe ist ein Zeichen (ein Kleinbuchstabe a-z)
        '           -> "-" am Ende entfernen und Strings zusammenhängen
        If Vorletztes >= "a" And Vorletztes <= "z" Then

            ' Fall 4aa: Text 2 beginnt mit einem Trennwort ("und ", "oder ", "und/oder ", "et ", "ou ", "et/ou ", "e ", "o ", "e/o ")
            ' -> Trennstrich, Leerzeichen und Trennwort beibehalten.

            ' Trennwort bei Text2 feststellen (deutsch, französisch und italienisch)
            Dim Trennwort As Boolean = False
            ' LANLAVIKSpr 2 is French, 3 is Italian, and any other value is German.
            Select Case LANLAVIKSpr
                Case 2 ' Französisch
                    If Text2.StartsWith("et ") Then Trennwort = True
                    If Text2.StartsWith("ou ") Then Trennwort = True
                    If Text2.StartsWith("et/ou ") Then Trennwort = True
                Case 3 ' Italienisch
                    If Text2.StartsWith("e ") Then Trennwort = True
                    If Text2.StartsWith("o ") Then Trennwort = True
                    If Text2.StartsWith("e/o ") Then Trennwort = True
                Case Else ' Deutsch
                    If Text2.StartsWith("und ") Then Trennwort = True
                    If Text2.StartsWith("oder ") Then Trennwort = True
                    If Text2.StartsWith("und/oder ") Then Trennwort = True
            End Select

            ' Strings zusammenhängen
            If Trennwort Then
                ' The hyphen is kept, e.g. "Wand-" and "und Deckenputz" give "Wand- und
                ' Deckenputz".
                Return Text1 & " " & Text2
            End If

            ' Fall 4ab: Text2 beginnt nicht mit einem Trennwort, aber mit einem Kleinbuchstaben
            ' Trennstrich am Ende entfernen und Leerzeichen entfernen
            Dim Erstes As String = Text2.Substring(0, 1)
            ' Text2 has at least one character here because of the first check.
            If Erstes >= "a" And Erstes <= "z" Then
                ' The hyphen is dropped with no space, e.g. "Bewehrungs-" and "stahl" give
                ' "Bewehrungsstahl".
                Return Text1.Substring(0, Text1.Length - 1) & Text2
            End If

        End If

        ' Fall 4b: Sonst keine Zeichen
        Return Text1 & " " & Text2

    End Function

End Module
