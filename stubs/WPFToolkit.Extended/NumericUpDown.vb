''' <summary>
''' Stand-in for the Extended WPF Toolkit's NumericUpDown, which no registry here serves: a text box
''' that holds a number and puts it back to Minimum when it is left below it. Only the members that
''' the File Splitter's window uses: Minimum here, Text, IsEnabled, LostFocus and MouseMove inherited.
''' </summary>
Public Class NumericUpDown
    Inherits TextBox

    Public Property Minimum As Double

    Protected Overrides Sub OnLostFocus(ByVal e As RoutedEventArgs)
        If Val(Text) < Minimum Then Text = CStr(Minimum)
        MyBase.OnLostFocus(e)
    End Sub
End Class
