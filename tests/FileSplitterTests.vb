Imports System.IO
Imports ElroDor.Tools.FileAssociationTools

''' <summary>
''' FileSplitter called the way MainWindow.Split and MainWindow.Merge call it, on files in a folder
''' of the test's own.
''' </summary>
Public Class FileSplitterTests
    Implements IDisposable

    ''' <summary>
    ''' The "N" format gives the GUID without hyphens, so each test instance has a folder of its
    ''' own.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ElroDorTests" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Each test gets a new FileSplitter, so progress handlers added in one test never reach
    ''' another.
    ''' </summary>
    Private ReadOnly Tools As New FileSplitter

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit calls Dispose after each test, and the recursive delete removes every part and
        ' output that test made.
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Writes a file of Length bytes that differ from one position to the next.
    ''' </summary>
    Private Function MakeFile(Name As String, Length As Integer) As String
        Dim FilePath = Path.Combine(Folder, Name)
        ' Each byte is (i*7 + i\256) Mod 256, so i = 1 gives 7 and i = 256 gives 1793 Mod 256 = 1,
        ' which means blocks 256 bytes apart also differ and a shifted or repeated slice is
        ' caught.
        File.WriteAllBytes(FilePath, Enumerable.Range(0, Length).Select(Function(i) CByte((i * 7 + i \ 256) Mod 256)).ToArray)
        Return FilePath
    End Function

    Private Shared Function Slice(FilePath As String, Start As Integer, Count As Integer) As Byte()
        ' Take returns fewer bytes when Count runs past the end of the file.
        Return File.ReadAllBytes(FilePath).Skip(Start).Take(Count).ToArray
    End Function

    <Fact>
    Public Sub SplitBySizeGivesNumberedPartsOfThatSize()
        Dim Src = MakeFile("movie.avi", 2500)
        ' The source path is also passed as the prefix, so the parts are named Src.001, Src.002
        ' and so on: 2500 bytes at 1000 gives 1000, 1000 and 500.
        Tools.Split(Src, Src, 1000)
        Assert.Equal(Slice(Src, 0, 1000), File.ReadAllBytes(Src & ".001"))
        Assert.Equal(Slice(Src, 1000, 1000), File.ReadAllBytes(Src & ".002"))
        Assert.Equal(Slice(Src, 2000, 500), File.ReadAllBytes(Src & ".003"))
        Assert.False(File.Exists(Src & ".004"))
    End Sub

    <Fact>
    Public Sub SplitIntoACountOfPartsToACustomPrefix()
        Dim Src = MakeFile("data.bin", 3001)
        Dim Prefix = Path.Combine(Folder, "out", "piece")
        Directory.CreateDirectory(Path.GetDirectoryName(Prefix))
        ' The part size that MainWindow.GetSplitSize computes for three parts.
        Dim SplitSize As Integer = Math.Ceiling(New FileInfo(Src).Length / 3)
        Tools.Split(Src, Prefix, SplitSize)
        ' The names are sorted because Directory.GetFiles does not guarantee any order.
        Assert.Equal({"piece.001", "piece.002", "piece.003"}, Directory.GetFiles(Path.GetDirectoryName(Prefix)).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray)
        Assert.Equal(File.ReadAllBytes(Src), File.ReadAllBytes(Prefix & ".001").Concat(File.ReadAllBytes(Prefix & ".002")).Concat(File.ReadAllBytes(Prefix & ".003")).ToArray)
    End Sub

    <Fact>
    Public Sub MergeFromTheFirstPartRestoresTheFile()
        Dim Src = MakeFile("photo.jpg", 2500)
        Dim Original = File.ReadAllBytes(Src)
        Tools.Split(Src, Src, 1000)
        File.Delete(Src)
        ' Joining from the .001 part finds the parts that follow it and writes the file named by
        ' the part without its extension.
        Tools.Join(Src & ".001")
        Assert.Equal(Original, File.ReadAllBytes(Src))
        ' Without its first numbered piece, the merge is refused before any output is made.
        File.Delete(Src)
        File.Delete(Src & ".001")
        Assert.Throws(Of FileNotFoundException)(Sub() Tools.Join(Src & ".002"))
        Assert.False(File.Exists(Src))
    End Sub

    <Fact>
    Public Sub MergeAGivenListInItsOrder()
        Dim Src = MakeFile("song.mp3", 2500)
        Tools.Split(Src, Src, 1000)
        Dim Parts = {Src & ".002", Src & ".001", Src & ".003"}
        ' The parts are joined in the order listed, not in the order of their numbers.
        Tools.Join(Parts)
        ' The output is the first listed part without its extension, the same name as the source.
        Assert.Equal(Slice(Parts(0), 0, 1000).Concat(File.ReadAllBytes(Parts(1))).Concat(File.ReadAllBytes(Parts(2))).ToArray, File.ReadAllBytes(Src))
    End Sub

    <Fact>
    Public Sub MergeToACustomOutputFile()
        Dim Src = MakeFile("doc.pdf", 2500)
        ' 2500 bytes at 700 give 700, 700, 700 and 400, so there are four parts.
        Tools.Split(Src, Src, 700)
        Dim Output = Path.Combine(Folder, "joined.pdf")
        Tools.Join(Src & ".001", Output)
        Assert.Equal(File.ReadAllBytes(Src), File.ReadAllBytes(Output))
        Dim Listed = Path.Combine(Folder, "listed.pdf")
        ' This overload takes the output file first and then the parts to join.
        Tools.Join(Listed, {Src & ".001", Src & ".002", Src & ".003", Src & ".004"})
        Assert.Equal(File.ReadAllBytes(Src), File.ReadAllBytes(Listed))
    End Sub

    <Fact>
    Public Sub ScanGivesOneRowPerRange()
        Dim Src = MakeFile("disk.img", 20000)
        ' Scan returns a two-dimensional Long array with one row per range and two columns.
        Dim Ranges = FileSplitter.Scan(Src)
        ' A file with no bad block has no range after a skip, so the single (0, 0) row.
        Assert.Equal(1, Ranges.GetLength(0))
        Assert.Equal(2, Ranges.GetLength(1))
        Assert.Equal(0L, Ranges(0, 0))
        Assert.Equal(0L, Ranges(0, 1))
    End Sub

    <Fact>
    Public Sub CutCopiesThePortionFromStartToEnd()
        Dim Src = MakeFile("log.txt", 20000)
        Dim Portion = Path.Combine(Folder, "portion")
        ' Cut returns the number of bytes it wrote, End minus Start, here 300 - 100 = 200.
        Assert.Equal(200L, Tools.Cut(Src, Portion, 100, 300))
        Assert.Equal(Slice(Src, 100, 200), File.ReadAllBytes(Portion))
        Assert.Equal(10000L, Tools.Cut(Src, Portion, 0, 10000))
        Assert.Equal(Slice(Src, 0, 10000), File.ReadAllBytes(Portion))
        ' End 0 means the end of the file.
        Assert.Equal(19900L, Tools.Cut(Src, Portion, 100, 0))
        Assert.Equal(Slice(Src, 100, 19900), File.ReadAllBytes(Portion))
        ' A start past the end is reported to the caller, not dropped as an empty cut.
        Assert.ThrowsAny(Of ArgumentException)(Function() Tools.Cut(Src, Portion, 300, 100))
        ' The portion file left by the earlier cuts no longer exists after the refused cut.
        Assert.False(File.Exists(Portion))
    End Sub

    <Fact>
    Public Sub ProgressEventsEndAtAHundred()
        Dim Src = MakeFile("video.mkv", 30000)
        Dim SplitEvents As New List(Of ProgressEventArgs)
        Dim JoinEvents As New List(Of ProgressEventArgs)
        AddHandler Tools.SplitProgressUpdated, Sub(s, e) SplitEvents.Add(e)
        AddHandler Tools.JoinProgressUpdated, Sub(s, e) JoinEvents.Add(e)
        Tools.Split(Src, Src, 10000)
        ' More than one event is raised, so progress is reported during the split and not only at
        ' the end.
        Assert.True(SplitEvents.Count > 1)
        Assert.Equal(100.0, SplitEvents.Last.OverallProgress)
        Tools.Join(Src & ".001")
        Assert.True(JoinEvents.Count > 1)
        Assert.Equal(100.0, JoinEvents.Last.OverallProgress)
        ' When the join ends, both the overall progress and the progress of the current part reach
        ' 100.
        Assert.Equal(100.0, JoinEvents.Last.CurrentProgress)
    End Sub

    <Fact>
    Public Sub SplitAtAnExactMultipleLeavesNoEmptyPart()
        Dim Src = MakeFile("exact.bin", 2000)
        Tools.Split(Src, Src, 1000)
        Assert.True(File.Exists(Src & ".002"))
        ' 2000 bytes at 1000 give exactly two parts, with no empty third part.
        Assert.False(File.Exists(Src & ".003"))
    End Sub

    <Fact>
    Public Sub FileAssociationRegistersTheMergeVerbForThisProgram()
        Const Classes = "HKEY_CURRENT_USER\Software\Classes\"
        Const ClassName = "FileSplitter/SplitedFile"
        ' The call MainWindow.Window_Loaded makes on every start.
        FileAssociation.AssociationFile("001", ClassName, "First part of a file that it have been splited", "001 file", 0, "SplitedFile", "Merge")
        Try
            ' This expects FileSplitter and FileAssociation to be in the same assembly, because
            ' AssociationFile takes the program path from its own assembly.
            Dim Program = GetType(FileSplitter).Assembly.Location
            Assert.Equal(ClassName, Microsoft.Win32.Registry.GetValue(Classes & ".001", "", Nothing))
            Assert.Equal("First part of a file that it have been splited", Microsoft.Win32.Registry.GetValue(Classes & ClassName, "", Nothing))
            Assert.Equal("001 file", Microsoft.Win32.Registry.GetValue(Classes & ClassName, "FriendlyTypeName", Nothing))
            ' The icon value is the quoted program path, a comma, and the icon index 0.
            Assert.Equal("""" & Program & """,0", Microsoft.Win32.Registry.GetValue(Classes & ClassName & "\DefaultIcon", "", Nothing))
            Assert.Equal("SplitedFile", Microsoft.Win32.Registry.GetValue(Classes & ClassName & "\shell", "", Nothing))
            Assert.Equal("Merge", Microsoft.Win32.Registry.GetValue(Classes & ClassName & "\shell\SplitedFile", "", Nothing))
            ' The file's path follows unquoted, so the raw Command() string is the path itself.
            Assert.Equal("""" & Program & """ %1", Microsoft.Win32.Registry.GetValue(Classes & ClassName & "\shell\SplitedFile\command", "", Nothing))
        Finally
            ' The Finally block removes both keys even when an assertion fails, and passing False
            ' means there is no error if a key was never written.
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Classes\.001", False)
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Classes\" & ClassName, False)
        End Try
    End Sub
End Class
