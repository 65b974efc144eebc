Namespace My
	Partial Friend Class MyApplication
		Protected Overrides Sub OnCreateMainForm()
			Me.MainForm = Global.M9009_AUpdate.UpdateForm
		End Sub
	End Class
End Namespace
