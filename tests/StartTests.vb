''' <summary>
''' Builds the main form as the application framework does, by calling the protected
''' OnCreateMainForm and reading back MainForm through reflection. It then checks that the titles
''' are filled in and that the link, flash and reboot buttons start disabled.
''' </summary>
Public Class StartTests
	<Fact>
	Public Sub StartShowsUpdateFormWithLinkFlashAndRebootDisabled()
		Dim app As New Global.M9009_AUpdate.My.MyApplication()
		app.GetType().GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
		Dim form = CType(GetType(WindowsFormsApplicationBase).GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app), UpdateForm)
		form.Show()
		Application.DoEvents()

		Assert.Equal("Firmware Update for Contoso Model  9009", form.txtModel.Text)
		Assert.Equal("Revised N10 08-25-2016", form.txtRev.Text)
		Assert.False(form.cmdLink.Enabled)
		Assert.False(form.cmdLdFlash.Enabled)
		Assert.False(form.cmdReboot.Enabled)
		Assert.NotNull(form.ImageICS.Image)
		form.Close()
	End Sub
End Class
