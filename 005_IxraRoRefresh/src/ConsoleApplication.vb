' Builds the LANLAVIK folder path from a registry value, then runs LizenzLesen followed by
' LizenzErsetzen. It stops silently if the value is blank, the folder is missing, or reading
' fails.
Imports System.IO

Public Class ConsoleApplication
	Private mValdalorBau_Kataloge As String
	Private mRefresh As ClsRefresh

	Public Sub Main()
		Try
			Dim xZiel As Object = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Valdalor\Bau\7", "Catalogs", Nothing)

			If String.IsNullOrWhiteSpace(CStr(xZiel)) Then
				Exit Sub
			End If

			xZiel = Path.Combine(CStr(xZiel), "LANLAVIK")

			If Not Directory.Exists(CStr(xZiel)) Then
				Exit Sub
			End If

			Dim xRefresh As New ClsRefresh(CStr(xZiel))
			If Not xRefresh.LizenzLesen() Then
				Exit Sub
			End If

			xRefresh.LizenzErsetzen()
		Catch ex As Exception

		End Try
	End Sub
End Class
