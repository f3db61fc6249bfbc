Imports ElroDor.Tools.ETaskDialog
Imports ElroDor.Tools.TaskDialogTools

''' <summary>
''' ETaskDialog as a caller uses it; the emulated form runs here, and a WinForms Timer plays the user.
''' </summary>
Public Class ETaskDialogTests

    ''' <summary>
    ''' Each open dialog form, as it appears, gets the next action; the timer stops after the last.
    ''' </summary>
    Private Shared Sub PlayUser(ParamArray Actions As Action(Of Form)())
        ' Done holds the forms that have already been given an action, so a dialog that is still
        ' open on a later tick is not acted on twice.
        Dim Done As New List(Of Form)
        ' A WinForms Timer ticks on the UI thread, so it keeps running inside the modal loop of
        ' the Show that the test calls after PlayUser.
        Dim Clock As New Timer With {.Interval = 50}
        AddHandler Clock.Tick, Sub()
                                   ' The newest visible dialog that has not been handled is
                                   ' picked, which is how the page opened by Navigate gets the
                                   ' next action.
                                   Dim Open = Application.OpenForms.OfType(Of FrmTaskDialog).LastOrDefault(Function(f) f.Visible AndAlso Not Done.Contains(f))
                                   If Open Is Nothing Then Return
                                   Done.Add(Open)
                                   ' The timer stops after the last action, so it cannot act on a
                                   ' dialog from a later Show in the same test.
                                   If Done.Count = Actions.Length Then Clock.Stop()
                                   ' Run outside the Tick, so that the timer goes on ticking in a dialog that the action opens.
                                   Dim Act = Actions(Done.Count - 1)
                                   Open.BeginInvoke(New MethodInvoker(Sub() Act(Open)))
                               End Sub
        Clock.Start()
    End Sub

    ''' <summary>
    ''' Find searches depth-first in Controls order and looks into containers, returning the first
    ''' match or Nothing.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(Parent As Control, Optional Match As Func(Of T, Boolean) = Nothing) As T
        For Each Child As Control In Parent.Controls
            If TypeOf Child Is T AndAlso (Match Is Nothing OrElse Match(CType(Child, T))) Then Return CType(Child, T)
            Dim Inner = Find(Child, Match)
            If Inner IsNot Nothing Then Return Inner
        Next
        Return Nothing
    End Function

    Private Shared Sub Click(Frm As Form, Id As Integer)
        ' Each button keeps its id in Tag, and Equals compares the boxed integers by value, but if
        ' no button matches, PerformClick is called on Nothing.
        Find(Of Button)(Frm, Function(b) Equals(b.Tag, Id)).PerformClick()
    End Sub

    ''' <summary>
    ''' ForceEmulationMode makes Show use FrmTaskDialog, which PlayUser can then find in
    ''' Application.OpenForms.
    ''' </summary>
    Private Shared Function NewDialog() As ETaskDialog
        Return New ETaskDialog With {.ForceEmulationMode = True, .Title = "Test", .MainInstruction = "Choose",
            .Content = "Pick one", .CommonIcon = TaskDialogIcon.Information, .FooterCommonIcon = TaskDialogIcon.Shield, .Footer = "Footer",
            .ExpandedInfo = "More", .VerificationText = "Remember",
            .RadioButtons = New DialogButton() {New DialogButton(101, "Small"), New DialogButton(102, "Large")},
            .DialogButtons = {New DialogButton(201, "Open"), New DialogButton(202, "Save")}}
    End Function

    <Fact>
    Public Sub ShowReturnsTheClickedLinkTheCheckedRadioAndTheVerification()
        Dim Dlg = NewDialog()
        PlayUser(Sub(F)
                     Find(Of RadioButton)(F, Function(r) r.Text = "Large").Checked = True
                     Find(Of CheckBox)(F).Checked = True
                     Click(F, 202)
                 End Sub)
        Dim Result = Dlg.Show()
        Assert.Equal(202, Result.ButtonId)
        Assert.Equal(102, Result.RadioButtonId)
        Assert.True(Result.VerificationChecked)
        ' The verification state is also kept on the dialog after Show returns.
        Assert.True(Dlg.VerificationChecked)
    End Sub

    <Fact>
    Public Sub ClicksReachButtonClickedAndTheDialogButton()
        Dim Dlg = NewDialog()
        Dlg.Buttons = TaskDialogButton.OK Or TaskDialogButton.Cancel
        Dim Clicked As New List(Of Integer)
        Dim Own As New List(Of Integer)
        AddHandler Dlg.ButtonClicked, Sub(s, e) Clicked.Add(e.ButtonID)
        For Each B In Dlg.DialogButtons
            AddHandler B.Click, Sub(s, e) Own.Add(e.ButtonID)
        Next
        PlayUser(Sub(F) Click(F, 201))
        Assert.Equal(201, Dlg.Show().ButtonId)
        PlayUser(Sub(F) Click(F, 2))
        Dim Result = Dlg.Show()
        ' Cancel, one of the common buttons, comes back as id 2.
        Assert.Equal(2, Result.ButtonId)
        ' No radio button starts checked, by default.
        Assert.Equal(-1, Result.RadioButtonId)
        ' ButtonClicked fires for both custom and common buttons.
        Assert.Equal({201, 2}, Clicked)
        ' A DialogButton's own Click event fires only for that custom button.
        Assert.Equal({201}, Own)
    End Sub

    <Fact>
    Public Sub NavigateFromAClickShowsTheNextDialogAndReturnsItsResult()
        Dim First = NewDialog()
        Dim Second As New ETaskDialog With {.ForceEmulationMode = True, .MainInstruction = "Next page",
            .DialogButtons = {New DialogButton(301, "Finish")}, .VerificationText = "Again"}
        Dim Shown As String = Nothing
        ' Navigate is called from inside the click handler, and the first Show then returns the
        ' result of the second page.
        AddHandler First.ButtonClicked, Sub(s, e) If e.ButtonID = 201 Then First.Navigate(Second)
        PlayUser(Sub(F) Click(F, 201),
                 Sub(F)
                     ' The first label found on the new page shows the second dialog's main
                     ' instruction.
                     Shown = Find(Of Label)(F).Text
                     Find(Of CheckBox)(F).Checked = True
                     Click(F, 301)
                 End Sub)
        Dim Result = First.Show()
        Assert.Equal("Next page", Shown)
        Assert.Equal(301, Result.ButtonId)
        Assert.True(Result.VerificationChecked)
    End Sub

    <Fact>
    Public Sub ClosingWithoutAButtonCountsAsCancel()
        Dim Dlg = NewDialog()
        Dlg.DefaultRadioButtonsId = 101
        PlayUser(Sub(F) F.Close())
        Dim Result = Dlg.Show()
        ' Closing the form returns 2, the same id as Cancel, and the default radio button is still
        ' reported.
        Assert.Equal(2, Result.ButtonId)
        Assert.Equal(101, Result.RadioButtonId)
    End Sub

    <Fact>
    Public Sub ADialogWithoutAMainInstructionShowsItsProgressBar()
        ' Without a MainInstruction, ProgressBarPosition still sets the value of the emulated
        ' progress bar.
        Dim Dlg As New ETaskDialog With {.ForceEmulationMode = True, .Content = "Copying", .ShowProgressBar = True, .ProgressBarPosition = 40}
        Dim Position As Integer = -1
        PlayUser(Sub(F)
                     Position = Find(Of RTLProgressBar)(F).Value
                     F.Close()
                 End Sub)
        Assert.Equal(2, Dlg.Show().ButtonId)
        Assert.Equal(40, Position)
    End Sub

    <Fact>
    Public Sub GetTaskDialogMapsTheProperties()
        Dim Dlg = NewDialog()
        Dlg.Buttons = TaskDialogButton.Yes Or TaskDialogButton.No
        Dim Native = Dlg.GetTaskDialog()
        Assert.Equal("Choose", Native.Instruction)
        Assert.Equal("More", Native.ExpandedInformation)
        Assert.Equal({201, 202}, Native.CustomButtons.Select(Function(b) b.Id))
        Assert.Equal({"Small", "Large"}, Native.RadioButtons.Select(Function(b) b.Text))
        ' DefaultRadioButtonsId is left unset here, which maps to NoDefaultRadioButton.
        Assert.True(Native.NoDefaultRadioButton)
        ' With Yes and No the native dialog does not allow cancelling, while with OK and Close
        ' below it does.
        Assert.False(Native.AllowDialogCancellation)
        Assert.Equal(TaskDialogButton.Yes Or TaskDialogButton.No, Native.CommonButtons)

        Dlg.Buttons = TaskDialogButton.OK Or TaskDialogButton.Close
        Dlg.DialogButtons = Nothing
        Dlg.DefaultRadioButtonsId = 102
        Native = Dlg.GetTaskDialog()
        Assert.True(Native.AllowDialogCancellation)
        Assert.False(Native.NoDefaultRadioButton)
        ' DialogButtons set to Nothing gives an empty CustomButtons list rather than Nothing.
        Assert.Empty(Native.CustomButtons)
    End Sub

    <Fact>
    Public Sub ResizeBitmapKeepsTheAspectRatio()
        ' 200×100 fitted into 50×50 scales by the smaller factor, 50/200 = 0.25, which gives
        ' 50×25.
        Dim Resized = Methods.ResizeBitmap(New Bitmap(200, 100), 50, 50)
        Assert.Equal(New Size(50, 25), Resized.Size)
    End Sub

    <Fact>
    Public Sub PButtonPadsItsTextOnlyWithAnImage()
        Dim Plain As New PButton
        Plain.Text = "Go"
        Assert.Equal("Go", Plain.Text)
        Dim WithImage As New PButton With {.Image = New Bitmap(16, 16)}
        WithImage.Text = "Go"
        ' Three spaces are put before the text only when an Image is set, and here the Image is
        ' set before the Text.
        Assert.Equal("   Go", WithImage.Text)
    End Sub
End Class
