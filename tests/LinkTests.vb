''' <summary>
''' Tests the link steps of UpdateForm through the FormDriver helpers. Each test sets up a unit with
''' NewUnit, opens a form with ShownForm, presses buttons, and checks the text boxes and button
''' states left behind. The theory covers each branch of Select and Create Link, while other tests
''' cover the server search, the keep-alive timer and a whole program run.
''' </summary>
Public Class LinkTests
	<Fact>
	Public Sub FindServerListsEveryAddressOrSaysNoneFound()
		NewUnit("VXI11_SERVERS", "127.0.0.2 127.0.0.3")
		Dim form = ShownForm()
		form.cmdFindSrvrs.PerformClick()
		Assert.Equal(2, form.combSrvrs.Items.Count)
		Assert.StartsWith("127.0.0.3", CStr(form.combSrvrs.Items(1)))
		Assert.Contains("2 servers found", form.txtResults.Text)
		Assert.True(form.cmdLink.Enabled)

		' A single space, unlike the unset default, makes the next search on the same form find no
		' addresses.
		NewUnit("VXI11_SERVERS", " ")
		form.cmdFindSrvrs.PerformClick()
		Assert.Equal("No Servers found", form.txtError.Text)
		Assert.True(form.txtError.Visible)
		form.Close()
	End Sub

	<Fact>
	Public Sub LinkToTheDefaultUnitSaysItsFirmwareNeedsUpdating()
		NewUnit()
		Dim form = ShownForm()
		FindAndLink(form)
		Assert.StartsWith("Current firmware needs updating", form.txtResults.Text)
		Assert.True(form.lblNeedsUpdate.Visible)
		Assert.True(form.cmdLdFlash.Enabled)
		Assert.Equal("ICS, Model 9009, S/N 123456, Rev 01.12, Date 160101", form.txtSvrResp.Text)
		form.Close()
	End Sub

	''' <summary>
	''' One unit, or one entry in the server box, for each branch of Select and Create Link.
	''' typed: what the server box holds when the button is pressed (Nothing: the found server).
	''' </summary>
	<Theory>
	<InlineData("VXI11_DATE", "161007", Nothing, "txtResults", "Current firmware is already at date code  161007", True)>
	<InlineData("VXI11_DATE", "170101", Nothing, "txtResults", "Current firmware is newer than date code  161007", False)>
	<InlineData("VXI11_MODEL", "ICS, Model 8065", Nothing, "txtSvrResp", "Alert!  Linked server is not a Contoso Model 9009", False)>
	<InlineData("VXI11_SN", "12345", Nothing, "txtSvrResp", "Serial number does not appear to be a legal Contoso Serial number", False)>
	<InlineData("VXI11_USER_IDN", "Bench 4 counter", Nothing, "txtSvrResp", "Bench 4 counter", True)>
	<InlineData("VXI11_SERVERS", " ", "", "txtError", "No server selected - Select server and Retry", False)>
	<InlineData(Nothing, Nothing, "127.0.0.9", "txtError", "Create server interface link error-3 - Retry", False)>
	Public Sub LinkAnswersEachUnitAndServerBox(ByVal variable As String, ByVal value As String, ByVal typed As String, ByVal box As String, ByVal expected As String, ByVal flash As Boolean)
		NewUnit(variable, value)
		Dim form = ShownForm()
		form.cmdFindSrvrs.PerformClick()
		If typed IsNot Nothing Then
			' Assigning "x" first makes the next assignment a real change of text, even when typed
			' matches what the search put in the box.
			form.combSrvrs.Text = "x"
			form.combSrvrs.Text = typed
		End If
		form.cmdLink.PerformClick()
		' Find with True also searches nested containers, so box can name a text box at any depth.
		Assert.StartsWith(expected, form.Controls.Find(box, True)(0).Text)
		Assert.Equal(flash, form.cmdLdFlash.Enabled)
		form.Close()
	End Sub

	<Fact>
	Public Sub KeepAliveLocksTheLinkUntilTheUnitDropsIt()
		NewUnit()
		Dim form = ShownForm()
		FindAndLink(form)
		' The second tick must reset the forced 99 to 0, which shows that each tick rewrites
		' ErrorCode from the unit's answer.
		TickKeepAlive(form)
		form.ErrorCode = 99
		TickKeepAlive(form)
		Assert.Equal(0S, form.ErrorCode)

		' The same link is kept, so only the tick sees the changed serial number.
		NewUnit("VXI11_SN", "654321")
		form.cmdFindSrvrs.PerformClick()
		TickKeepAlive(form)
		Assert.Equal(4S, form.ErrorCode)
		form.Close()
	End Sub

	''' <summary>
	''' The program started as the README starts it, on a display of its own, and Exit clicked there.
	''' </summary>
	<Fact>
	Public Sub ExitEndsTheProgramWithCodeZero()
		' The program runs in the background. xdotool waits for a window titled exactly Exit and
		' clicks inside it, and wait $! passes the program's exit status out as the script's.
		Dim script = "mono M9009AUpdate.exe & xdotool search --sync --name '^Exit$' sleep 2 mousemove --window %1 5 5 click 1 && wait $!"
		' timeout ends a run that never exits after 60 s with a nonzero code, so the test fails
		' instead of hanging.
		Dim program As New ProcessStartInfo("timeout", "60 xvfb-run -a bash -c """ & script & """") With {.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False}
		Using started = Process.Start(program)
			started.WaitForExit()
			Assert.Equal(0, started.ExitCode)
		End Using
	End Sub
End Class
