Partial Module modResources

    ' Mutationsliste in den faa-Usercodes
    Public ChangeList As Dictionary(Of String, String)

    ' Statusliste in den faa-Usercodes
    Public StatusList As Dictionary(Of String, String)

    ' Benutzerdefinierte Usercodes, die über "respconcat_id" informieren

    ' Usercodes für Zeile 1 bis Zeile MAX_CODES-1 (Normaler Text)
    Public UserCodes() As String

    ' Ersatz-Usercodes für Zeile 1 bis Zeile MAX_CODES-1 (Normaler Text)
    Public UserCodesReplacement() As String

    ' Usercodes-Titel für Zeile 1 bis Zeile MAX_CODES-1 (Normaler Text)
    Public UserCodesMultilingualTitle() As String

    ' Bewertung (im Vergleich zu früher): -, 0, +
    ' SIA416-Bewertung kann direkt verwendet werden!
    Public UserCodesRankingChangeReplacement() As String

    ' Title Meldeart
    Public TitleReportTypeIDReplacement() As String

    ' Usercodes für Zeile 1 bis Zeile  MAX_CODES-1 (Meldeart-Text)
    Public UserCodesMeldeart() As String

    ' Ersatz-Usercodes für Zeile 1 bis Zeile  MAX_CODES-1 (Meldeart-Text)
    Public UserCodesMeldeartReplacement() As String

    ' Mutation (D, F, I)
    Public TitleChange() As String

    ' Mutation #
    Public TitleChangeReplacement() As String

    ' Title Status (D, F, I)
    Public TitleStatus() As String

    ' Title Status #  
    Public TitleStatusReplacement() As String


End Module
