''' <summary>
''' Wraps a file path and reports its size as FileSplitter.FileSize divided by 1024 twice, rounded
''' to Integer.
''' </summary>
Public Class Sourse
    Property FilePath As String
    ReadOnly Property FileSize As Integer
        Get
            Return FileSplitter.FileSize(FilePath) / 1024 / 1024
        End Get
    End Property
End Class
