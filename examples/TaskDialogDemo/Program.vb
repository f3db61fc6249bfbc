Imports ElroDor.Tools.ETaskDialog
Imports ElroDor.Tools.TaskDialogTools

''' <summary>
''' Shows a task dialog (the emulated form where the native one is not available) and prints what
''' the user chose.
''' </summary>
Module Program
    Sub Main()
        ' Visual styles are switched on before the dialog's form and controls are created, since
        ' they only affect controls made after this call.
        Application.EnableVisualStyles()
        ' The ids given to DialogButtons and RadioButtons come back in Result, so they must not
        ' clash, and DefaultRadioButtonsId 201 starts "Save a copy" checked.
        Dim Dialog As New ETaskDialog With {
            .Title = "ETaskDialog",
            .MainInstruction = "How should the file be saved?",
            .Content = "The file has changed since it was opened.",
            .CommonIcon = TaskDialogIcon.Information,
            .DialogButtons = {New DialogButton(101, "Save it" & vbCrLf & "Keep the changes"), New DialogButton(102, "Discard it")},
            .RadioButtons = New DialogButton() {New DialogButton(201, "Save a copy"), New DialogButton(202, "Replace the file")},
            .DefaultRadioButtonsId = 201,
            .VerificationText = "Do not ask again",
            .ExpandedInfo = "Saved to the folder the file was opened from.",
            .Footer = "Choose Cancel to go back.",
            .FooterCommonIcon = TaskDialogIcon.Warning,
            .Buttons = TaskDialogButton.Cancel}
        ' This handler runs only for the first custom button, and Show still returns its id when
        ' it is clicked.
        AddHandler Dialog.DialogButtons(0).Click, Sub(s, e) Console.WriteLine("Save it was clicked.")
        ' Show returns only when the dialog has closed.
        Dim Result As Results = Dialog.Show()
        Console.WriteLine("Button: " & Result.ButtonId & ", radio button: " & Result.RadioButtonId & ", verification: " & Result.VerificationChecked)
    End Sub
End Module
