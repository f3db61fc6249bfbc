Imports ElroDor.Tools.TaskDialogTools

''' <summary>
''' The emulated task dialog, which ETaskDialog shows where the native one is not available or
''' emulation is forced. ETaskDialog sets the properties, then calls BuildForm and ShowDialog.
''' </summary>
Public Class FrmTaskDialog
    Inherits Form

    Public Property Title As String
    Public Property MainInstruction As String
    Public Property Content As String
    Public Property ExpandedInfo As String
    Public Property Footer As String
    Public Property RadioButtons As CustomButton()
    Public Property DialogButtons As List(Of DialogButton)
    Public Property Buttons As TaskDialogButton
    Public Property CommonIcon As TaskDialogIcon
    Public Property FooterCommonIcon As TaskDialogIcon
    Public Property VerificationText As String
    ''' <summary>
    ''' The radio button checked at first; -1 checks none.
    ''' </summary>
    Public Property InitialRadioButtonId As Integer = -1
    Public Property IsWPF As Boolean
    Public Property DefaultButtonId As Integer
    Public Property ParentDialog As ETaskDialog
    ''' <summary>
    ''' The id of the button that closed the form: Cancel (2) when it was closed by its title bar or Esc.
    ''' </summary>
    Public Property CommandLinkClickedIndex As Integer = 2
    Public Event ButtonClicked As EventHandler(Of ClickEventArgs)

    ''' <summary>
    ''' Common buttons in the order they stand, with their native ids.
    ''' </summary>
    Private Shared ReadOnly CommonButtons As TaskDialogButton() = {TaskDialogButton.OK, TaskDialogButton.Yes, TaskDialogButton.No, TaskDialogButton.Retry, TaskDialogButton.Cancel, TaskDialogButton.Close}
    Private Shared ReadOnly CommonIds As Integer() = {1, 6, 7, 4, 2, 8}

    Private ReadOnly Body As New RTLPanel With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' The controls stacked from the top, each at its own left edge.
    ''' </summary>
    Private ReadOnly Rows As New List(Of Control)
    Private ReadOnly Radios As New List(Of RadioButton)
    Private Verification As CheckBox
    Private Expander As Button
    Private ExpandedLabel As Label
    Private Expanded As Boolean

    Public ReadOnly Property VerificationCheckBoxChecked As Boolean
        Get
            Return Verification IsNot Nothing AndAlso Verification.Checked
        End Get
    End Property

    ''' <summary>
    ''' The checked radio button's id, -1 when none is checked.
    ''' </summary>
    Public ReadOnly Property RadioButtonIndex As Integer
        Get
            For i As Integer = 0 To Radios.Count - 1
                If Radios(i).Checked Then Return RadioButtons(i).Id
            Next
            Return -1
        End Get
    End Property

    Public Sub BuildForm()
        Text = Title
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        KeyPreview = True
        Controls.Add(Body)
        Dim Indent As Integer = 10
        If CommonIcon <> TaskDialogIcon.None Then
            Body.Controls.Add(New PictureBox With {.Image = Methods.ResizeBitmap(IconImage(CommonIcon), 32, 32), .Bounds = New Rectangle(10, 10, 32, 32)})
            Indent = 52
        End If
        If Not String.IsNullOrEmpty(MainInstruction) Then AddLabel(MainInstruction, Indent).Font = New Font(Font.FontFamily, 12, FontStyle.Bold)
        AddLabel(Content, Indent)
        If ParentDialog.ShowProgressBar OrElse ParentDialog.ShowMarqueeProgressBar Then
            AddRow(New RTLProgressBar With {.Minimum = ParentDialog.ProgressBarMinRange, .Maximum = ParentDialog.ProgressBarMaxRange, .Value = ParentDialog.ProgressBarPosition,
                                            .Style = If(ParentDialog.ShowMarqueeProgressBar, ProgressBarStyle.Marquee, ProgressBarStyle.Blocks), .Size = New Size(ClientSize.Width - Indent - 10, 15)}, Indent)
        End If
        For Each Radio As CustomButton In If(RadioButtons, {})
            Radios.Add(New RadioButton With {.Text = Radio.Text, .AutoSize = True, .Checked = Radio.Id = InitialRadioButtonId})
            AddRow(Radios.Last, Indent)
        Next
        For Each Link As DialogButton In DialogButtons
            Dim Command As New PButton With {.Image = My.Resources.ArrowNormal, .ImageAlign = ContentAlignment.MiddleLeft, .TextAlign = ContentAlignment.MiddleLeft,
                                             .FlatStyle = FlatStyle.Flat, .Tag = Link.Id, .Size = New Size(ClientSize.Width - Indent - 10, 36)}
            Command.FlatAppearance.BorderSize = 0
            ' Set after the Image, so that PButton leaves room for it.
            Command.Text = Link.Text
            AddHandler Command.MouseEnter, Sub() Command.Image = My.Resources.ArrowHovered
            AddHandler Command.MouseLeave, Sub() Command.Image = My.Resources.ArrowNormal
            AddHandler Command.EnabledChanged, Sub() Command.Image = If(Command.Enabled, My.Resources.ArrowNormal, My.Resources.ArrowDisabled)
            AddHandler Command.Click, AddressOf Clicked
            AddRow(Command, Indent)
        Next
        If Not String.IsNullOrEmpty(ExpandedInfo) Then
            Expander = New Button With {.AutoSize = True, .FlatStyle = FlatStyle.Flat, .TextImageRelation = TextImageRelation.ImageBeforeText}
            Expander.FlatAppearance.BorderSize = 0
            AddHandler Expander.MouseEnter, Sub() ShowExpander(2)
            AddHandler Expander.MouseLeave, Sub() ShowExpander(1)
            AddHandler Expander.MouseDown, Sub() ShowExpander(3)
            AddHandler Expander.Click, Sub()
                                           Expanded = Not Expanded
                                           ShowExpander(2)
                                           LayoutRows()
                                       End Sub
            ShowExpander(1)
            AddRow(Expander, Indent)
            ExpandedLabel = AddLabel(ExpandedInfo, Indent)
        End If
        If Not String.IsNullOrEmpty(VerificationText) Then
            Verification = New CheckBox With {.Text = VerificationText, .AutoSize = True}
            AddRow(Verification, 10)
        End If
        Dim ButtonRow As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .Size = New Size(ClientSize.Width - 20, 31)}
        For i As Integer = CommonButtons.Length - 1 To 0 Step -1
            If (Buttons And CommonButtons(i)) = 0 Then Continue For
            Dim Common As New Button With {.Text = CommonButtons(i).ToString, .Tag = CommonIds(i)}
            AddHandler Common.Click, AddressOf Clicked
            ButtonRow.Controls.Add(Common)
            If CommonIds(i) = 2 Then CancelButton = Common
        Next
        If ButtonRow.Controls.Count > 0 Then AddRow(ButtonRow, 10)
        Dim FooterLabel As Label = AddLabel(Footer, 10)
        If FooterLabel IsNot Nothing AndAlso FooterCommonIcon <> TaskDialogIcon.None Then
            FooterLabel.Padding = New Padding(20, 0, 0, 0)
            FooterLabel.Controls.Add(New PictureBox With {.Image = Methods.ResizeBitmap(IconImage(FooterCommonIcon), 16, 16), .Bounds = New Rectangle(0, 0, 16, 16)})
        End If
        Dim DefaultButton = TryCast(If(Methods.GetFromId(Body.Controls, DefaultButtonId), Methods.GetFromId(ButtonRow.Controls, DefaultButtonId)), Button)
        If DefaultButton IsNot Nothing Then
            AcceptButton = DefaultButton
            ActiveControl = DefaultButton
        End If
        LayoutRows()
    End Sub

    Private Sub AddRow(ByVal Row As Control, ByVal Left As Integer)
        Row.Left = Left
        Rows.Add(Row)
        Body.Controls.Add(Row)
    End Sub

    ''' <summary>
    ''' A label that wraps at the form's width; Nothing, and no row, for an empty text.
    ''' </summary>
    Private Function AddLabel(ByVal Text As String, ByVal Left As Integer) As Label
        If String.IsNullOrEmpty(Text) Then Return Nothing
        Dim Row As New Label With {.Text = Text, .AutoSize = True, .MaximumSize = New Size(ClientSize.Width - Left - 10, 0)}
        AddRow(Row, Left)
        Return Row
    End Function

    ''' <summary>
    ''' Stacks the rows, leaving out the expanded information while it is collapsed, and fits the
    ''' form's height to them.
    ''' </summary>
    Private Sub LayoutRows()
        Dim Y As Integer = 10
        For Each Row As Control In Rows
            ' Read back, Visible would be False for every row until the form is shown.
            Dim Shown As Boolean = Row IsNot ExpandedLabel OrElse Expanded
            Row.Visible = Shown
            If Not Shown Then Continue For
            Row.Top = Y
            Y += Row.Height + 6
        Next
        ClientSize = New Size(ClientSize.Width, Y + 4)
    End Sub

    ''' <summary>
    ''' State 1 is normal, 2 under the mouse, 3 pressed.
    ''' </summary>
    Private Sub ShowExpander(ByVal State As Integer)
        Dim Images As Bitmap() = If(Expanded, {My.Resources.exparr_up1, My.Resources.exparr_up2, My.Resources.exparr_up3},
                                    {My.Resources.exparr_down1, My.Resources.exparr_down2, My.Resources.exparr_down3})
        Expander.Image = Images(State - 1)
        Expander.Text = If(Expanded, ParentDialog.CollapsedControlText, ParentDialog.ExpandedControlText)
    End Sub

    Private Shared Function IconImage(ByVal Icon As TaskDialogIcon) As Image
        Select Case Icon
            Case TaskDialogIcon.Information : Return SystemIcons.Information.ToBitmap
            Case TaskDialogIcon.Warning : Return SystemIcons.Warning.ToBitmap
            Case TaskDialogIcon.Error : Return SystemIcons.Error.ToBitmap
            Case TaskDialogIcon.Shield : Return My.Resources.Shield
            Case TaskDialogIcon.SecurityWarning : Return My.Resources.SWarning
            Case TaskDialogIcon.SecurityError : Return My.Resources.SError
            Case Else : Return My.Resources.SSuccess
        End Select
    End Function

    ''' <summary>
    ''' A command link or a common button: raises ButtonClicked with its id, then closes with it.
    ''' </summary>
    Private Sub Clicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim Id As Integer = CInt(CType(sender, Control).Tag)
        RaiseEvent ButtonClicked(Me, New ClickEventArgs(Id))
        CommandLinkClickedIndex = Id
        Close()
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.KeyCode = Keys.Escape Then Close()
    End Sub
End Class
