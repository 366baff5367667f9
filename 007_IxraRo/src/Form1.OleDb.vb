Imports System.Data.OleDb

Partial Public Class Form1
    Inherits Form

End Class
