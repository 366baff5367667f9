''' <summary>
''' Set by the window (fMain) for an export; clsConvert.Convert applies them to the document.
''' </summary>
Module modWährendEntwicklung

    ''
    ' Nachfolgende Variablen nur während Entwicklung
    ''

    Public Entwicklung_Dokumententyp As String

    Public Entwicklung_Adressnummer As String

End Module
