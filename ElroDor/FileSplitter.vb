Imports System.Math
Imports System.Security
Imports System.Security.Permissions
Imports System.IO
Imports System.Threading

Public Class FileSplitter
    ''' <summary>
    ''' This collects MergeFileName.001, .002 and so on from its folder. The numbering must be
    ''' contiguous: the first missing number ends the list. If .001 is missing,
    ''' FileNotFoundException names it, before any output is created.
    ''' </summary>
    Private Function getMergeFiles(ByVal MergeFileName As String) As String()
        Dim intIndex As Int16
        Dim strFiles() As String

        ' BinarySearch needs the array sorted. Matching is by string comparison, not a file
        ' lookup, so MergeFileName must be written the way GetFiles writes paths.
        Dim strOrjinalFileNames As String() = Directory.GetFiles(Directory.GetParent(MergeFileName).ToString)
        Array.Sort(strOrjinalFileNames)
        strFiles = Nothing

        Do
            'A simple while/dowhile loop to add all files to an array
            intIndex = intIndex + 1

            If Array.BinarySearch(strOrjinalFileNames, MergeFileName & "." & Format(intIndex, "000")) < 0 Then Exit Do
            ReDim Preserve strFiles(intIndex - 1)
            strFiles(intIndex - 1) = MergeFileName & "." & Format(intIndex, "000")

        Loop

        If strFiles Is Nothing Then Throw New FileNotFoundException("The first part doesn't exist.", MergeFileName & ".001")
        Return strFiles

    End Function

    <PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
    Public Function Cut(ByVal src As String, ByVal dest As String,
                        ByVal start As Long, ByVal [end] As Long,
                        ByVal bufsize As Integer,
                        ByRef counter As Integer,
                        Optional ByVal StartProgress As Integer = 0,
                        Optional ByRef LastProgress As Double = 0, Optional ByVal SpliSize As Long = 0) As Long
        ' The buffer is capped at the part size so that one read cannot carry more than a part.
        If SpliSize > 0 AndAlso bufsize > SpliSize Then bufsize = SpliSize

        Dim buf(0 To bufsize - 1) As Byte              'buffer for content transmission
        Dim srcstream As New BufferedStream(File.OpenRead(src), bufsize)
        Dim deststream As BufferedStream
        ' The source is closed again when the destination cannot be created.
        Try
            deststream = New BufferedStream(File.Create(dest), bufsize)
        Catch
            srcstream.Close()
            Throw
        End Try
        Dim result As Long                        'Ergebnis: Zielgröße

        If [end] = 0 Then
            [end] = srcstream.Length
        End If
        ' The first read is capped too, so a portion shorter than the buffer stops at [end]. A start
        ' beyond [end] gives a negative size, and the first Read throws to the caller.
        If bufsize > [end] - start Then bufsize = CInt([end] - start)
        srcstream.Seek(start, SeekOrigin.Begin)
        counter = 0

        Dim Step_ As Double
        Dim StepFile As Double
        Dim percent As Double
        Dim percentFile As Double
        Dim counterFile As Double
        Dim progress As Double

        ' This is the overall percent per full block of the whole source. E.g. 1,000,000 bytes in
        ' 8192-byte blocks gives 122 steps of about 0.82 percent.
        ' A source shorter than one block counts as one step.
        Step_ = Max(1, Floor(FileSize(src) / bufsize))
        percent = 100 / Step_

        StepFile = Floor(([end] - start) / bufsize)
        percentFile = 100 / StepFile

        counterFile = 0

        progress = StartProgress

        Try

            ' The read count replaces bufsize, so only the bytes actually read are written, and
            ' the next request is no larger.
            While (InlineAssignHelper(bufsize, srcstream.Read(buf, 0, bufsize))) <> 0
                ' This is the percent of this part read so far, by integer division. E.g. 2500 of
                ' 10000 bytes gives 25.
                counter = (srcstream.Position - start) * 100 \ ([end] - start)
                deststream.Write(buf, 0, bufsize)
                ' This shrinks the next read so the part stops exactly at [end]. E.g. [end] 10000,
                ' position 8192, buffer 8192: the next read is 1808 bytes. At [end] the size
                ' becomes 0, the next Read returns 0 and the loop ends.
                If srcstream.Position + bufsize > [end] Then
                    bufsize = CInt([end] - srcstream.Position)
                End If

                progress = progress + percent

                counterFile = counterFile + percentFile

                RaiseEvent SplitProgressUpdated(Me, New ProgressEventArgs With {.OverallProgress = progress, .CurrentProgress = counterFile})

                ' A negative size means the read already passed [end]. The exception goes on to the
                ' caller, and Finally still closes both streams.
                If bufsize < 0 Then
                    Throw New ArgumentException("The number of parts is too much for this file size.")
                End If
                ' Pending window messages are processed between blocks so the window can repaint
                ' while copying runs on the calling thread. Event handlers can run again during
                ' the loop.
                System.Windows.Forms.Application.DoEvents()
            End While
        Finally
            ' Overall progress is handed back so the next part's progress starts where this one
            ' ended.
            LastProgress = progress

            ' The length is read before the stream is closed.
            result = deststream.Length
            srcstream.Close()
            ' An empty part is removed, so a split that ends on an exact multiple of the size
            ' leaves no zero-byte last part.
            If deststream.Length = 0 Then
                deststream.Close()
                File.Delete(dest)
            Else
                deststream.Close()
            End If
        End Try
        Return result
    End Function

    Friend Shared Function FileSize(ByVal FileName As String) As Long
        Dim finfo As New FileInfo(FileName)
        Return finfo.Length
    End Function

    Public Event SplitProgressUpdated As EventHandler(Of ProgressEventArgs)

    Public Event JoinProgressUpdated As EventHandler(Of ProgressEventArgs)

    ''' <summary>
    ''' Cut out a portion of a binary file between 'start' and 'end'. 'bufsize' specifies the buffersize to use
    ''' </summary>
    ''' <param name="src">The file to cut the portion from.</param>
    ''' <param name="dest">The output path to write the portion to.</param>
    ''' <param name="start">The start cut. (e.g. 1024i64)</param>
    ''' <param name="end">The end of the cut portion. If this value is zero, the end of the source file will be taken.</param>
    ''' <returns>The size of the output file.</returns>
    Public Function Cut(ByVal src As String, ByVal dest As String, ByVal start As Long, ByVal [end] As Long, ByVal bufsize As Integer) As Long
        Dim counter = 0
        Dim LastProgress As Double = 0

        ' SpliSize stays 0, so the buffer is not capped to a part size.
        Return Cut(src, dest, start, [end], bufsize, counter, 0, LastProgress)

    End Function

    Public Function Cut(ByVal src As String, ByVal dest As String, ByVal start As Long, ByVal [end] As Long) As Long
        ' The default block size is 8192 bytes (&H2000).
        Return Cut(src, dest, start, [end], &H2000)
    End Function

    ''' <summary>
    ''' Scan a file and collect its readable ranges.
    ''' </summary>
    ''' <param name="src">The Source file to read from</param>
    ''' <returns>An 2xn long Array containing for each portion the start and end</returns>
    Public Shared Function Scan(ByVal src As String, ByVal bufsize As Integer) As Long(,)
        Console.WriteLine("Now scanning. Each block represents " & bufsize & " bytes." & vbLf)
        Dim list As New RangeCollection 'will contain a list of all ranges.
        Dim rangestart As Long = 0      'the start of the current range
        Dim phase As Long = 0
        Dim buf As Byte() = New Byte(0 To bufsize - 1) {}    'I/O Buffer
        Dim srcstream As New BufferedStream(File.OpenRead(src), bufsize)
        Dim numread As Integer = 0      'how many bytes were actually read (still to be assigned)

        ' numread keeps its last value through an exception, so the loop retries after a skip. If
        ' the first read fails, numread is still 0 and scanning stops.
        Do
            Try
                ' rangestart and phase are equal after every good read. They differ only after an
                ' IOException moved phase past a bad block. The next good read then adds a range
                ' that starts where the last good read ended. A run of failures that reaches the
                ' end of the file adds no range.
                While InlineAssignHelper(numread, srcstream.Read(buf, 0, bufsize)) <> 0
                    'in this loop, we scan the entire file

                    If rangestart <> phase Then
                        'we are in a range and it just ended/range ended
                        list.Add(New Range(rangestart, srcstream.Position - bufsize))
                    End If

                    rangestart = srcstream.Position
                    phase = srcstream.Position

                End While
            Catch ex As IOException
                Console.Write("X")
                ' Reading skips one block past the failure point, and a fresh stream is opened and
                ' positioned there. Each "X" is one skipped block.
                phase = srcstream.Position + bufsize
                srcstream.Close()
                srcstream = New BufferedStream(File.OpenRead(src), bufsize)
                srcstream.Seek(phase, SeekOrigin.Begin)
            End Try
        Loop While numread <> 0
        srcstream.Close()

        ' The result is never an empty array: with no ranges, a single (0, 0) row is returned.
        If list.Count = 0 Then
            list.Add(New Range(0, 0))
        End If

        Console.WriteLine(vbLf)

        Return list.ToArray

    End Function

    Public Shared Function Scan(ByVal src As String) As Long(,)
        Return Scan(src, &H2000)
    End Function

    ''' <summary>
    ''' Splits a file into several smaller files.
    ''' </summary>
    ''' <param name="src">The source file.</param>
    ''' <param name="dest">The prefix for the destination file.</param>
    ''' <param name="splitsize">The size of a single file.</param>
    Public Sub Split(ByVal src As String, ByVal dest As String, ByVal splitsize As Long, ByVal bufsize As Integer, ByRef counter As Integer)
        Dim filecounter As Integer = 0

        Dim start, splitEnd As Long
        Dim LastProgress As Double

        splitEnd = splitsize
        start = 0
        LastProgress = 0
        ' Increment returns the new counter, so parts are numbered .001, .002 and so on. Splitting
        ' goes on while Cut wrote exactly splitsize bytes. A 2500-byte file with splitsize 1000
        ' gives 1000, 1000 and 500. A 2000-byte file makes a third, empty call whose file Cut
        ' deletes.
        While (Cut(src, dest & "." & Format(Interlocked.Increment(filecounter), "000"), start, splitEnd, bufsize, counter, CInt(LastProgress), LastProgress, splitsize) = splitsize)

            start = splitEnd
            splitEnd = splitEnd + splitsize

        End While

        ' The final 100 is reported because the summed steps need not reach it.
        RaiseEvent SplitProgressUpdated(Me, New ProgressEventArgs With {.OverallProgress = 100})

    End Sub

    Public Sub Split(ByVal src As String, ByVal dest As String, ByVal splitsize As Long, ByVal bufsize As Integer)
        Call Split(src, dest, splitsize, bufsize, 0)
    End Sub

    Public Sub Split(ByVal src As String, ByVal dest As String, ByVal splitsize As Long)
        Call Split(src, dest, splitsize, &H2000, 0)
    End Sub

    ''' <summary>
    ''' Joins buffered files together.
    ''' </summary>
    ''' <param name="dest">The name of the new, joined file.</param>
    ''' <param name="src">The parts of the original file.</param>
    Public Sub Join(ByVal dest As String, ByVal bufsize As Integer, ByRef counter As Integer, ByVal ParamArray src() As String)

        ' With no parts, dest is still created, and it is empty.
        counter = 0
        Dim Step_ As Double
        Dim value As Double
        Dim percentFile As Double

        Dim valueFile As Double


        Dim bufsizeOriginal As Integer = bufsize
        Dim buf(0 To bufsize - 1) As Byte              'buffer for content transmission
        Dim srcstream As BufferedStream  'will contain the current part
        Dim deststream As BufferedStream
        ' This is a probe. An existing file at dest is truncated and deleted. If dest cannot be
        ' created, "Untitled" is appended, e.g. "C:\out\" becomes "C:\out\Untitled".
        Try
            File.Create(dest).Close()
            File.Delete(dest)
        Catch ex As Exception
            dest = dest & "Untitled"
        End Try
        deststream = New BufferedStream(File.Create(dest), bufsize)
        ' A missing or unreadable part ends the join with its exception, after Finally has closed
        ' the streams.
        Try

            Dim tempfile As String             'temp file
            Dim TotalFileLength As Double = 0

            For Each tempfile In src
                TotalFileLength = TotalFileLength + FileSize(tempfile)
            Next

            ' This is the overall percent per full block of all parts. E.g. 819200 bytes in 8192-byte
            ' blocks gives 100 blocks of 1 percent.
            Step_ = 100.0 / (Floor(TotalFileLength) / bufsize)

            For Each tempfile In src
                ' The previous part's loop leaves bufsize at 0, the result of its final Read, so it
                ' must be reset here or every later part would read nothing.
                bufsize = bufsizeOriginal
                srcstream = New BufferedStream(File.OpenRead(tempfile), bufsize) 'open a file to read


                valueFile = 0

                While (InlineAssignHelper(bufsize, srcstream.Read(buf, 0, bufsize))) <> 0 'while there is content to read

                    'Calculate percent of current temp file
                    Dim StepFile = Floor(FileSize(tempfile) / bufsize)
                    ' The per-part step uses the length of the latest read, so a short last read
                    ' changes it.
                    percentFile = 100.0 / StepFile

                    counter = srcstream.Position * 100 \ srcstream.Length

                    deststream.Write(buf, 0, bufsize)               'write it to the output file

                    valueFile = valueFile + percentFile
                    value = value + Step_
                    RaiseEvent JoinProgressUpdated(Me, New ProgressEventArgs With {.OverallProgress = value, .CurrentProgress = valueFile})

                End While

                srcstream.Close()

                ' The current part is forced to 100 when done, since the summed steps need not land on
                ' 100.
                RaiseEvent JoinProgressUpdated(Me, New ProgressEventArgs With {.OverallProgress = value, .CurrentProgress = 100})

            Next

        Finally
            If srcstream IsNot Nothing Then srcstream.Close()
            deststream.Close()
        End Try

        RaiseEvent JoinProgressUpdated(Me, New ProgressEventArgs With {.OverallProgress = 100, .CurrentProgress = 100})

    End Sub

    Public Sub Join(ByVal dest As String, ByVal bufsize As Integer, ByVal ParamArray src() As String)
        Dim counter = 0
        Call Join(dest, bufsize, counter, src)

    End Sub

    Public Sub Join(ByVal dest As String, ByVal ParamArray src() As String)
        Call Join(dest, &H2000, src)

    End Sub

    Public Sub Join(ByVal ParamArray src() As String)
        ' The output path is the first part minus its extension, e.g. "movie.avi.001" gives
        ' "movie.avi". At least one part is needed.
        Call Join(GetPathWithoutExtension(src(0)), &H2000, src)

    End Sub

    ''' <summary>
    ''' Joins buffered files together.
    ''' </summary>
    ''' <param name="src">A part of the original file.</param>
    Public Sub Join(ByVal src As String)
        ' dest is the base name, so the joined file is written beside the parts and replaces any
        ' file of that name there.
        Dim dest As String = GetPathWithoutExtension(src)

        Call Join(dest, &H2000, getMergeFiles(dest))

    End Sub

    ''' <summary>
    ''' Joins buffered files together.
    ''' </summary>
    ''' <param name="dest">The name of the new, joined file.</param>
    ''' <param name="src">A part of the original file.</param>
    Public Sub Join(ByVal src As String, ByVal dest As String)
        Call Join(dest, &H2000, getMergeFiles(GetPathWithoutExtension(src)))

    End Sub

    Public Shared Function GetPathWithoutExtension(ByVal FilePath As String) As String
        Dim FileInf As New FileInfo(FilePath)


        ' Extension includes the dot, so "data.bin.003" gives "data.bin". A path without an
        ' extension is returned whole.
        Return FileInf.FullName.Substring(0, FileInf.FullName.Length - FileInf.Extension.Length)

    End Function

    ''' <summary>
    ''' This lets a While condition assign a read count and test it in one expression.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function
End Class
