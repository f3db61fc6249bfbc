''' <summary>
''' Event data holding two settable progress values, overall and current, neither range-checked.
''' </summary>
Public Class ProgressEventArgs
    Inherits EventArgs
    Public Property OverallProgress As Double
    Public Property CurrentProgress As Double
End Class
