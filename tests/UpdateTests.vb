''' <summary>
''' Runs the flash update through UpdateForm's buttons, answers its message boxes with AnswerDialogs
''' and checks what the form and the unit report afterwards. Failure cases cover a missing boot
''' image, a unit that drops off the LAN and a cancel at the first warning.
''' </summary>
Public Class UpdateTests
	<Fact>
	Public Sub UpdateReprogramsTheUnitAndRestoresItsSavedValues()
		NewUnit("VXI11_USER_IDN", "Bench 4 counter")
		Dim form = ShownForm()
		FindAndLink(form)
		' The answers are queued before the click because the click blocks inside each modal box
		' until the timer answers it.
		Dim dialogs = AnswerDialogs(DialogResult.OK, DialogResult.Yes)
		form.cmdLdFlash.PerformClick()
		Assert.Equal({"WARNING!", "Load Standard HTML Pages"}, dialogs)
		Assert.Contains("The unit has been reprogrammed and " & vbCrLf & "All saved data has been verified.", form.txtResults.Text)

		form.cmdLink.PerformClick()
		Assert.StartsWith("Current firmware is already at date code  161007", form.txtResults.Text)
		Assert.Equal("ICS, Model 9009, S/N 123456, Rev 01.13, Date 161007", form.OldIDN)
		Assert.Equal("Bench 4 counter", form.txtSvrResp.Text)
		form.Close()
	End Sub

	<Fact>
	Public Sub UpdateStopsAtAMissingBootImage()
		NewUnit()
		Dim form = ShownForm()
		FindAndLink(form)
		' After this move the form looks for its files in a folder without the boot image, so no
		' second box ever opens.
		System.IO.Directory.SetCurrentDirectory(System.IO.Path.GetTempPath())
		Dim dialogs = AnswerDialogs(DialogResult.OK, DialogResult.Yes)
		form.cmdLdFlash.PerformClick()
		Assert.Equal("Boot Block Program Error 5.  M9099BootRelx0.bin missing or not found", form.txtError.Text)
		Assert.EndsWith("Flash update failed, exiting update routine.", form.txtResults.Text)
		Assert.Equal({"WARNING!"}, dialogs)
		form.Close()
	End Sub

	''' <summary>
	''' The unit drops off the LAN once the firmware is flashed, so the commit before the reboot fails.
	''' </summary>
	<Fact>
	Public Sub UpdateStopsWhenTheUnitCannotSaveBeforeItsReboot()
		NewUnit()
		Dim form = ShownForm()
		FindAndLink(form)
		' Dropping the connection as soon as the flash file is reported loaded makes the later
		' save command fail.
		AddHandler form.txtResults.TextChanged, Sub() If form.txtResults.Text.EndsWith("Flash_file Loaded") Then disconnectEth488()
		Dim dialogs = AnswerDialogs(DialogResult.OK, DialogResult.No)
		form.cmdLdFlash.PerformClick()
		Assert.Equal({"WARNING!", "Load Standard HTML Pages"}, dialogs)
		Assert.Equal("Device failed to save changes, Error-3", form.txtError.Text)
		Assert.True(form.txtError.Visible)
		Assert.EndsWith("Flash_file Loaded", form.txtResults.Text)
		form.Close()
	End Sub

	<Fact>
	Public Sub CancelAtTheWarningFlashesNothing()
		NewUnit()
		Dim form = ShownForm()
		FindAndLink(form)
		Dim dialogs = AnswerDialogs(DialogResult.Cancel)
		form.cmdLdFlash.PerformClick()
		Assert.Equal({"WARNING!"}, dialogs)
		form.cmdLink.PerformClick()
		Assert.StartsWith("Current firmware needs updating", form.txtResults.Text)
		form.Close()
	End Sub

	''' <summary>
	''' Tdelay, the update's pause between commands, started 0.2 s past a whole second.
	''' </summary>
	<Fact>
	Public Sub DelayWaitsItsFractionOfASecond()
		Dim form As New UpdateForm()
		' This busy-wait fixes where the 0.5 s pause begins, at 0.2 to 0.3 s into a second, and
		' the range then checks that it lasts about half a second.
		Do Until DateAndTime.Timer Mod 1 >= 0.2 And DateAndTime.Timer Mod 1 < 0.3
		Loop
		Dim started = DateAndTime.Timer
		GetType(UpdateForm).GetMethod("Tdelay", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {0.5})
		Assert.InRange(DateAndTime.Timer - started, 0.45, 0.7)
	End Sub
End Class
