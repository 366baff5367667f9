Imports System.Xml.Serialization
Imports Microsoft.VisualBasic
Imports IxraRo.ch.crbonline.connect
Imports IxraRo.KMDExport.KMExportV1
Imports System.Drawing.Drawing2D
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


End Class

''' <summary>
''' Has no fields and no members other than an empty constructor, so its instances carry no state.
''' </summary>
Public Class vbxZipFile7z
    Public Sub New()

    End Sub

End Class
