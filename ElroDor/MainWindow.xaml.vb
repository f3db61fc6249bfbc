' Code-behind for a WPF window that splits a file into parts and merges parts back into one file,
' with FileSplitter doing the file work. Button1 and BtnMerge each act as a three-state button.
' The first click checks the input, builds a SplitArgument or MergeArgument and starts a worker
' thread. Later clicks suspend and resume that thread, and the cancel buttons abort it. Progress
' events and the end of a run return to the UI thread through Dispatcher.Invoke, where SplitFinish
' and MergeFinish reset the controls and create a new thread. The merge list is a plain List bound
' to Msf and rebound after each edit, and Window_Loaded can start a split or merge from the
' command line.
Imports System.Windows.Media.Animation
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports ElroDor.Fixed.Windows
Imports System.Windows.Threading

Partial Public Class MainWindow : Inherits AeroWindow
    ''' <summary>
    ''' Both workers share this one FileSplitter. Its progress events are handled below and passed
    ''' on through Dispatcher.Invoke, so the handlers work whichever thread raises them.
    ''' </summary>
    Private WithEvents FileTools As FileSplitter = New FileSplitter
    ''' <summary>
    ''' A Thread object can be started only once. SplitFinish and MergeFinish therefore replace
    ''' SThread and MThread with fresh threads after every run, including after Cancel. They are
    ''' background threads, so closing the window ends a running or paused split or merge.
    ''' </summary>
    Private SThread As New Thread(New ParameterizedThreadStart(AddressOf Split)) With {.IsBackground = True}
    Private MThread As New Thread(New ParameterizedThreadStart(AddressOf Merge)) With {.IsBackground = True}
    ''' <summary>
    ''' Holds the window background captured by the first ResetAreoBackground call, and is put back
    ''' when Aero is disabled.
    ''' </summary>
    Private TmpBackground As Brush
    ''' <summary>
    ''' The parts for an all-parts merge, in the order they are passed to Join. Msf shows this list,
    ''' but List(Of T) sends no change notifications, so each edit is followed by UpdateMsf.
    ''' </summary>
    Private sourses As New List(Of Sourse)
    ''' <summary>
    ''' Runs on SThread. Controls are touched only through Dispatcher.Invoke. The message of any
    ''' error from FileTools.Split is shown to the user after the UI is reset; an abort by Cancel
    ''' is not an error.
    ''' </summary>
    Private Sub Split(ByVal SplitArgument As SplitArgument)
        Try
            ' Blocks this worker thread until the split ends. SplitSize is a byte count from
            ' GetSplitSize, and Output is either the chosen path or the source path itself (see
            ' Button1_Click).
            FileTools.Split(SplitArgument.Sourse, SplitArgument.Output, SplitArgument.SplitSize)
            ' Invoke is synchronous, so the buttons are reset and a fresh SThread exists before
            ' the message box appears. The box is shown from the worker thread, so it does not
            ' block the UI thread.
            Me.Dispatcher.Invoke(DispatcherPriority.Normal, New Action(AddressOf SplitFinish))
            MessageBox.Show("The file has been splited.", "Complete Spliting", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch e As Exception When Not TypeOf e Is ThreadAbortException
            Me.Dispatcher.Invoke(DispatcherPriority.Normal, New Action(AddressOf SplitFinish))
            MessageBox.Show(e.Message, Forms.Application.ProductName, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on MThread. IsAllParts chooses between the Msf list and a single first-part path, and
    ''' IsOutput chooses whether the Output path is passed. For example, Rmap checked and CBisout
    ''' unchecked calls Join(Sourses).
    ''' </summary>
    Private Sub Merge(ByVal MergeArgument As MergeArgument)
        Try
            If MergeArgument.IsAllParts = True Then
                If MergeArgument.IsOutput = False Then
                    FileTools.Join(MergeArgument.Sourses)
                Else
                    FileTools.Join(MergeArgument.Output, MergeArgument.Sourses)
                End If
            Else
                If MergeArgument.IsOutput = False Then
                    FileTools.Join(MergeArgument.Sourse)
                Else
                    FileTools.Join(MergeArgument.Sourse, MergeArgument.Output)
                End If
            End If
            Me.Dispatcher.Invoke(DispatcherPriority.Normal, New Action(AddressOf MergeFinish))
            MessageBox.Show("The parts have been merged.", "Complete Merging", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch e As Exception When Not TypeOf e Is ThreadAbortException
            Me.Dispatcher.Invoke(DispatcherPriority.Normal, New Action(AddressOf MergeFinish))
            MessageBox.Show(e.Message, Forms.Application.ProductName, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Gives the control a new NameScope of its own and registers the control under its own Name,
    ''' so the storyboard can resolve its target by name. Any name scope the control already had is
    ''' replaced.
    ''' </summary>
    Public Sub ChangeByAnimation(ByVal Control As Control, ByRef [Property] As DependencyProperty, ByVal From As Double, ByVal [To] As Double, ByVal Duration As Double, Optional ByVal AutoReserve As Boolean = False)
        NameScope.SetNameScope(Control, New NameScope)
        Control.RegisterName(Control.Name, Control)
        Dim NewAnimation As New DoubleAnimation()
        NewAnimation.From = From
        NewAnimation.To = [To]
        NewAnimation.Duration = New Duration(TimeSpan.FromSeconds(Duration))
        NewAnimation.AutoReverse = AutoReserve
        ' The animation lets go of the property when it ends, and the property keeps the end value
        ' set here as its own, so values set later show.
        NewAnimation.FillBehavior = FillBehavior.Stop
        ' Sets the base value to the value the animation ends on. AutoReverse ends back at From,
        ' otherwise the end is To. For example, a bar at 80 moved to 0 gets base value 0 now,
        ' animates 80 to 0, and keeps 0 once the animation lets go.
        Control.SetValue([Property], If(AutoReserve, From, [To]))
        Storyboard.SetTargetName(NewAnimation, Control.Name)
        Storyboard.SetTargetProperty(NewAnimation, New PropertyPath([Property]))
        Dim NewStoryBoard = New Storyboard()
        NewStoryBoard.Children.Add(NewAnimation)
        ' Begin with the control resolves the target name in the scope set up above.
        NewStoryBoard.Begin(Control)
    End Sub
    Private Function MsgBoxa(ByVal Prompt As String, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal Title As Object = Nothing) As MsgBoxResult
        If Title Is Nothing Then Title = Forms.Application.ProductName
        If (Buttons And MsgBoxStyle.Critical) = MsgBoxStyle.Critical Then
            MessageBox.Show("C")
        End If
    End Function
#Region "Split"
    ''' <summary>
    ''' The button's Content is the state: "Split" starts a run, "Pause" suspends it and "Resume"
    ''' resumes it. SplitFinish sets it back to "Split".
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button1.Click
        Select Case sender.Content
            Case "Split"
                If Not IO.File.Exists(TSrcS.Text) Then
                    MsgBox("The sourse file doesn't exist.", MsgBoxStyle.Critical)
                    Return
                End If
                ' GetSplitSize runs again below. On overflow it has already shown a message and
                ' reset the field, so a zero here also covers that case.
                If GetSplitSize() = 0 Then
                    MsgBox("The size of each part or number of parts is zero.", MsgBoxStyle.Critical)
                    Return
                End If

                Dim SplitArgument As New SplitArgument
                SplitArgument.Sourse = TSrcS.Text
                ' Without a separate output, the source path is passed as Output as well.
                SplitArgument.Output = If(CIsout.IsChecked = True, ToutS.Text, TSrcS.Text)
                SplitArgument.SplitSize = GetSplitSize()
                ' Start hands SplitArgument to Split on SThread, and the click returns at once.
                SThread.Start(SplitArgument)

                Button1.Content = "Pause"
                BtnCancel.IsEnabled = True
            Case "Pause"
                ' Suspend sets the Suspended thread state, which BtnCancel_Click checks before
                ' aborting.
                SThread.Suspend()
                Button1.Content = "Resume"
            Case "Resume"
                SThread.Resume()
                Button1.Content = "Pause"
        End Select
    End Sub

    ''' <summary>
    ''' Returns bytes per part as an Integer, so the largest part is 2147483647 bytes. For example,
    ''' 3 GB is 3 × 1073741824 = 3221225472, which throws OverflowException. The spinner is then
    ''' reset to 0 and 0 is returned. In count mode the size is rounded up to the next byte, so 1000
    ''' bytes over 3 parts gives 334, and no fourth part. A result of 0 means "not set" to every caller.
    ''' </summary>
    Private Function GetSplitSize()
        ' Val returns a Double, and storing it into this Integer is the conversion that throws
        ' OverflowException.
        Dim SplitSize As Integer
        Try
            If RSSOB.IsChecked Then
                ' Val reads only a leading number, so "12abc" counts as 12 and an empty field as
                ' 0, which gives 0.
                SplitSize = Val(Ssize.Text) * ToByte()
            Else
                ' The Double from Val is rounded into an Integer, so "2.6" asks for 3 parts.
                Dim NOP As Integer = Val(SNOP.Text)
                If NOP = 0 Then Return 0
                SplitSize = Math.Ceiling(FileTools.FileSize(TSrcS.Text) / NOP)
            End If
            Return SplitSize
        Catch e As OverflowException
            MsgBox(e.Message & vbNewLine & "Use smaller values.", MsgBoxStyle.Critical)
            If RSSOB.IsChecked Then
                Ssize.Text = "0"
            Else
                SNOP.Text = "0"
            End If
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Multiplier from bytes to the unit in Stb in size mode. An unrecognised item gives 1. In
    ''' count mode the status labels are always in MB, matching ToUnit.
    ''' </summary>
    Private Function ToByte()
        If RSSOB.IsChecked Then
            Dim text As Object = Stb.SelectedItem.Content
            Select Case text
                Case "Byte"
                    Return 1
                Case "KB"
                    Return 1024
                Case "MB"
                    Return 1048576
                Case "GB"
                    Return 1073741824
            End Select
            Return 1
        Else
            Return 1024 * 1024
        End If
    End Function
    ''' <summary>
    ''' Unit name that goes with ToByte. Stb's text is returned as is, so a new Stb unit also needs
    ''' a case in ToByte, or sizes are shown in bytes with the new unit's name.
    ''' </summary>
    Private Function ToUnit()
        If RSSOB.IsChecked Then
            Return Stb.SelectedItem.Content
        Else
            Return "MB"
        End If
    End Function

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button2.Click
        Dim OpenDialog As New Forms.OpenFileDialog
        OpenDialog.Filter = "All Files (*.*)|*.*"
        If OpenDialog.ShowDialog <> Forms.DialogResult.Cancel Then TSrcS.Text = OpenDialog.FileName
    End Sub

    ''' <summary>
    ''' When the source has an extension, the dialog offers it first. For example, "movie.avi" gives
    ''' the filter "AVI Files(*.avi)|*.avi|All Files (*.*)|*.*". HasExtension keeps Substring(1) off
    ''' an empty extension.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button3.Click
        Dim SaveDialog As New Forms.SaveFileDialog
        SaveDialog.OverwritePrompt = False
        If IO.File.Exists(TSrcS.Text) AndAlso IO.Path.HasExtension(TSrcS.Text) Then
            Dim Sourse As New IO.FileInfo(TSrcS.Text)
            SaveDialog.Filter = Sourse.Extension.Substring(1).ToUpper() & " Files(*." & Sourse.Extension.Substring(1) & ")|*" & Sourse.Extension & "|All Files (*.*)|*.*"
        Else
            SaveDialog.Filter = "All Files (*.*)|*.*"
        End If
        If SaveDialog.ShowDialog <> Forms.DialogResult.Cancel Then ToutS.Text = SaveDialog.FileName
    End Sub

    ''' <summary>
    ''' Dispatcher.Invoke rethrows an exception raised by its delegate on the calling thread. The
    ''' empty Catch therefore keeps a failed bar update from reaching the running Join.
    ''' </summary>
    Private Sub FileTools_JoinProgressUpdated(ByVal sender As Object, ByVal e As ProgressEventArgs) Handles FileTools.JoinProgressUpdated
        Me.Dispatcher.Invoke(DispatcherPriority.Normal, New Action(Sub()
                                                                   Try
                                                                       MCProgressBar.Value = e.CurrentProgress
                                                                       MOProgressBar.Value = e.OverallProgress
                                                                   Catch ex As Exception

                                                                   End Try
                                                               End Sub))
    End Sub

    ''' <summary>
    ''' Same as the merge handler, for the split bars. The Catch stops a failed update from reaching
    ''' the running Split.
    ''' </summary>
    Private Sub FileTools_ProgressUpdated(ByVal sender As Object, ByVal e As ProgressEventArgs) Handles FileTools.SplitProgressUpdated
        Me.Dispatcher.Invoke(DispatcherPriority.Normal, New Action(Sub()
                                                                       Try
                                                                           SCProgressBar.Value = e.CurrentProgress
                                                                           SOProgressBar.Value = e.OverallProgress
                                                                       Catch ex As Exception

                                                                       End Try
                                                                   End Sub))

    End Sub
#End Region
#Region "Program Setup"
    ''' <summary>
    ''' Puts back the background captured in ResetAreoBackground and plays "The turn", the same
    ''' storyboard Window_Loaded plays when Aero is off.
    ''' </summary>
    Private Sub MainWindow_AeroEffectDisabled(ByVal sender As Object, ByVal e As AeroEffectChangedEvenArgs) Handles MyBase.AeroEffectDisabled
        Me.Background = TmpBackground
        Dim SB As Storyboard = FindResource("The turn")
        SB.Begin()
    End Sub

    ''' <summary>
    ''' Shutdown ends the application. The worker threads are background threads, so they do not
    ''' keep the process alive.
    ''' </summary>
    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Application.Current.Shutdown()
    End Sub

    Public Overrides Sub ResetAreoBackground()
        ' Captures the background only on the first call, before the base class changes it, so
        ' later calls cannot overwrite the original with the Aero one.
        If TmpBackground Is Nothing Then TmpBackground = Me.Background
        MyBase.ResetAreoBackground()
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Msf.ItemsSource = sourses
        ' These values apply only to the first threads. After each run, SplitFinish and
        ' MergeFinish apply the priority checked in the menus.
        SThread.Priority = ThreadPriority.Highest
        MThread.Priority = ThreadPriority.Highest
        LVer.Text = "Version " & Forms.Application.ProductVersion
        LName.Text = Forms.Application.ProductName
        If Not AeroEnabled Then
            Dim SB As Storyboard = FindResource("The turn")
            SB.Begin()
        End If
        Try
            ' Any failure while registering the association is ignored, so start-up goes on.
            Tools.FileAssociationTools.FileAssociation.AssociationFile("001", "FileSplitter/SplitedFile", "First part of a file that it have been splited", "001 file", 0, "SplitedFile", "Merge")
        Catch

        End Try

        ' Command returns the arguments as one string. There are three forms: an existing file
        ' path merges from that first part, "Split|source" or "Split|source|output" splits, and
        ' "Merge|part1|part2|…" merges the listed parts.
        Dim CMD As String = Command()
        If IO.File.Exists(CMD) Then
            tabControl.SelectedIndex = 1
            TMsrc.Text = CMD
            ' The click handler is called directly and reads sender.Content, so this starts a
            ' merge only while BtnMerge shows "Merge".
            BtnMerge_Click(BtnMerge, New RoutedEventArgs)
        ElseIf CMD.StartsWith("Split") Then
            Dim Args As String() = CMD.Split("|")
            tabControl.SelectedIndex = 0
            TSrcS.Text = Args(1)
            ' Exactly three pieces, for example "Split|C:\a.bin|D:\b.bin", also set the output
            ' path. Other counts keep the current output setting.
            If Args.Length = 3 Then
                CIsout.IsChecked = True
                ToutS.Text = Args(2)
            End If
            Button1_Click(Button1, New RoutedEventArgs)
        ElseIf CMD.StartsWith("Merge") Then
            Dim Args As String() = CMD.Split("|")
            tabControl.SelectedIndex = 1
            ' GetUpperBound(0) is the last index, so every piece after "Merge" becomes a part.
            ' "Merge" alone adds none.
            For i = 1 To Args.GetUpperBound(0)
                sourses.Add(New Sourse With {.FilePath = Args(i)})
            Next
            Rmap.IsChecked = True
            UpdateMsf()
            BtnMerge_Click(BtnMerge, New RoutedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Makes the priority items act as one choice. An item clicked while checked is checked again,
    ''' and every other item is unchecked, so a click never leaves the group with none checked.
    ''' </summary>
    Private Sub SplitPC_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles SH.Click, SBN.Click, SAN.Click, SL.Click, SN.Click
        If sender.IsChecked = False Then
            sender.IsChecked = True
        End If
        For Each i As MenuItem In SMOptions.Items
            If i Is sender Then Continue For
            i.IsChecked = False
        Next
        UpdateSplitingPriority()
    End Sub
    Private Sub MergePC_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MH.Click, ML.Click, MAN.Click, MN.Click, MBN.Click
        If sender.IsChecked = False Then
            sender.IsChecked = True
        End If
        For Each i As MenuItem In MPOptions.Items
            If i Is sender Then Continue For
            i.IsChecked = False
        Next
        UpdateMergingPriority()
    End Sub
    ''' <summary>
    ''' Applies the checked priority to the current SThread, whether it is running or not yet
    ''' started. It is called again for each new thread, which would otherwise start at Normal.
    ''' </summary>
    Private Sub UpdateSplitingPriority()
        If SH.IsChecked Then
            SThread.Priority = ThreadPriority.Highest
        ElseIf SAN.IsChecked Then
            SThread.Priority = ThreadPriority.AboveNormal
        ElseIf SN.IsChecked Then
            SThread.Priority = ThreadPriority.Normal
        ElseIf SBN.IsChecked Then
            SThread.Priority = ThreadPriority.BelowNormal
        ElseIf SL.IsChecked Then
            SThread.Priority = ThreadPriority.Lowest
        End If
    End Sub
    Private Sub UpdateMergingPriority()
        If MH.IsChecked Then
            MThread.Priority = ThreadPriority.Highest
        ElseIf MAN.IsChecked Then
            MThread.Priority = ThreadPriority.AboveNormal
        ElseIf MN.IsChecked Then
            MThread.Priority = ThreadPriority.Normal
        ElseIf MBN.IsChecked Then
            MThread.Priority = ThreadPriority.BelowNormal
        ElseIf ML.IsChecked Then
            MThread.Priority = ThreadPriority.Lowest
        End If
    End Sub

    Private Sub RSSOB_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RSSOB.Checked
        ' Checked can fire while the XAML is still loading, before the controls named later exist.
        If SNOP Is Nothing Then Return
        SNOP.IsEnabled = False
        Ssize.IsEnabled = True
        Stb.IsEnabled = True
        UpdateStatus()
    End Sub

    Private Sub RSNOB_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RSNOB.Checked
        Ssize.IsEnabled = False
        Stb.IsEnabled = False
        SNOP.IsEnabled = True
        UpdateStatus()
    End Sub
#End Region
#Region "Status bar & compelet percentage"
    ''' <summary>
    ''' Animates from the bar's current value, with a 0.3 second default.
    ''' </summary>
    Private Sub ChangeProgressValue(ByVal ProgressBar As ProgressBar, ByVal ToValue As Integer, Optional ByVal Duration As Double = 0.3)
        ChangeByAnimation(ProgressBar, RangeBase.ValueProperty, ProgressBar.Value, ToValue, Duration)
    End Sub
    ''' <summary>
    ''' Fills the source size, part size and part count labels. Sizes are in ToUnit's unit, and the
    ''' part count is the file size over the part size, rounded up.
    ''' </summary>
    Private Sub UpdateStatus()
        ' Guards against the label not existing yet during loading.
        If Not NsizePart Is Nothing Then
            If Not IO.File.Exists(TSrcS.Text) Then
                NsizeSrc.Content = ""
                NsizePart.Content = ""
                NnumParts.Content = ""
                Return
            ElseIf GetSplitSize() = 0 Then
                NsizeSrc.Content = Str(FormatNumber(FileTools.FileSize(TSrcS.Text) / ToByte, 3)) + " " + ToUnit()
                NsizePart.Content = "0"
                NnumParts.Content = "0"
            Else
                NsizeSrc.Content = Str(FormatNumber(FileTools.FileSize(TSrcS.Text) / ToByte, 3)) + " " + ToUnit()
                NsizePart.Content = Str(FormatNumber(GetSplitSize() / ToByte, 3)) + " " + ToUnit()
                ' Int takes the floor. For example, 1000 bytes with 300-byte parts gives 3, and
                ' since 1000 / 300 = 3.33 is greater than 3, the count shown is 4.
                Dim BaseNumParts As Integer = Int(FileTools.FileSize(TSrcS.Text) / GetSplitSize())
                NnumParts.Content = If(FileTools.FileSize(TSrcS.Text) / GetSplitSize > BaseNumParts, BaseNumParts + 1, BaseNumParts)
            End If
        End If

    End Sub

    Private Sub Stb_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Stb.SelectionChanged
        UpdateStatus()
    End Sub

    Private Sub TSrcS_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles TSrcS.TextChanged
        UpdateStatus()
    End Sub

    Private Sub SNOP_LostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles SNOP.LostFocus, Ssize.LostFocus
        UpdateStatus()
    End Sub

    ''' <summary>
    ''' Refreshes on mouse movement as well as on loss of focus, so values changed with the mouse
    ''' show without leaving the field.
    ''' </summary>
    Private Sub SNOP_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles SNOP.MouseMove, Ssize.MouseMove
        UpdateStatus()
    End Sub

    ''' <summary>
    ''' Int truncates, so 99.7 shows as 99%.
    ''' </summary>
    Private Sub SCProgressBar_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles SCProgressBar.ValueChanged
        CCPD.Text = Str(Int(sender.Value)) & "%"
    End Sub
    ''' <summary>
    ''' Runs on the UI thread, either through Invoke from Split or directly from BtnCancel_Click. It
    ''' empties both bars over half a second and applies the menu priority to the new thread.
    ''' </summary>
    Private Sub SplitFinish()
        Button1.Content = "Split"
        BtnCancel.IsEnabled = False
        ChangeProgressValue(SCProgressBar, 0, 0.5)
        ChangeProgressValue(SOProgressBar, 0, 0.5)
        SThread = New Thread(New ParameterizedThreadStart(AddressOf Split)) With {.IsBackground = True}
        UpdateSplitingPriority()
    End Sub
    Private Sub MergeFinish()
        BtnMerge.Content = "Merge"
        BtnCancelM.IsEnabled = False
        ChangeProgressValue(MCProgressBar, 0, 0.5)
        ChangeProgressValue(MOProgressBar, 0, 0.5)
        MThread = New Thread(New ParameterizedThreadStart(AddressOf Merge)) With {.IsBackground = True}
        UpdateMergingPriority()
    End Sub
#End Region
#Region "Spliting"
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnCancel.Click
        ' A paused worker is resumed first, since a suspended thread cannot be aborted.
        If (SThread.ThreadState And ThreadState.Suspended) <> 0 Then SThread.Resume()
        ' Abort raises ThreadAbortException in Split, whose Catch filter skips it, so SplitFinish
        ' is not called there. It is called directly on the next line instead.
        SThread.Abort()
        SplitFinish()
    End Sub
#End Region
#Region "Merging"
    ''' <summary>
    ''' Three-state button like Button1: "Merge" starts MThread, "Pause" suspends it, "Resume"
    ''' resumes it, and MergeFinish puts back "Merge".
    ''' </summary>
    Private Sub BtnMerge_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnMerge.Click
        Select Case sender.Content
            Case "Merge"
                Dim FileNames As List(Of String)
                Dim MArgument As MergeArgument
                ' Only first-part mode checks a file. All-parts mode starts even when the list is
                ' empty.
                If Rmap.IsChecked = False AndAlso Not IO.File.Exists(TMsrc.Text) Then
                    MsgBox("The first part doesn't exist.", MsgBoxStyle.Critical, "Error: First part doesn't exist")
                    Return
                Else
                    ' Every field is filled whatever the mode is. Merge reads IsAllParts and
                    ' IsOutput to decide which ones to use.
                    MArgument = New MergeArgument With {.Sourse = TMsrc.Text, .Output = ToutM.Text}
                    MArgument.IsOutput = CBisout.IsChecked
                    MArgument.IsAllParts = Rmap.IsChecked
                    FileNames = New List(Of String)
                    ' Copies the paths in list order, which is the merge order.
                    For Each i As Sourse In sourses
                        FileNames.Add(i.FilePath)
                    Next
                    MArgument.Sourses = FileNames.ToArray
                End If

                MThread.Start(MArgument)

                BtnMerge.Content = "Pause"
                BtnCancelM.IsEnabled = True
            Case "Pause"
                MThread.Suspend()
                BtnMerge.Content = "Resume"
            Case "Resume"
                MThread.Resume()
                BtnMerge.Content = "Pause"
        End Select
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button4.Click
        Dim OpenDialog As New Forms.OpenFileDialog
        OpenDialog.Filter = "All Files (*.*)|*.*"
        If OpenDialog.ShowDialog <> Forms.DialogResult.Cancel Then TMsrc.Text = OpenDialog.FileName
    End Sub

    Private Sub SOProgressBar_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles SOProgressBar.ValueChanged
        COVD.Text = Str(Int(sender.Value)) & "%"
    End Sub
    Private Sub MCProgressBar_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles MCProgressBar.ValueChanged
        MCCPD.Text = Str(Int(sender.Value)) & "%"
    End Sub

    Private Sub MOProgressBar_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles MOProgressBar.ValueChanged
        MCOVD.Text = Str(Int(sender.Value)) & "%"
    End Sub

    ''' <summary>
    ''' One handler for both Checked and Unchecked, so the output box and its browse button follow
    ''' the check box both ways.
    ''' </summary>
    Private Sub CBisout_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CBisout.Checked, CBisout.Unchecked
        ToutM.IsEnabled = CBisout.IsChecked
        BtnMoutB.IsEnabled = CBisout.IsChecked
    End Sub

    ''' <summary>
    ''' Builds the dialog's first filter from the part path with its own extension removed. The text
    ''' from the last dot of what GetPathWithoutExtension returns is used; for example,
    ''' "C:\x\movie.avi" gives ".avi" and "AVI Files(*.avi)|*.avi|All Files (*.*)|*.*".
    ''' </summary>
    Private Sub BtnMoutB_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnMoutB.Click
        Dim SaveDialog As New Forms.SaveFileDialog
        SaveDialog.Filter = "All Files (*.*)|*.*"
        If IO.File.Exists(TMsrc.Text) Then
            Dim Sourse As String = FileSplitter.GetPathWithoutExtension(TMsrc.Text)
            If Sourse.LastIndexOfAny(".") >= 0 Then
                Sourse = Sourse.Substring(Sourse.LastIndexOfAny("."))
                SaveDialog.Filter = Sourse.Substring(1).ToUpper() & " Files(*." & Sourse.Substring(1) & ")|*" & Sourse & "|All Files (*.*)|*.*"
            End If
        ElseIf Rmap.IsChecked = True AndAlso sourses.Count > 0 Then
            Dim Sourse As String = FileSplitter.GetPathWithoutExtension(sourses(0).FilePath)
            If Sourse.LastIndexOfAny(".") >= 0 Then
                Sourse = Sourse.Substring(Sourse.LastIndexOfAny("."))
                SaveDialog.Filter = Sourse.Substring(1).ToUpper() & " Files(*." & Sourse.Substring(1) & ")|*" & Sourse & "|All Files (*.*)|*.*"
            End If
        End If

        If SaveDialog.ShowDialog <> Forms.DialogResult.Cancel Then ToutM.Text = SaveDialog.FileName
    End Sub

    Private Sub BtnCancelM_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnCancelM.Click
        If (MThread.ThreadState And ThreadState.Suspended) <> 0 Then MThread.Resume()
        ' As with split cancel, the abort skips Merge's Catch, so MergeFinish is called here.
        MThread.Abort()
        MergeFinish()
    End Sub

    ''' <summary>
    ''' Lets the window be dragged by its own surface or by text blocks, rectangles, status bars and
    ''' images. A press on any other element is left to that element.
    ''' </summary>
    Private Sub Window_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        If Not e.Source Is Me Then
            If Not (TypeOf e.Source Is Controls.TextBlock OrElse TypeOf e.Source Is Shapes.Rectangle OrElse TypeOf e.Source Is Primitives.StatusBar OrElse TypeOf e.Source Is Primitives.StatusBarItem OrElse TypeOf e.Source Is Controls.Image) Then Exit Sub
        End If
        Me.DragMove()
    End Sub

#End Region
    Private Sub BtnBrwAP_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnBrwAP.Click
        Dim BrowseDialog As New Forms.OpenFileDialog
        BrowseDialog.Multiselect = True
        BrowseDialog.Filter = "All Files (*.*)|*.*"
        If BrowseDialog.ShowDialog <> Forms.DialogResult.Cancel Then
            ' Sorted by the text after the last dot, so "a.003", "a.001", "a.002" are added as
            ' .001, .002, .003. The sort is by string, so the numbering needs equal width.
            Dim Orderedfiles = From File In BrowseDialog.FileNames Order By File.Substring(File.LastIndexOfAny(".")) Ascending Select File
            For Each File In Orderedfiles
                sourses.Add(New Sourse With {.FilePath = File})
            Next
            UpdateMsf()
        End If
    End Sub

    ''' <summary>
    ''' Reassigning the same list would not refresh, because List(Of T) sends no notifications, so
    ''' the source is cleared first.
    ''' </summary>
    Private Sub UpdateMsf()
        Msf.ItemsSource = Nothing
        Msf.ItemsSource = sourses
    End Sub

    ''' <summary>
    ''' One handler for both radio buttons, checked and unchecked. The null check covers events
    ''' raised during loading.
    ''' </summary>
    Private Sub Rmap_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Rmap.Checked, Rmap.Unchecked, Rmfp.Checked, Rmfp.Unchecked
        If TMsrc Is Nothing Then Exit Sub
        TMsrc.IsEnabled = Rmfp.IsChecked
        Button4.IsEnabled = Rmfp.IsChecked
        Msf.IsEnabled = Rmap.IsChecked
        BtnBrwAP.IsEnabled = Rmap.IsChecked
        BtnRs.IsEnabled = Rmap.IsChecked
        BtnUp.IsEnabled = Rmap.IsChecked
        BtnDown.IsEnabled = Rmap.IsChecked
    End Sub

    Private Sub BtnRs_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnRs.Click
        For Each File In Msf.SelectedItems
            ' Msf.Items mirrors sourses, so an item's position in Msf.Items is its index in
            ' sourses.
            sourses.RemoveAt(Msf.Items.IndexOf(File))
        Next
        UpdateMsf()
    End Sub

    Private Sub BtnUp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnUp.Click
        Dim SelectedIndex As Integer = Msf.SelectedIndex
        Dim SelectedSourses(Msf.SelectedItems.Count - 1) As Sourse
        Msf.SelectedItems.CopyTo(SelectedSourses, 0)
        ' The top part moves first, so a part moved into another's row is not moved back.
        For Each File As Sourse In SelectedSourses.OrderBy(Function(S) sourses.IndexOf(S))
            Dim FileIndex As Integer = Msf.Items.IndexOf(File)
            ' A part already at the top stays where it is.
            If FileIndex = 0 Then Continue For
            sourses.RemoveAt(FileIndex)
            sourses.Insert(FileIndex - 1, File)
        Next
        UpdateMsf()
        ' Only one selected row is kept, one row higher. For example, a selection at 3 becomes 2.
        If SelectedIndex > 0 Then Msf.SelectedIndex = SelectedIndex - 1
    End Sub

    Private Sub BtnDown_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnDown.Click
        Dim SelectedIndex As Integer = Msf.SelectedIndex
        Dim SelectedSourses(Msf.SelectedItems.Count - 1) As Sourse
        Msf.SelectedItems.CopyTo(SelectedSourses, 0)
        ' The bottom part moves first, so a part moved into another's row is not moved back.
        For Each File As Sourse In SelectedSourses.OrderByDescending(Function(S) sourses.IndexOf(S))
            Dim FileIndex As Integer = Msf.Items.IndexOf(File)
            ' A part already at the bottom stays where it is.
            If FileIndex = sourses.Count - 1 Then Continue For
            sourses.RemoveAt(FileIndex)
            sourses.Insert(FileIndex + 1, File)
        Next
        UpdateMsf()
        ' The first selected row is selected again one row lower.
        Msf.SelectedIndex = SelectedIndex + 1
    End Sub

    ''' <summary>
    ''' FileDrop data holds the dropped paths. They are ordered by the extension text, as in
    ''' BtnBrwAP_Click, and added after the existing parts.
    ''' </summary>
    Private Sub Msf_Drop(ByVal sender As System.Object, ByVal e As System.Windows.DragEventArgs) Handles Msf.Drop
        Dim filenames As Object = e.Data.GetData(DataFormats.FileDrop)
        If filenames Is Nothing Then Exit Sub
        filenames = From File In CType(filenames, Array) Order By File.Substring(File.LastIndexOfAny(".")) _
                    Ascending _
                    Select File
        For Each File In filenames
            sourses.Add(New Sourse With {.FilePath = File})
        Next
        UpdateMsf()
    End Sub

    Private Sub Msf_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Msf.KeyDown
        ' Delete removes the selected parts, the same as BtnRs.
        If e.Key = System.Windows.Input.Key.Delete Then
            BtnRs_Click(BtnRs, New RoutedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' While unchecked, Button1_Click passes the source path as the output.
    ''' </summary>
    Private Sub CIsout_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CIsout.Checked, CIsout.Unchecked
        Button3.IsEnabled = CIsout.IsChecked
        ToutS.IsEnabled = CIsout.IsChecked
    End Sub

End Class
