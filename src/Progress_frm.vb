''' <summary>
''' Reboot wait shown by cmdLdFlash_Click. The bar fills one step a second over 20 seconds, then
''' the form closes itself; each showing starts the wait again.
''' </summary>
Friend Class Progress_frm
	Inherits System.Windows.Forms.Form
	
	Private Sub Progress_frm_VisibleChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.VisibleChanged
		If Visible Then
			ProgressBar1.Value = 0
			Timer1.Enabled = True
		End If
	End Sub
	
	Private Sub Timer1_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer1.Tick
		ProgressBar1.Value = ProgressBar1.Value + 1
		If ProgressBar1.Value = ProgressBar1.Maximum Then
			Timer1.Enabled = False
			Me.Close()
		End If
	End Sub
End Class
