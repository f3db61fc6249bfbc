''' <summary>
''' Settings for a merge: one or several source paths, an output path, and two flags.
''' </summary>
Class MergeArgument
    Property Sourse As String
    Property Sourses As String()
    Property Output As String
    Property IsOutput As Boolean
    Property IsAllParts As Boolean
End Class
