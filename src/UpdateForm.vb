' Runs a firmware update of a networked instrument over VXI-11 through external routines such as
' findVXIserver, create_link, device_write, device_read and flash_file. The operator finds
' servers, then links; cmdLink_Click reads and parses the unit's identity and enables Prgm Flash
' only when the identity, serial number, MAC address and date code pass. cmdLdFlash_Click then
' flashes the boot and main images, optionally reloads HTML pages, commits and reboots, and finds
' and relinks the unit. It then rewrites revision, serial, MAC and custom identity through
' WriteRevision, reboots again and verifies the restored values. Nearly every step reports through
' the shared ErrorCode, and query replies arrive in Instring. UpdateState records how far the
' flash sequence got, and MsgSentFlg tells Timer2_Tick whether a keep-alive is needed.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic

Friend Class UpdateForm
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' SPACE100S is a 100-space string set in UpdateForm_Load and used as the receive buffer for
	''' findVXIserver and Tout, so it must be set before either runs.
	''' </summary>
	Dim CmdStr, SPACE100S As String
	Public ServerIP As Short
	Public Linknum As Integer
	Public LinknumI As Integer
	Dim server As String
	''' <summary>
	''' budlink and udlink hold link handles. cmdLink_Click and cmdExit_Click treat -1 as no link,
	''' while Relink, cmdReboot_Click and Timer2_Tick treat 0 as no link.
	''' </summary>
	Public budlink As Integer, udlink As Integer
	Public PrimaryAddress As Short, SecondaryAddress As Short
	Public ServerLinkStatus As Short, Inst0LinkStatus As Short
	Public NewLine As String = vbCrLf
	Public CurRev As String
	''' <summary>
	''' Holds the reply to the last query sent by Tout; cmdLink_Click consumes it while parsing, so
	''' read any field you need before that parsing runs.
	''' </summary>
	Public Instring As String
	''' <summary>
	''' When ConfigChangedFlag is 1, the first Exit press only warns and sets it to 2, so the next
	''' press exits; cmdReboot_Click resets it to 0.
	''' </summary>
	Public ConfigChangedFlag As Short, RevisionChangedFlag As Short
	''' <summary>
	''' Set to 1 after device traffic; Timer2_Tick sends a keep-alive only when it is still 0 and
	''' then clears it, so keep-alives go out only after a tick interval with no other traffic.
	''' </summary>
	Public MsgSentFlg As Short
	''' <summary>
	''' Status of the most recent device call, nonzero on failure; callers test it right after each
	''' step, so inserting another device call between a step and its test would hide that step's
	''' result.
	''' </summary>
	Public ErrorCode As Short
	Private Const winPictureBox As Integer = 2016002
	Private Const winCommandButton As Integer = 2007557
	''' <summary>
	''' OldIDN is the identity read at link time and is the source of the revision prefix in
	''' WriteRevision; NewIDN is read back after the rewrite and must match after the final reboot.
	''' </summary>
	Public OldIDN As String
	Public NewIDN As String
	Dim HTMLFiles(10) As String
	Dim HFileCnt As Short
	''' <summary>
	''' UpdateState is 0 at the start, 2 after LdFlash succeeds, and 3 after the HTML load succeeds
	''' or is declined and again after WriteRevision; cmdLdFlash_Click tests these values between
	''' stages.
	''' </summary>
	Public UpdateState As Short
	Public ThisModel As String
	Public SNstring As String
	Public macaddr As String
	Public userIDN As String
	''' <summary>
	''' Set to 1 when the CAL:IDN? reply at link time does not start with "Manufacturer"; the custom
	''' identity kept in userIDN is then restored and checked.
	''' </summary>
	Public userIDNFlg As Object
	''' <summary>
	''' When 1, WriteRevision re-locks calibration and saves with *SAV 0 after the rewrite.
	''' </summary>
	Public Lockstate As Short
	Public FlashCnt As Integer
	Public ControllerType As String
	Public Company As String
	Public SerNum As String
	Public OldSerNum As String
	''' <summary>
	''' CurDate is parsed from the last eight characters of the identity string and NewDate is the
	''' target set in cmdLink_Click; comparing them decides whether flashing is offered.
	''' </summary>
	Public CurDate As Integer, NewDate As Integer
	Public TestStateFlg As Integer
	Public RebootFlg As Integer
	Public FoundAddr As Integer
	Public addrlist(32) As Short
	Public Revision As String = "Revised N10 08-25-2016"
	
	''' <summary>
	''' findVXIserver with index 0 returns the server count (-1 on error) and leaves the first name
	''' in server; each later call with index i fetches the next name into server.
	''' </summary>
	Private Sub cmdFindSrvrs_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdFindSrvrs.Click
		
		Dim ServerNum, i As Short
		
		txtError.Visible = False
		lblLinkErr.Visible = False
		lblLinkErr.Refresh()
		txtError.Refresh()
		combSrvrs.Items.Clear()
		combSrvrs.Text = ""
		combSrvrs.Refresh()
		
		txtResults.Text = "FindServers: Wait while looking for VXI-11 Interfaces"
		txtResults.Refresh()
		' Presetting server to 100 spaces gives findVXIserver room to write the name.
		server = SPACE100S
		ServerNum = findVXIserver(0, server)
		If ServerNum = -1 Then 'no servers found
			txtError.Text = "Find Server Error" & Str(ServerNum) & " - Retry"
			txtError.Visible = True
			Console.Beep()
		ElseIf ServerNum = 0 Then 'no servers found
			txtError.Text = "No Servers found"
			txtError.Visible = True
			Console.Beep()
			
		Else 'Servers found scan the server list past the 1st one
			' Each pass inserts the current name before fetching the next one. With 3 servers: i=1
			' inserts the first and fetches index 1, i=2 inserts that and fetches index 2, i=3
			' inserts the last and reports. A name is preselected only when exactly one server
			' answers.
			For i = 1 To ServerNum
				combSrvrs.Items.Insert(i - 1, server)
				If i = ServerNum Then
					If ServerNum = 1 Then 'Only one server found
						txtResults.Text = "FindServers: " & Str(ServerNum) & " server found"
						combSrvrs.Text = combSrvrs.Items(0)
					Else 'More than one server found
						txtResults.Text = "FindServers: " & Str(ServerNum) & " servers found"
					End If
					txtResults.Text = txtResults.Text & NewLine & "Select a server and press Create Link"
					Exit For
				Else
					ErrorCode = findVXIserver(i, server)
					If ErrorCode = -1 Then 'Unable to receive server list after first and subsequent server
						txtError.Text = "Find Server Fetch Error" & Str(ErrorCode) & " - Call Dana"
						txtError.Visible = True
						Console.Beep()
						
					End If
				End If
			Next i
			' Create Link is enabled whenever at least one server was counted, even if a later
			' fetch failed.
			cmdLink.Enabled = True 'Turn on Create Link button to allow servers to be linked
			cmdLdFlash.Enabled = False
			cmdReboot.Enabled = False
		End If
	End Sub
	
	''' <summary>
	''' Runs the whole update. Each stage is followed by a test of UpdateState, ErrorCode or
	''' budlink, and the handler returns at the first failure, leaving the unit in whatever state
	''' that stage reached. Values captured by cmdLink_Click (OldIDN, SNstring, macaddr, userIDN,
	''' userIDNFlg) must still be valid here, because the later stages restore and verify them.
	''' </summary>
	Private Sub cmdLdFlash_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdLdFlash.Click
		Dim MsgBack As Short
		Dim i As Short
		Dim newMacAddr As String
		
		MsgBack = MsgBox("This process will replace all 9009 program files.  Any interruption or power failure during the process may damage your unit", MsgBoxStyle.OkCancel, "WARNING!")
		If MsgBack = MsgBoxResult.Cancel Then Exit Sub
		txtResults.Text = "Warning - Do not Exit this program until told to do so"
		txtResults.Refresh()
		' Reset so that only a full LdFlash success, which sets 2, passes the next test.
		UpdateState = 0
		
		Call LdFlash()
		If UpdateState <> 2 Then
			txtResults.Text = txtResults.Text & NewLine & "Flash update failed, exiting update routine."
			Exit Sub
		End If
		
		txtResults.Text = txtResults.Text & NewLine & "Flash_file Loaded"
		txtResults.Refresh()
		Console.Beep()
		MsgBack = MsgBox("Reload standard HTML pages now?  If no, check for correct HTML pages when the update is finished.", MsgBoxStyle.YesNo, "Load Standard HTML Pages")
		' No sets UpdateState to 3 directly and skips the load; Yes runs LoadHtmlPages, which sets
		' 3 on success and 0 on failure.
		If MsgBack = MsgBoxResult.No Then UpdateState = 3
		If MsgBack = MsgBoxResult.Yes Then Call LoadHtmlPages()
		If UpdateState <> 3 Then
			txtResults.Text = txtResults.Text & NewLine & "HTML page load failed, exiting update routine."
			Exit Sub
		End If
		
		' Commits the new flash content and reboots; the update stops if either fails. cmdReboot_Click
		' leaves both links at 0 and clears combSrvrs, so the unit must be found and relinked before
		' any further command.
		Call cmdReboot_Click(cmdReboot, New System.EventArgs())
		If ErrorCode <> 0 Then Exit Sub
		txtResults.Text = txtResults.Text & NewLine & "Waiting 20 seconds for unit to reboot"
		txtResults.Refresh()
		' ShowDialog blocks until the progress form closes, giving the unit time to restart before
		' discovery.
		Progress_frm.ShowDialog()
		Console.Beep()
		
		'Allow unit to reboot before accessing
		For i = 1 To 5
			Call FindSrvrs()
			If ErrorCode = 0 And combSrvrs.Text <> "" Then Exit For
		Next i
		If i > 5 Then
			txtResults.Text = txtResults.Text & NewLine & "Unable to AutoFind the UUT, trying the default IP " & Str(i)
			txtResults.Refresh()
			' This default address is the only one Relink accepts.
			combSrvrs.Text = "192.168.0.254"
		End If
		Call Tdelay(2)
		' Relink leaves budlink nonzero only after both of its links succeed; the loop makes up to
		' five attempts with half-second gaps.
		For i = 1 To 5
			txtResults.Text = txtResults.Text & NewLine & "Relinking"
			txtResults.Refresh()
			Call Relink()
			If budlink <> 0 Then Exit For
			Call Tdelay(0.5)
		Next i
		If budlink = 0 Then
			txtResults.Text = txtResults.Text & NewLine & "Unable to relink with the UUT, exiting update routine." & Str(i) & " trys."
			Exit Sub
		End If
		
		txtResults.Text = txtResults.Text & NewLine & "UUT relinked - Updating revisions and saved values " & Str(i)
		txtResults.Refresh()
		Call Tdelay(1)
		
		' Needs budlink from Relink plus OldIDN, SNstring, macaddr and userIDN captured at link
		' time.
		Call WriteRevision()
		If UpdateState <> 3 Then
			txtResults.Text = txtResults.Text & NewLine & "Revision update failed, exiting update routine."
			Exit Sub
		End If
		
		' Commits the values WriteRevision wrote and restarts the unit a second time, so the
		' following checks read the values that survived a reboot.
		Call cmdReboot_Click(cmdReboot, New System.EventArgs())
		If ErrorCode <> 0 Then Exit Sub
		txtResults.Text = txtResults.Text & NewLine & "Waiting 20 seconds for unit to reboot"
		txtResults.Refresh()
		Progress_frm.ShowDialog()
		
		For i = 1 To 5
			Call FindSrvrs()
			If ErrorCode = 0 And combSrvrs.Text <> "" Then Exit For
		Next i
		If i > 5 Then 'Allow unit to reboot before accessing
			txtResults.Text = txtResults.Text & NewLine & "Unable to AutoFind the UUT, trying the default IP " & Str(i)
			txtResults.Refresh()
			combSrvrs.Text = "192.168.0.254"
		End If
		Call Tdelay(2)
		For i = 1 To 5
			txtResults.Text = txtResults.Text & NewLine & "Relinking"
			txtResults.Refresh()
			Call Relink()
			If budlink <> 0 Then Exit For
			Call Tdelay(0.5)
		Next i
		If budlink = 0 Then
			txtResults.Text = txtResults.Text & NewLine & "Unable to relink with the UUT, exiting update routine." & Str(i) & " trys."
			Exit Sub
		End If
		
		txtResults.Text = "UUT relinked - Checking IDN msg" & Str(i)
		txtResults.Refresh()
		
		Call Tdelay(1)
		CmdStr = "DIAG:IDN?"
		Call Tout(budlink, CmdStr)
		If ErrorCode <> 0 Then Exit Sub
		
		' NewIDN was read back inside WriteRevision before this reboot, so any difference means
		' the rewritten identity did not persist.
		If Instring <> NewIDN Then
			txtError.Text = "IDN String not correct"
			txtError.Visible = True
			Console.Beep()
			txtResults.Text = "NewIDN$ = " & NewIDN
			txtResults.Text = txtResults.Text & NewLine & "IDN$ = " & Instring
			txtResults.Text = txtResults.Text & NewLine & "Exiting update routine."
			Exit Sub
		End If

        txtResults.Text = txtResults.Text & NewLine & "IDN$ = " & Instring

        'User IDN String
        If userIDNFlg = 1 Then
            CmdStr = "CAL:IDN?"
            Call Tout(budlink, CmdStr)
            If ErrorCode <> 0 Then
                txtError.Text = "CAL:IDN String read error " & Str(ErrorCode)
                txtError.Visible = True
                Console.Beep()
            Else
                If Instring <> userIDN Then
                    txtError.Text = "User IDN String not correct"
                    txtError.Visible = True
                    Console.Beep()
                    txtResults.Text = "CALIDN$ = " & userIDN
                    txtResults.Text = txtResults.Text & NewLine & "New user IDN$ = " & Instring
                    txtResults.Text = txtResults.Text & NewLine & "Exiting update routine."
                    Exit Sub
                End If
                txtResults.Text = txtResults.Text & NewLine & "User IDN$ = " & Instring
                txtSvrResp.Text = Instring
            End If
        End If
        'Check the MAC Address string is restored
        newMacAddr = "            "
        ErrorCode = mac_address(0, newMacAddr)
        If ErrorCode <> 0 Then
            txtError.Text = "MAC Address read error " & Str(ErrorCode)
            txtError.Visible = True
            Console.Beep()
            Exit Sub
        ElseIf newMacAddr <> macaddr Then
            txtError.Text = "MAC Address not correct"
            txtError.Visible = True
            Console.Beep()
            txtResults.Text = "macaddr$ = " & macaddr
            txtResults.Text = txtResults.Text & NewLine & "New MAC Address = " & newMacAddr
            txtResults.Text = txtResults.Text & NewLine & "Exiting update routine."
            Exit Sub
        End If


        txtResults.Text = txtResults.Text & NewLine & "Mac Address = " & macaddr
        txtResults.Refresh()
        txtResults.Text = txtResults.Text & NewLine & "The unit has been reprogrammed and " & NewLine & "All saved data has been verified."
        txtResults.Text = txtResults.Text & NewLine & "You may now exit this program."
        ' Cleared so that a later run checks a custom identity only if cmdLink_Click sets the flag
        ' again.
        userIDNFlg = 0
    End Sub
    ''' <summary>
    ''' Rebuilds both links to the selected server, queries the identity on udlink and parses it.
    ''' Prgm Flash is enabled only when the identity has the expected prefix and model, the serial
    ''' is 6 or 7 characters, CAL:IDN? and the MAC read succeed, the MAC has 12 characters, and the
    ''' unit's date code is not newer than NewDate.
    ''' </summary>
    Private Sub cmdLink_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdLink.Click
        Dim I As Integer, L As Short, length As Integer
        Dim s As String, ch As String, SNField As String

        txtError.Visible = False
        lblLinkErr.Visible = False
        lblLinkErr.Refresh()
        cmdLdFlash.Enabled = False
        cmdReboot.Enabled = False
        txtResults.Text = "Please wait for link"
        txtResults.Refresh()
        'Link to user inst0 and DIAG
        If udlink <> -1 Then
            destroy_link(udlink)
            udlink = -1
        End If
        If budlink <> -1 Then
            destroy_link(budlink)
            budlink = -1
        End If
        Call disconnectEth488()

        ' Falls back to the first found server, where there is one.
        If combSrvrs.Text = "" And combSrvrs.Items.Count > 0 Then combSrvrs.Text = combSrvrs.Items(0)

        server = combSrvrs.Text 'pick up server user wishes to link to

        If server = "" Then
            txtError.Text = "No server selected - Select server and Retry"
            txtError.Visible = True
            Console.Beep()
            Exit Sub
        End If

        ' The first link goes to budlink; the second call with the same zero addresses returns a
        ' separate handle, which goes to udlink.
        ErrorCode = create_link(server, 0, 0, 0, Linknum)
        If ErrorCode <> 0 Then
            txtError.Text = "Create server interface link error" & Str(ErrorCode) & " - Retry"
            txtError.Visible = True
            Console.Beep()
            Exit Sub
        End If
        budlink = Linknum

        'Update form
        lblLinkErr.Visible = False
        txtResults.Text = "Link created to server " & server

        PrimaryAddress = 0 : SecondaryAddress = 0
        ErrorCode = create_link(server, PrimaryAddress, SecondaryAddress, 0, Linknum)
        If ErrorCode <> 0 Then
            txtError.Text = "Create inst0 interface link error" & Str(ErrorCode) & " - Retry"
            txtError.Visible = True
            Console.Beep()
            Exit Sub
        End If
        udlink = Linknum

        'Update form
        txtResults.Text = "Link created to server " & server

        'Read the Diag IDN address string
        CmdStr = "DIAG:IDN?"
        Call Tout(udlink, CmdStr)
        If ErrorCode <> 0 Then
            txtResults.Text = ""
            txtError.Text = "idnReply error" & Str(ErrorCode) & " - Retry"
            txtError.Visible = True
            Console.Beep()
            Exit Sub
        End If
        txtSvrResp.Text = Instring
        ' The reply must start with the three-letter prefix and contain the model number; only
        ' then is it kept as OldIDN.
        If InStr(Instring, "9009") <> 0 And InStr(Instring, "ICS") = 1 Then
            ControllerType = "LAN"
            'Instrument is a 9009
            OldIDN = Instring
        End If

            SNField = ""
            If InStr(Instring, "9009") <> 0 And InStr(Instring, "ICS") = 1 Then
                'Split the IDN string into company, model and serial number fields
                For L = 1 To 4
                    length = Len(Instring)
                    I = InStr(Instring, ",")
                    If I <> 0 Then
                        If L = 1 Then Company = Strings.Left(Instring, I - 1)
                        If L = 2 Then ThisModel = Strings.Left(Instring, I - 1)
                        If L = 3 Then SNField = Strings.Left(Instring, I - 1)
                        ' Restarting at I+2 skips the comma and the one character after it, which
                        ' the parsing assumes is a space.
                        Instring = Mid(Instring, I + 2, length - I + 1)
                    End If
                Next L
                'The date code is in the last 8 characters
                length = Len(Instring)
                ' Keeps the last eight characters; Mid needs a start of at least 1, so at least
                ' eight characters must remain here.
                Instring = Mid(Instring, length - 7, 8)
                length = Len(Instring)
                s = ""
                ' Keeps characters with codes 48 to 58, that is the digits and the colon. For a
                ' tail of "V1.12345" s becomes "112345".
                For L = 1 To 8
                    ch = Strings.Left(Instring, 1)
                    If Asc(ch) >= 48 And Asc(ch) <= 58 Then s = s & ch
                    Instring = Mid(Instring, 2, length - L)
                Next L
                ' Val of an empty string is 0, so a tail with no digits gives CurDate 0, which is
                ' below NewDate and leads to the update being offered.
                CurDate = CInt(Val(s))
                NewDate = 161007
                length = Len(SNField)
                ' The marker is removed by dropping the first three characters, which assumes it
                ' starts the field. "S/N 123456" becomes " 123456", then "123456" after LTrim, and
                ' passes the 6-to-7 length test; "S/N 12345" fails it.
                If InStr(SNField, "S/N") <> 0 Then
                    SNstring = Mid(SNField, 4, length - 3)
                ElseIf InStr(SNField, "s/n") <> 0 Then
                    SNstring = Mid(SNField, 4, length - 3)
                Else
                    SNstring = SNField
                End If
                SNstring = LTrim(SNstring)
                If 7 >= Len(SNstring) And Len(SNstring) >= 6 Then
                    TestStateFlg = 0
                    CmdStr = "CAL:IDN?"
                    Call Tout(udlink, CmdStr)
                    If ErrorCode <> 0 Then
                        txtResults.Text = ""
                        txtError.Text = "CAL:IDN Reply error" & Str(ErrorCode) & " - Retry"
                        txtError.Visible = True
                        Console.Beep()
                    Else
                        ' A reply starting with "Manufacturer" counts as the default identity, so
                        ' no custom identity is saved or restored.
                        If InStr(Instring, "Manufacturer") = 1 Then
                            txtSvrResp.Text = OldIDN
                            userIDNFlg = 0
                        Else
                            txtSvrResp.Text = Instring
                            userIDNFlg = 1
                            userIDN = Instring
                        End If
                        macaddr = "            "
                        ErrorCode = mac_address(0, macaddr)
                        If ErrorCode <> 0 Then
                            txtResults.Text = ""
                            txtError.Text = "Mac_Address Reply error" & Str(ErrorCode) & " - Retry"
                            txtError.Visible = True
                            Console.Beep()
                        Else
                            ' The buffer was preset to 12 spaces, so any other length means the
                            ' routine returned a different string.
                            If Len(macaddr) <> 12 Then
                                txtError.Text = "Mac_Address length error, S/B 12, is " & macaddr
                                txtError.Visible = True
                                Console.Beep()
                            ElseIf NewDate > CurDate Then
                                TestStateFlg = 0
                                txtResults.Text = "Current firmware needs updating"
                                txtResults.Text = txtResults.Text & NewLine & "Press Prgm Flash Button to update your unit"
                                lblNeedsUpdate.Visible = True
                                cmdLdFlash.Enabled = True
                            ElseIf NewDate = CurDate Then
                                TestStateFlg = 1
                                txtResults.Text = "Current firmware is already at date code " & Str(NewDate)
                                txtResults.Text = txtResults.Text & NewLine & "Reload firmware and HTML pages or exit"
                                lblCurrent.Visible = True
                                cmdLdFlash.Enabled = True
                            Else
                                TestStateFlg = 1
                                txtResults.Text = "Current firmware is newer than date code " & Str(NewDate)
                                txtResults.Text = txtResults.Text & NewLine & "Check with Contoso Engineering for latest firmware"
                                Console.Beep()
                            End If
                        End If
                    End If
                Else
                    txtSvrResp.Text = "Serial number does not appear to be a legal Contoso Serial number"
                    txtSvrResp.Text = txtSvrResp.Text & NewLine & "This update does not apply to the connected unit, aborting the update"
                    Console.Beep()
                End If
            Else
                'Not a 9009
                lblLinkErr.Visible = False
                txtSvrResp.Text = "Alert!  Linked server is not a Contoso Model 9009"
                txtSvrResp.Text = txtSvrResp.Text & NewLine & "This update does not apply to the connected unit, aborting the update"
                Console.Beep()
            End If

    End Sub
	
	''' <summary>
	''' Commits the configuration, then reboots, setting ErrorCode at each step; cmdLdFlash_Click
	''' reads ErrorCode right after calling this. On success the links are zeroed and the server
	''' text cleared, so a find and relink must follow.
	''' </summary>
	Private Sub cmdReboot_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdReboot.Click
		
		'Saves changed values to Flash
		txtError.Visible = False
		ErrorCode = commit_config()
		If ErrorCode <> 0 Then
			txtError.Text = "Device failed to save changes, Error" & Str(ErrorCode)
			txtError.Visible = True
			Console.Beep()
			Exit Sub
		End If
		txtResults.Text = "Changes saved"
		txtResults.Refresh()
		'Reboot unit
		ErrorCode = reboot()
		If ErrorCode <> 0 Then
			txtError.Text = "Device failed to reboot, Error" & Str(ErrorCode)
			txtError.Visible = True
			Console.Beep()
			Exit Sub
		End If
		txtResults.Text = "Changes saved"
		txtResults.Text = txtResults.Text & NewLine & "Rebooting the unit now. Wait for the RDY LED to come back on"
		txtResults.Text = txtResults.Text & NewLine & "DO NOT EXIT THIS PROGRAM UNTIL TOLD TO DO SO"
		txtResults.Refresh()
		disconnectEth488()
		ConfigChangedFlag = 0
		cmdLink.Enabled = False
		cmdLdFlash.Enabled = False
		cmdReboot.Enabled = False
		cmdExit.Enabled = True
        ' If the text was not already empty, clearing it raises combSrvrs_TextChanged, which
        ' enables cmdLink again after the line above disabled it.
        combSrvrs.Text = ""
		udlink = 0
		budlink = 0

    End Sub
	Private Sub combSrvrs_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles combSrvrs.TextChanged
		cmdLink.Enabled = True 'Turn on Create Link button when the server entry changes
	End Sub
	''' <summary>
	''' Busy-waits on Timer, which gives seconds since midnight; adding 86400 before Mod handles
	''' midnight. For a start of 86399.8 and a reading of 0.3 the elapsed time is (0.3 - 86399.8 +
	''' 86400) Mod 86400 = 0.5.
	''' </summary>
	Private Sub Tdelay(ByRef delaytime As Object)
		
		'delay time to allow IEEE commands to complete
		Dim Starttime As Double
		' The loop busy-waits on the UI thread, so the form does not repaint meanwhile.
		Starttime = Timer
		Do While (Timer - Starttime + 86400) Mod 86400 < delaytime
		Loop 
	End Sub

	''' <summary>
	''' Exits on the first press unless ConfigChangedFlag is 1; in that case it warns and sets 2, so
	''' the second press takes the exit path.
	''' </summary>
	Private Sub cmdExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExit.Click
        If ConfigChangedFlag = 1 Then
            txtResults.Text = "UUT Configuration changed.  Press REBOOT to save changes"
            txtResults.Text = txtResults.Text & NewLine & "Press EXIT again to exit without saving changes"
            txtResults.Refresh()
            ConfigChangedFlag = 2
        Else

            txtError.Visible = False

            If udlink <> -1 Then
                destroy_link(udlink)
                udlink = -1
            End If
            If budlink <> -1 Then
                destroy_link(budlink)
                budlink = -1
            End If
            ' After the links are released, End stops the whole application at once without
            ' further form events.
            Call disconnectEth488()
            End
        End If
    End Sub

    Private Sub cmdHelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdHelp.Click
        Dim helpFile As String
        Dim I As Short
        helpFile = Application.StartupPath
        If InStr(helpFile, "bin") Then
            I = InStr(helpFile, "bin")
            helpFile = Mid(helpFile, 1, I - 2)
        End If

        System.Diagnostics.Process.Start(helpFile & "\Help\VXI-11_AUpdate_Help.chm")
    End Sub

    Private Sub UpdateForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        ' Fixed page list with count 7; LoadHtmlPages later replaces HFileCnt with the count read
        ' from html_list.txt.
        HTMLFiles(0) = "404.html"
        HTMLFiles(1) = "501.html"
        HTMLFiles(2) = "index.html"
        HTMLFiles(3) = "config.html"
        HTMLFiles(4) = "confirm.html"
        HTMLFiles(5) = "reboot.html"
        HTMLFiles(6) = "ICS-Logo.gif"
        HFileCnt = 7


        OldIDN = ""
        SNstring = ""
        cmdLink.Enabled = False
        cmdLdFlash.Enabled = False
        cmdReboot.Enabled = False
        cmdExit.Enabled = True
        lblLinkErr.Visible = False
        ' Must run before any find or query, because those use SPACE100S as their buffer.
        SPACE100S = Space(100)
        NewLine = vbCrLf

        txtModel.Text = "Firmware Update for Contoso Model " & Str(9009)
        txtRev.Text = Revision
        txtError.Text = ""
        txtResults.Text = ""

        UpdateState = 0
        txtResults.Enabled = True
        txtError.Enabled = False

        ' Date command for the unit
        CmdStr = "CAL:DATE " & DateTime.Today
    End Sub
	
	''' <summary>
	''' Keep-alive: it locks and then unlocks udlink with a 3000 timeout, or, when udlink is 0 as
	''' after Relink, queries the bus status on budlink. Both paths overwrite ErrorCode.
	''' </summary>
	Private Sub Timer2_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer2.Tick
		
		Dim BusStatus As Integer
		'Keeps the links alive to prevent timeouts
		If MsgSentFlg = 0 Then
			If udlink <> 0 Then
				ErrorCode = device_lock(udlink, 1, 3000)
				If ErrorCode = 0 Then ErrorCode = device_unlock(udlink)
			Else
				If budlink <> 0 Then
					ErrorCode = queryBusStatus(budlink, 1, BusStatus)
				End If
			End If
		End If
		MsgSentFlg = 0
	End Sub
	
	''' <summary>
	''' Writes one command and, for queries only, reads the reply into Instring. ErrorCode is
	''' nonzero on a write or read failure, and Instring then keeps its earlier content, so callers
	''' must test ErrorCode before using Instring.
	''' </summary>
	Private Sub Tout(ByRef link As Integer, ByRef Outstring As String)
		
		Dim Flags, BufferLength As Integer
		Dim j As Short
		
		txtError.Visible = False
		'Writes command to the instrument
		Flags = 8
		' The command is terminated with a line feed.
		ErrorCode = device_write(link, Flags, Outstring & vbLf)
		If ErrorCode <> 0 Then
			txtError.Text = "device Write Error" & Str(ErrorCode) & " CmdStr$= " & Outstring
			txtError.Visible = True
			Console.Beep()
			Exit Sub
		End If
		
		txtError.Visible = False
		MsgSentFlg = 1
		'If the IEEE command has a "?" it is a query and must be read
		If InStr(Outstring, "?") = 0 Then Exit Sub
		Flags = 128
		' Instring serves as the receive buffer, preset to the 100 spaces of SPACE100S; BufferLength
		' passes its length.
		Instring = SPACE100S
		BufferLength = Len(Instring)
		ErrorCode = device_read(link, Flags, Instring, BufferLength, LineFeed)
		If ErrorCode <> 0 Then
			txtError.Text = "Device Read Error" & Str(ErrorCode) & " CmdStr$= " & Outstring
			txtError.Visible = True
			Console.Beep()
			Exit Sub
		End If
		MsgSentFlg = 1
		' Trims the padding and cuts at the first line feed, so a reply "X,Y" plus a line feed
		' plus spaces becomes "X,Y".
		Instring = RTrim(Instring)
		j = InStr(Instring, vbLf)
		If j <> 0 Then Instring = Strings.Left(Instring, j - 1)
	End Sub
	''' <summary>
	''' Flashes the boot image, then the main image. UpdateState becomes 2 only when both succeed;
	''' on failure ErrorCode stays nonzero and UpdateState is left unchanged.
	''' </summary>
	Private Sub LdFlash()
		
		ControllerType = "LAN"
		
		txtResults.Text = "Programming Boot Sector"
		txtResults.Refresh()
		txtError.Visible = False
		txtError.Refresh()
		txtResults.Text = "Programming Factory Boot Sector with M9099BootRelx0.bin"
		txtResults.Refresh()
		ErrorCode = flash_file_internal("M9099BootRelx0.bin")
		If ErrorCode <> 0 Then
			'Display boot block programmming error and Exit routine
			Select Case ErrorCode
				Case 5
					txtError.Text = "Boot Block Program Error" & Str(ErrorCode) & ".  M9099BootRelx0.bin missing or not found"
				Case 6
					txtError.Text = "Boot Block Program Error" & Str(ErrorCode) & ".  M9099BootRelx0.bin no connection"
				Case 17
					txtError.Text = "Boot Block Program Error" & Str(ErrorCode) & ".  M9099BootRelx0.bin Flash verify error, flash failure or wrong flash chip"
				Case Else
					'Flash_file_9 error, undertmined
					txtError.Text = "Boot Block Program Error" & Str(ErrorCode) & ".  M9099BootRelx0.bin undetermined error"
			End Select
            txtError.Visible = True
            Console.Beep()
            Exit Sub
        End If
        MsgSentFlg = 1
        Call Tdelay(0.2)
        'Program new main code into secondary flash sector
        txtResults.Text = "Programming Factory Code Sector with M9009Rel13.bin"
        txtResults.Refresh()
        ErrorCode = flash_file(201, "M9009Rel13.bin")
        If ErrorCode <> 0 Then
            'Flash load failed, tell user display error and exit
            Select Case ErrorCode
                Case 5
                    txtError.Text = "Program space 0 Program Error" & Str(ErrorCode) & ".  M9009Rel13.bin missing or not found"
                Case 6
                    txtError.Text = "Program space 0 Program Error" & Str(ErrorCode) & ".  M9009Rel13.bin no connection"
                Case 17
                    txtError.Text = "Program space 0 Program Error" & Str(ErrorCode) & ".  M9009Rel13.bin Flash verify error, flash failure or wrong flash chip"
                Case Else
                    'Flash_file_9 error, undertmined
                    txtError.Text = "Program space 0 Program Error" & Str(ErrorCode) & ".  M9009Rel13.bin undetermined error"
            End Select
            txtError.Visible = True
            Console.Beep()
            Exit Sub
        End If
        'Display load loaded new code
        MsgSentFlg = 1
        txtResults.Text = "UUT new firmware sucessfully uploaded"
        txtResults.Refresh()
        UpdateState = 2
    End Sub
    ''' <summary>
    ''' Rewrites revision, serial, MAC and the optional custom identity over budlink, then reads the
    ''' identity back into NewIDN. UpdateState becomes 3 only when that read-back query succeeds.
    ''' </summary>
    Public Sub WriteRevision()

        Dim WrtRevWrk As String
        Dim i As Short

        txtResults.Text = "Updating revision and restoring saved variables"
        txtResults.Refresh()
        i = InStr(OldIDN, ".")
        ' Takes the character two places before the first dot through the dot and appends "13":
        ' OldIDN containing "01.10" gives "01.13". The dot must be at position 3 or later, or Mid
        ' gets a start below 1.
        WrtRevWrk = Mid(OldIDN, i - 2, 3) & "13"
        'Update diagnostic revision number
        CmdStr = "DIAG:REV " & WrtRevWrk
        Call Tout(budlink, CmdStr)
        If ErrorCode <> 0 Then Exit Sub
        '
        CmdStr = "DIAG:SN " & SNstring
        Call Tout(budlink, CmdStr)
        If ErrorCode <> 0 Then Exit Sub
        ' Mode 1 writes back the macaddr captured at link time, while cmdLink_Click and
        ' cmdLdFlash_Click use mode 0 to read it.
        ErrorCode = mac_address(1, macaddr)
        If ErrorCode <> 0 Then
            txtError.Text = "Device MAC address write Error" & Str(ErrorCode)
            txtError.Visible = True
            Console.Beep()
            Exit Sub
        End If
        If userIDNFlg = 1 Then
            'Restore the original user IDN value
            CmdStr = "CAL:IDN " & userIDN
            Call Tout(budlink, CmdStr)
            If ErrorCode <> 0 Then Exit Sub
        End If
        'Read the IDN address string
        CmdStr = "DIAG:IDN?"
        Call Tout(budlink, CmdStr)
        If ErrorCode = 0 Then
            ' This value is the one cmdLdFlash_Click compares after the second reboot.
            NewIDN = Instring

            'If user entered a custom IDN string replace the saved string with the IDN string
            If userIDNFlg = 1 Then
                txtSvrResp.Text = userIDN
                txtResults.Text = txtResults.Text & NewLine & "The IDN messages have been restored"
                txtResults.Refresh()
            Else
                txtSvrResp.Text = Instring
                txtResults.Text = txtResults.Text & NewLine & "The IDN message has been updated"
                txtResults.Refresh()
            End If
            txtSvrResp.Refresh()
            RevisionChangedFlag = 1

            ' Set the system date to the windows date
            CmdStr = "CAL:DATE " & DateTime.Today
            Call Tout(budlink, CmdStr)
            Call Tdelay(0.5)
            If Lockstate = 1 Then
                'Re-lock calibration after rev updated
                CmdStr = "CAL:LOCK 1"
                Call Tout(budlink, CmdStr)
                'Update EEROM, not flash
                CmdStr = "*SAV 0"
                Call Tout(budlink, CmdStr)
                Call Tdelay(0.5)
            End If
            txtResults.Text = "Revision updated and parameters restored"
            txtResults.Refresh()
            UpdateState = 3
        End If
        MsgSentFlg = 1

    End Sub
    ''' <summary>
    ''' Reads a count and that many page names from html_list.txt in the model's subfolder, joins
    ''' the names with colons, adds a null terminator and passes the result to flash_9k_webservice.
    ''' UpdateState becomes 3 on success and 0 on failure.
    ''' </summary>
    Public Sub LoadHtmlPages()

        Dim i As Integer, n As Integer
        Dim LineStr As String
        Dim reader As System.IO.StreamReader
        Dim PgString As String
        Dim PgName As String

        txtResults.Text = "UUT Firmware sucessfully programmed - starting HTML file load."
        txtResults.Refresh()
        Call Tdelay(1)

        ControllerType = "LAN"

        txtError.Visible = False
        txtResults.Text = "Please wait - Loading factory HTML pages into flash"
        txtResults.Refresh()

        ' The folder is relative to the current directory; the ChDir("..") at the end restores it
        ' after either outcome.
        ChDir("Model 9009")
        PgName = "html_list.txt"
        reader = New System.IO.StreamReader(PgName)
        PgString = ""
        'First line holds the number of files to load
        LineStr = reader.ReadLine
        HFileCnt = Val(LineStr)

        ' The loop exits after the name at i = HFileCnt - 1, so it reads HFileCnt names; with a
        ' count of 3 and names a, b, c, PgString becomes "a:b:c".
        For i = 0 To HFileCnt
            LineStr = reader.ReadLine
            If InStr(LineStr, vbCr) <> 0 Then  'Strip carriage return out of string
                n = InStr(LineStr, vbCr)
                LineStr = Mid(LineStr, 1, n - 1)
            End If
            If InStr(LineStr, vbLf) <> 0 Then  ' Strip line feed out of string
                n = InStr(LineStr, vbLf)
                LineStr = Mid(LineStr, 1, n - 1)
            End If
            PgString = PgString & LineStr
            If i = HFileCnt - 1 Then Exit For
            PgString = PgString & ":"
        Next i
        reader.Close()
        ' Adds the null terminator that ends the string passed to flash_9k_webservice.
        PgString = PgString & vbNullChar

        ErrorCode = flash_9k_webservice(PgString)
        If ErrorCode <> 0 Then
            'Web service failed, tell user display error and exit
            txtResults.Text = ""
            txtError.Text = "Webservice flash save error" & Str(ErrorCode) & " - Retry"
            txtError.Visible = True
            Console.Beep()
            UpdateState = 0
            cmdReboot.Enabled = False
        Else
            txtResults.Text = "Factory HTML pages sucessfully loaded into flash."  'Load loaded new code
            txtResults.Refresh()
            Call Tdelay(1)
            UpdateState = 3
        End If
        ChDir("..")

    End Sub
    ''' <summary>
    ''' Rebuilds the link after a reboot, accepting only the default address. budlink is set from
    ''' the second link, and only after the interface-name check finds "inst"; udlink stays 0.
    ''' </summary>
    Public Sub Relink()
        Dim StrIP As String
        Dim s As String

        'This routine redirects the link to inst0 after reboat using the last set IP address
        txtError.Visible = False
        txtSvrResp.Text = "" 'clear old IDN reply

        'Link to user inst0 and DIAG
        If udlink <> 0 Then
            destroy_link(udlink)
            udlink = 0
        End If
        If budlink <> 0 Then
            destroy_link(budlink)
            budlink = 0
        End If
        Call Tdelay(0.5)
        Call disconnectEth488()
        Call Tdelay(0.5)

        StrIP = combSrvrs.Text

        If StrIP = "" Then
            txtError.Text = "No server IP in combSrvrs.text"
            txtError.Visible = True
            Console.Beep()
            Exit Sub
        End If
        ' The unit must already have been reset to this address; any other value stops here with
        ' budlink still 0, so the callers' retry loops fail.
        If StrIP <> "192.168.0.254" Then
            MsgBox("Use LAN Reset button to reset IP adress to 192.168.0.254 before starting this update", MsgBoxStyle.OkOnly, "Wrong IP address to start update process")
            Console.Beep()
            Exit Sub
        End If

        ' The handle from this first link stays in Linknum and is not stored in budlink or udlink.
        ErrorCode = create_link(StrIP, 0, 0, 0, Linknum)
        If ErrorCode <> 0 Then
            txtError.Text = "Create interface link error" & Str(ErrorCode) & " - Retry"
            txtError.Visible = True
            Console.Beep()
            Exit Sub
        End If

        'Update form
        lblLinkErr.Visible = False


        'Verify the server connected to is a VXI-11 server
        s = "          "
        ' The 10-space buffer receives the interface name, which must contain "inst" before the
        ' working link is created.
        ErrorCode = interface_name(0, s)
        If ErrorCode <> 0 Then
            txtError.Text = "Interface name query error" & Str(ErrorCode) & " - Retry"
            txtError.Visible = True
            Console.Beep()
            Exit Sub
        End If

        If InStr(s, "inst") <> 0 Then
            ErrorCode = create_link(StrIP, 0, 0, 0, LinknumI)
            If ErrorCode <> 0 Then
                txtError.Text = "Create link to inst0 error" & Str(ErrorCode) & " - Retry"
                txtError.Visible = True
                Console.Beep()
                Exit Sub 'Could not get link, don't have link#...
            End If
            txtResults.Text = txtResults.Text & NewLine & "Link created to inst0"
            MsgSentFlg = 1
            budlink = LinknumI

            'link completed at this point

        End If
    End Sub
    ''' <summary>
    ''' Same discovery as cmdFindSrvrs_Click, but it returns early on a count error and also hides
    ''' the status labels; cmdLdFlash_Click relies on it selecting a name only when exactly one
    ''' server answers.
    ''' </summary>
    Public Sub FindSrvrs()

        Dim ServerNum, i As Short

        txtError.Visible = False
        lblLinkErr.Visible = False
        lblLinkErr.Refresh()
        lblNeedsUpdate.Visible = False
        lblCurrent.Visible = False
        txtError.Refresh()
        combSrvrs.Items.Clear()
        combSrvrs.Text = ""
        combSrvrs.Refresh()

        txtResults.Text = "FindServers: Wait while looking for VXI-11 Interfaces"
        txtResults.Refresh()
        server = SPACE100S
        ServerNum = findVXIserver(0, server)
        If ServerNum = -1 Then 'no servers found
            txtError.Text = "Find Server Error" & Str(ServerNum) & " - Retry"
            txtError.Visible = True
            Console.Beep()
            Exit Sub
        ElseIf ServerNum = 0 Then 'no servers found
            txtError.Text = "No Servers found"
            txtError.Visible = True
            Console.Beep()
            Exit Sub
        End If
        'Servers found scan the server list past the 1st one
        For i = 1 To ServerNum
            combSrvrs.Items.Insert(i - 1, server)
            If i = ServerNum Then
                If ServerNum = 1 Then 'Only one server found
                    txtResults.Text = "FindServers: " & Str(ServerNum) & " server found"
                    combSrvrs.Text = combSrvrs.Items(0)
                Else 'More than one server found
                    txtResults.Text = "FindServers: " & Str(ServerNum) & " servers found"
                End If
                Exit For
            End If
            ErrorCode = findVXIserver(i, server)
            If ErrorCode = -1 Then 'Unable to receive server list after first and subsequent server
                txtError.Text = "Find Server Fetch Error" & Str(ErrorCode) & " - Call Dana"
                txtError.Visible = True
                Console.Beep()
            End If
        Next i
        cmdLink.Enabled = True 'Turn on Create Link button to allow servers to be linked
        cmdLdFlash.Enabled = False
        cmdReboot.Enabled = False

    End Sub

    Private Sub cmdHelp_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles cmdHelp.Disposed

    End Sub
End Class
