''' <summary>
''' Settings for a split: source path, output path, and an integer split size.
''' </summary>
Class SplitArgument
    Property Sourse As String
    Property Output As String
    Property SplitSize As Integer
End Class
