Public Class Form1
	Private mValdalorBau_Kataloge As String
	Private mRefresh As ClsRefresh

	Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		' A blank registry value leaves the folder empty without "LANLAVIK" appended, and that value is
		' still passed to ClsRefresh.
		mValdalorBau_Kataloge = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Valdalor\Bau\7", "Catalogs", Nothing)

		If Not String.IsNullOrWhiteSpace(mValdalorBau_Kataloge) Then
			mValdalorBau_Kataloge = IO.Path.Combine(mValdalorBau_Kataloge, "LANLAVIK")
		End If

		tbxLANLAVIKOrdner.Text = mValdalorBau_Kataloge
	End Sub

	Private Sub btnLesen_Click(sender As Object, e As EventArgs) Handles btnLesen.Click
		mRefresh = New ClsRefresh(mValdalorBau_Kataloge)

		mRefresh.Test()

		' Files are written only after reading succeeded.
		If mRefresh.LizenzLesen() Then
			If mRefresh.LizenzErsetzen() Then
				'OK
				Stop
			End If
		End If
	End Sub
End Class
