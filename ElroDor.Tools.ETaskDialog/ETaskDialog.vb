' Shows a task dialog through the native TaskDialog wrapper or, when the OS check fails or
' emulation is forced, through the WinForms FrmTaskDialog emulation, filling either one from the
' same content properties. Show picks the path, keeps the live dialog in CurrentVtd or CurrentTd
' until it closes, and raises the shown and closed events around it. Navigate uses those fields to
' replace the visible dialog with another ETaskDialog. The Navigated, NResult and
' NVerificationChecked fields carry the next dialog's result back into the outer Show. Clicks from
' either path pass through OnButtonClicked to subscribers and then to the matching DialogButton.
Imports ElroDor.Tools.TaskDialogTools

Public Class ETaskDialog
	''' <summary>
	''' Set only while Show is running; Navigate checks which of the two is set to learn whether the
	''' emulated form or the native dialog is on screen.
	''' </summary>
	Private CurrentTd As FrmTaskDialog
	Private CurrentVtd As TaskDialog
	''' <summary>
	''' Show writes this back only on the emulated path.
	''' </summary>
	Private m_verificationChecked As Boolean
	Private m_Owner As IntPtr
	Private m_EmulatedFormWidth As Integer
	Private m_ForceEmulationMode As Boolean
	Private m_UseToolWindowOnXP As Boolean
	Private m_PlaySystemSounds As Boolean
	Public Event OnTaskDialogShown As EventHandler
	Public Event OnTaskDialogClosed As EventHandler
	Private m_IsWPF As Boolean
	Private m_ShowProgressBarMarque As Boolean

	Public Sub New()
		VerificationChecked = False
		' Copied to the emulated form's Width; the native dialog ignores it.
		EmulatedFormWidth = 450
		ForceEmulationMode = False
		UseToolWindowOnXP = True
		PlaySystemSounds = True
		IsWPF = False
	End Sub

	''' <summary>
	''' The handle becomes the owner window for both paths.
	''' </summary>
	Public Sub New(ByVal Handle As IntPtr)
		Me.New()
		Me.OwnerHandle = Handle
	End Sub

	Public Property VerificationChecked() As Boolean
		Get
			Return m_verificationChecked
		End Get
		Set(ByVal value As Boolean)
			m_verificationChecked = value
		End Set
	End Property

	Public Property OwnerHandle() As IntPtr
		Get
			Return m_Owner
		End Get
		Set(ByVal value As IntPtr)
			m_Owner = value
		End Set
	End Property

	Public Property EmulatedFormWidth() As Integer
		Get
			Return m_EmulatedFormWidth
		End Get
		Set(ByVal value As Integer)
			m_EmulatedFormWidth = value
		End Set
	End Property

	Public Property ForceEmulationMode() As Boolean
		Get
			Return m_ForceEmulationMode
		End Get
		Set(ByVal value As Boolean)
			m_ForceEmulationMode = value
		End Set
	End Property

	Public Property UseToolWindowOnXP() As Boolean
		Get
			Return m_UseToolWindowOnXP
		End Get
		Set(ByVal value As Boolean)
			m_UseToolWindowOnXP = value
		End Set
	End Property

	Public Property PlaySystemSounds() As Boolean
		Get
			Return m_PlaySystemSounds
		End Get
		Set(ByVal value As Boolean)
			m_PlaySystemSounds = value
		End Set
	End Property

	Public Property IsWPF() As Boolean
		Get
			Return m_IsWPF
		End Get
		Set(ByVal value As Boolean)
			m_IsWPF = value
		End Set
	End Property

	Public Property ShowMarqueeProgressBar() As Boolean
		Get
			Return m_ShowProgressBarMarque
		End Get
		Set(ByVal value As Boolean)
			m_ShowProgressBarMarque = value
		End Set
	End Property

	''' <summary>
	''' Compares the full version, so 6.1.7601 gives True and 5.1.2600 gives False; non-NT platforms
	''' are rejected before the comparison.
	''' </summary>
	Public Shared ReadOnly Property IsAvailableOnThisOS As Boolean
		Get
			Dim ver As OperatingSystem = Environment.OSVersion
			If ver.Platform <> PlatformID.Win32NT Then Return False
			Return ver.Version.CompareTo(New Version(6, 0, 5243)) >= 0
		End Get
	End Property

	Public Property Title() As String
	Public Property MainInstruction() As String
	Public Property Content() As String
	Public Property ExpandedInfo() As String
	Public Property Footer() As String
	Public Property VerificationText() As String
	Public Property RadioButtons() As CustomButton()
	Public Property DialogButtons() As DialogButton()
	Public Property Buttons() As TaskDialogButton
	Public Property CommonIcon() As TaskDialogIcon
	Public Property FooterCommonIcon() As TaskDialogIcon
	''' <summary>
	''' -1 means no radio button is preselected; GetTaskDialog treats any negative value the same
	''' way.
	''' </summary>
	Public Property DefaultRadioButtonsId() As Integer = -1
	Public Property PositionRelativeToWindow() As Boolean = True
	Public Property DefaultButtonId() As Integer
	Public Property RightToLeftLayout() As Boolean
	Public Property UseCommandLinks() As Boolean = True
	Public Event ButtonClicked As EventHandler(Of ClickEventArgs)

	Public Function Show() As Results
		' Raised before either path starts, with no sender.
		RaiseEvent OnTaskDialogShown(Nothing, EventArgs.Empty)
		If IsAvailableOnThisOS AndAlso Not ForceEmulationMode Then
			Dim td As TaskDialog = GetTaskDialog()
			CurrentVtd = td
			' GetTaskDialog sets CanBeMinimized to False, so the owner handle is passed here.
			Dim res As Results = td.Show(If(td.CanBeMinimized, Nothing, OwnerHandle))
			CurrentVtd = Nothing
			RaiseEvent OnTaskDialogClosed(Nothing, EventArgs.Empty)
			Return res
		Else
			Dim td As New FrmTaskDialog
			Try

				td.Title = Title
				td.MainInstruction = MainInstruction
				td.Content = Content
				td.ExpandedInfo = ExpandedInfo
				td.Footer = Footer
				td.RadioButtons = RadioButtons
				If DialogButtons IsNot Nothing Then
					' Copied into a new list, so the form's list does not share storage with the
					' DialogButtons array.
					td.DialogButtons = New List(Of DialogButton)(DialogButtons)
				Else
					td.DialogButtons = New List(Of DialogButton)
				End If
				td.Buttons = Buttons
				td.CommonIcon = CommonIcon
				td.FooterCommonIcon = FooterCommonIcon
				td.VerificationText = VerificationText
				td.Width = EmulatedFormWidth
				td.InitialRadioButtonId = DefaultRadioButtonsId
				td.IsWPF = IsWPF
				td.DefaultButtonId = DefaultButtonId
				td.ParentDialog = Me
				td.RightToLeftLayout = RightToLeftLayout
				' RightToLeftLayout on a WinForms form mirrors only when RightToLeft is Yes, so
				' both are set together.
				td.RightToLeft = If(RightToLeftLayout, Windows.Forms.RightToLeft.Yes, Windows.Forms.RightToLeft.No)
				AddHandler td.ButtonClicked, AddressOf OnButtonClicked
				' Control.FromHandle returns Nothing for a zero handle or a window that is not a
				' WinForms control, and the form is then centred on screen.
				If Control.FromHandle(OwnerHandle) Is Nothing OrElse Not PositionRelativeToWindow Then
					td.StartPosition = FormStartPosition.CenterScreen
				End If

				' Set before ShowDialog so that Navigate, called from a click handler inside the
				' modal loop, can find the form.
				CurrentTd = td
				td.BuildForm()
				td.ShowDialog(Control.FromHandle(OwnerHandle))
				' Navigated is set by Navigate while the form is open; the next dialog's result is
				' used, and the flag is cleared so a later Show reads its own form.
				If Navigated Then
					VerificationChecked = NVerificationChecked
					' Assigning to the function name sets the return value, so control still
					' reaches the closed event below; the native path raises that event itself and
					' returns early.
					Show = NResult
					Navigated = False
				Else
					VerificationChecked = td.VerificationCheckBoxChecked
					Show = New Results(td.CommandLinkClickedIndex, td.RadioButtonIndex, td.VerificationCheckBoxChecked)
				End If
			Finally
				' The form is disposed even if building or showing it throws, and a later
				' Navigate no longer reaches it.
				If td IsNot Nothing Then td.Dispose()
				CurrentTd = Nothing
			End Try
		End If

		'alert the TaskDialog has been closed
		RaiseEvent OnTaskDialogClosed(Nothing, EventArgs.Empty)
	End Function

	Private Navigated As Boolean = False
	Private NResult As Results
	Private NVerificationChecked As Boolean
	Public Sub Navigate(ByVal NextDialog As ETaskDialog)
		If CurrentTd Is Nothing AndAlso CurrentVtd Is Nothing Then
			' With nothing on screen the next dialog is simply shown, and its clicks also reach
			' this instance's handlers.
			AddHandler NextDialog.ButtonClicked, AddressOf OnButtonClicked
			NextDialog.Show()
		ElseIf Not CurrentTd Is Nothing Then
			AddHandler NextDialog.ButtonClicked, AddressOf OnButtonClicked
			Navigated = True
			' Keeps the next dialog emulated as well, so it runs as a nested modal form rather
			' than a native window.
			NextDialog.ForceEmulationMode = ForceEmulationMode
			CurrentTd.Hide()
			' Blocks until the next dialog closes; Close afterwards ends the outer ShowDialog, and
			' Show then reads NResult.
			NResult = NextDialog.Show()
			NVerificationChecked = NextDialog.VerificationChecked
			CurrentTd.Close()
		ElseIf Not CurrentVtd Is Nothing Then
			Navigated = True
			' Navigated stays True during the native navigation so Me_ButtonClicked does not
			' dispatch to this instance's DialogButtons meanwhile.
			CurrentVtd.Navigate(NextDialog.GetTaskDialog)
			Navigated = False
		End If
	End Sub

	Public Function GetTaskDialog() As TaskDialog
		Dim Res As New TaskDialog()
		Res.Title = Title
		Res.Instruction = MainInstruction
		Res.Content = Content
		Res.ExpandedInformation = ExpandedInfo
		Res.Footer = Footer
		If RadioButtons IsNot Nothing Then
			Res.RadioButtons = Methods.ToCustomButtons(RadioButtons)
			' With the default of -1 this is True, and no click is simulated below; an id of 0 is
			' not clicked either.
			Res.NoDefaultRadioButton = DefaultRadioButtonsId = -1
			If DefaultRadioButtonsId > 0 Then Res.SimulateRadioButtonClick(DefaultRadioButtonsId)
		End If
		If DialogButtons IsNot Nothing Then
			Res.CustomButtons = Methods.ToCustomButtons(DialogButtons)
		Else
			Res.CustomButtons = {}
		End If
		If DefaultRadioButtonsId >= 0 Then Res.DefaultButton = DefaultRadioButtonsId
		Res.CommonButtons = Buttons
		Res.CommonIcon = CommonIcon
		Res.FooterCommonIcon = FooterCommonIcon
		Res.EnableHyperlinks = False
		Res.ShowProgressBar = ShowProgressBar
		Res.ProgressBarState = ProgressBarState
		Res.ProgressBarPosition = ProgressBarPosition
		Res.ProgressBarMinRange = ProgressBarMinRange
		Res.ProgressBarMaxRange = ProgressBarMaxRange
		' Example: Buttons = Ok Or Cancel gives True, while Ok alone gives False.
		Res.AllowDialogCancellation = (Buttons And TaskDialogButton.Cancel) <> 0 OrElse (Buttons And TaskDialogButton.Close) <> 0
		Res.EnableCallbackTimer = False
		Res.IsExpanded = False
		Res.ShowExpandedInfoInFooter = False
		Res.PositionRelativeToWindow = PositionRelativeToWindow
		Res.RightToLeftLayout = RightToLeftLayout
		' Replaces the value set above, so any negative id, not only -1, means no preselected
		' radio button.
		Res.NoDefaultRadioButton = DefaultRadioButtonsId < 0
		Res.CanBeMinimized = False
		Res.SetMarqueeProgressBar(ShowMarqueeProgressBar)
		Res.UseCommandLinks = UseCommandLinks
		Res.UseCommandLinksWithoutIcon = False
		Res.VerificationText = VerificationText
		Res.IsVerificationChecked = False
		Res.ExpandedControlText = ExpandedControlText
		Res.CollapsedControlText = CollapsedControlText
		' This assignment comes after the radio-based one above, so DefaultButton ends as
		' DefaultButtonId.
		Res.DefaultButton = DefaultButtonId
		Res.ProgressBarPosition = ProgressBarPosition
		Res.ProgressBarMaxRange = ProgressBarMaxRange
		Res.ProgressBarMinRange = ProgressBarMinRange
		Res.ProgressBarState = ProgressBarState
		' The click handler is attached always, so that subscribers hear the common buttons too,
		' as in the emulated form.
		AddHandler Res.ButtonClick, AddressOf OnButtonClicked
		Return Res
	End Function

	''' <summary>
	''' IDs 1 to 8 are the Win32 common button results (IDOK through IDCLOSE), so only higher IDs
	''' are looked up among the DialogButtons.
	''' </summary>
	Private Sub Me_ButtonClicked(ByVal Sender As Object, ByVal e As ElroDor.Tools.TaskDialogTools.ClickEventArgs)
		If e.ButtonID > 8 AndAlso Not Navigated Then
			Dim tmp = Methods.GetFromId(DialogButtons, e.ButtonID)
			If tmp IsNot Nothing Then tmp.OnClicked(Me, e)
		End If
	End Sub

	''' <summary>
	''' Subscribers of ButtonClicked hear the click before the DialogButton's own OnClicked runs.
	''' </summary>
	Private Overloads Sub OnButtonClicked(ByVal Sender As Object, ByVal e As ClickEventArgs)
		RaiseEvent ButtonClicked(Sender, e)
		Me_ButtonClicked(Sender, e)
	End Sub

	''' <summary>
	''' These progress-bar and expander-text properties are read only by GetTaskDialog, so they
	''' affect only the native dialog.
	''' </summary>
	Public Property ProgressBarPosition() As Integer
	Public Property ProgressBarMinRange() As Integer
	Public Property ProgressBarMaxRange() As Integer = 100
	Public Property ProgressBarState() As States = States.Normal
	Public Property ShowProgressBar() As Boolean
	Public Property ExpandedControlText() As String = "Show details"
	Public Property CollapsedControlText() As String = "Hide details"
End Class
