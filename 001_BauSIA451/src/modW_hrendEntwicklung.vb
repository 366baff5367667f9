''' <summary>
''' No code here assigns these fields.
''' </summary>
Module modWährendEntwicklung

    ''
    ' Nachfolgende Variablen nur während Entwicklung
    ''

    Public Entwicklung_Dokumententyp As String

    Public Entwicklung_Adressnummer As String

End Module
