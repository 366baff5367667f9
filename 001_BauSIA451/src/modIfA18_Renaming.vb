Imports System.IO
Module modIfA18_Renaming

    ''
    ' modIfA18_Renaming
    ''

    ''
    ' Umbenennen des Files aufgrund des Indexes
    ''
    Public Function IfA18_RenameFile(ByVal Filename As String, ByVal Index As String) As String

        ' Bsp: datei.xml mit Index 1 -> datei (CRBX-1).xml

        ' Attribute holen
        Dim Basename As String = System.IO.Path.GetFileNameWithoutExtension(Filename)
        Dim Extension As String = System.IO.Path.GetExtension(Filename)
        ' The directory is dropped, e.g. "C:\a\datei.xml" with index 1 gives "datei (CRBX-1).xml".
        Return String.Format("{0} (CRBX-{1}){2}", Basename, Index, Extension)

    End Function
    Public Function IfA18_RenameFile_Back(ByVal Filename As String) As String

        ' Attribute holen
        Dim Basename As String = System.IO.Path.GetFileNameWithoutExtension(Filename)
        Dim Extension As String = System.IO.Path.GetExtension(Filename)

        ' Kann evtl. nicht umbenannt werden
        If Not Basename.EndsWith(")") Then Return Filename

        ' Kann evtl. nicht umbenannt werden
        Dim p As Integer = Basename.IndexOf(" (CRBX-")
        ' A marker at position 0 would leave an empty base name, so that also returns the input. A
        ' renamed result has no directory.
        If p = -1 Then Return Filename

        ' Kann evtl. nicht umbenannt werden
        If p = 0 Then Return Filename

        ' OK, kann umbenannt werden
        Return Basename.Substring(0, p) & Extension

    End Function

End Module
