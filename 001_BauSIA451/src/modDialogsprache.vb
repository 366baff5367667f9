Module modDialogsprache

    ''
    ' Text in der Dialogsprache
    ''
    Public Function Txt(ByVal Text As String) As String

        ' The text is returned unchanged.
        Return Text

    End Function

    Public Function Txt1(ByVal Text As String, ByVal Zusatz As String) As String

        ' Aufbereiten
        Dim t As String = Txt(Text)

        ' Wenn Text '@' enthält, wird Zusatz anstelle des ersten '@' eingesetzt,
        ' z.B.: "der Code @ ist ..."

        ' Sonst hinten angehängt.

        ' Platzhalter suchen
        Dim p As Integer = InStr(t, "@")
        ' Only the first "@" is replaced. Without one, Zusatz is appended with no separator.
        If p > 0 Then

            ' Mit Substitution
            Return Left(t, p - 1) & Zusatz & Mid(t, p + 1)

        Else

            ' Ohne Substitution
            Return t & Zusatz

        End If

    End Function

    Public Function Txt2(ByVal Text As String, ByVal Zusatz1 As String, ByVal Zusatz2 As String) As String

        ' "@ bis @" with "1" and "5" gives "1 bis 5".
        Return Txt1(Txt1(Text, Zusatz1), Zusatz2)

    End Function

End Module
