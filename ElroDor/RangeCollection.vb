''' <summary>
''' Range stores a start and end offset that only the constructor sets, and RangeCollection lists
''' Ranges and flattens them into an n-by-2 array of offsets.
''' </summary>
Friend Class Range
    Private m_start As Long
    Private m_end As Long

    Friend ReadOnly Property Start() As Long
        Get
            Return m_start
        End Get

    End Property

    Friend ReadOnly Property [End]() As Long
        Get
            Return m_end
        End Get

    End Property

    Friend Sub New(ByVal rangeStart As Long, ByVal rangeEnd As Long)
        Me.m_start = rangeStart
        Me.m_end = rangeEnd

    End Sub


End Class

Friend Class RangeCollection
    Inherits ArrayList

    Default Friend Overloads Property Item(ByVal index As Integer) As Range
        Get
            ' TryCast gives Nothing rather than an exception when the stored element is not a
            ' Range.
            Return TryCast(MyBase.Item(index), Range)
        End Get
        Set(ByVal value As Range)
            MyBase.Item(index) = value

        End Set
    End Property

    Friend Overloads Function ToArray() As Long(,)
        ' Each row holds one Range, with its start in column 0 and its end in column 1, so an
        ' empty collection gives zero rows.
        Dim arr As Long(,) = New Long(0 To Count - 1, 0 To 1) {}
        Dim counter As Integer = 0
        For Each rng As Range In Me
            arr(counter, 0) = rng.Start
            arr(counter, 1) = rng.[End]
            counter += 1

        Next

        Return arr

    End Function


End Class
