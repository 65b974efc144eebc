<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives UpdateForm as a person would, on the stand-in unit of stubs/libvxi11.so.
''' </summary>
Module FormDriver
	Private Answering As Timer
	Private ReadOnly UnitVariables() As String = {"VXI11_SERVERS", "VXI11_MODEL", "VXI11_SN", "VXI11_REV", "VXI11_DATE", "VXI11_MAC", "VXI11_USER_IDN"}

	''' <summary>
	''' A new unit on the LAN at the next search: the defaults, with one variable set when a name is given.
	''' </summary>
	Sub NewUnit(Optional ByVal name As String = Nothing, Optional ByVal value As String = Nothing)
		Environment.SetEnvironmentVariable("VXI11_MODEL", "none")
		findVXIserver(0, Space(100))
		For Each variable As String In UnitVariables
			Environment.SetEnvironmentVariable(variable, Nothing)
		Next
		If name IsNot Nothing Then Environment.SetEnvironmentVariable(name, value)
	End Sub

	''' <summary>
	''' A new UpdateForm, shown, in the folder the program starts in.
	''' </summary>
	Function ShownForm() As UpdateForm
		System.IO.Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
		Dim form As New UpdateForm()
		form.Show()
		Application.DoEvents()
		Return form
	End Function

	''' <summary>
	''' Find Server, then Select and Create Link.
	''' </summary>
	Sub FindAndLink(ByVal form As UpdateForm)
		form.cmdFindSrvrs.PerformClick()
		form.cmdLink.PerformClick()
	End Sub

	''' <summary>
	''' Answers the modal message boxes that open from now on, in turn, with the given results,
	''' in place of the answers given before. Returns their captions.
	''' </summary>
	Function AnswerDialogs(ByVal ParamArray answers() As DialogResult) As List(Of String)
		Dim shown As New List(Of String)
		If Answering IsNot Nothing Then Answering.Dispose()
		Dim timer As New Timer With {.Interval = 200}
		Answering = timer
		AddHandler timer.Tick,
			Sub()
				For Each open As Form In Application.OpenForms
					If open.Modal AndAlso Not TypeOf open Is Progress_frm Then
						shown.Add(open.Text)
						open.DialogResult = answers(shown.Count - 1)
						If shown.Count = answers.Length Then timer.Stop()
						Exit For
					End If
				Next
			End Sub
		timer.Start()
		Return shown
	End Function

	''' <summary>
	''' Raises a tick of the form's keep-alive timer, as 64 seconds passing would.
	''' </summary>
	Sub TickKeepAlive(ByVal form As UpdateForm)
		GetType(Timer).GetMethod("OnTick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form.Timer2, {EventArgs.Empty})
	End Sub
End Module
