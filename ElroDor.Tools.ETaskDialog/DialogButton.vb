Imports ElroDor.Tools.TaskDialogTools

''' <summary>
''' A custom button of an ETaskDialog, a command link in the emulated form, that raises its own
''' Click when it is clicked.
''' </summary>
Public Class DialogButton
    Inherits CustomButton

    Public Sub New(ByVal Id As Integer, ByVal Text As String)
        MyBase.New(Id, Text)
    End Sub

    Public Event Click As EventHandler(Of ClickEventArgs)

    Public Sub OnClicked(ByVal sender As Object, ByVal e As ClickEventArgs)
        RaiseEvent Click(sender, e)
    End Sub
End Class
