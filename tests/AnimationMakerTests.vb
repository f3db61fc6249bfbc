Imports ElroDor.Tools.AnimationMaker

Public Class AnimationMakerTests
    ''' <summary>
    ''' xUnit makes a new instance of this class for each test, so every test gets its own
    ''' Animation.
    ''' </summary>
    Private ReadOnly Anim As New Animation

    ''' <summary>
    ''' Pumps messages until Done holds or the time is up, for the timer and thread animations.
    ''' </summary>
    Private Shared Sub PumpUntil(Done As Func(Of Boolean), Optional Milliseconds As Integer = 5000)
        ' PumpUntil returns quietly when time runs out, so the assertion after it is what reports
        ' a failure.
        Dim Watch = Stopwatch.StartNew()
        While Not Done() AndAlso Watch.ElapsedMilliseconds < Milliseconds
            ' DoEvents lets the timer's tick messages be handled on this thread, and Sleep keeps
            ' the loop from spinning.
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
    End Sub

    <Fact>
    Public Sub IntegerAnimationMovesAPanelWidth()
        Dim P As New Panel With {.Width = 20}
        ' IntegerAnimation has finished when it returns, so the width can be checked right away.
        Anim.IntegerAnimation(P, "Width", 60, 40, 2)
        Assert.Equal(60, P.Width)
    End Sub

    <Fact>
    Public Sub BackgroundIntegerAnimationMovesOnItsTimer()
        Dim P As New Panel With {.Left = 0}
        Dim T = Anim.BackgroundIntegerAnimation(P, "Left", 30, 60, 3)
        Assert.True(T.Enabled)
        ' The background call returns at once with its timer running and no step written yet.
        Assert.Equal(0, P.Left)
        PumpUntil(Function() P.Left = 30)
        Assert.Equal(30, P.Left)
    End Sub

    <Fact>
    Public Sub BackgroundIntegerAnimationRestartsOnceFromAValueSetMeanwhile()
        Dim M As New Meter With {.Level = 0}
        Dim T = Anim.BackgroundIntegerAnimation(M, "Level", 40, 40)
        PumpUntil(Function() M.Level = 5)
        ' The level is changed while the animation is running, and the animation must still end at
        ' its target of 40.
        M.Level = 32
        PumpUntil(Function() M.Level = 40)
        Assert.Equal(40, M.Level)
        ' Each tick reads the member a few times; handlers left on the timer would multiply that.
        Assert.InRange(M.Reads, 1, 400)
    End Sub

    ''' <summary>
    ''' Meter's getter counts its own calls, which lets the test put a bound on how often the
    ''' animation reads the member.
    ''' </summary>
    Public Class Meter
        Private Value As Integer
        Public Property Reads As Integer
        Public Property Level As Integer
            Get
                Reads += 1
                Return Value
            End Get
            Set(Value As Integer)
                Me.Value = Value
            End Set
        End Property
    End Class

    <Fact>
    Public Sub DoubleAnimationFadesAForm()
        Using F As New Form With {.Opacity = 1.0}
            Anim.DoubleAnimation(F, "Opacity", 0.5, 50, 0.01, 2)
            ' Opacity is compared to two decimal places, so rounding in the stepped values does
            ' not fail the test.
            Assert.Equal(0.5, F.Opacity, 2)
            ' Ten steps of 0.05 take the whole Duration, not a fifth of it.
            Dim Watch = Stopwatch.StartNew()
            Anim.DoubleAnimation(F, "Opacity", 1.0, 500, 0.05, 2)
            Assert.Equal(1.0, F.Opacity, 2)
            Assert.InRange(Watch.ElapsedMilliseconds, 400, 2000)
        End Using
    End Sub

    <Fact>
    Public Sub ColorAnimationMovesEveryChannel()
        Dim L As New Label With {.BackColor = Color.FromArgb(255, 0, 0, 0)}
        Dim Target = Color.FromArgb(255, 40, 20, 10)
        Anim.ColorAnimation(L, "BackColor", Target, 50, 2)
        ' The colour is reached through message pumping, so every one of the four channels has to
        ' arrive at the target.
        PumpUntil(Function() L.BackColor.ToArgb = Target.ToArgb)
        Assert.Equal(Target.ToArgb, L.BackColor.ToArgb)
    End Sub

    <Fact>
    Public Sub BackgroundColorAnimationRunsATimerAChannel()
        Dim L As New Label With {.BackColor = Color.FromArgb(255, 0, 0, 0)}
        Dim Target = Color.FromArgb(255, 30, 0, 12)
        Dim Timers = Anim.BackgroundColorAnimation(L, "BackColor", Target, 60, 3)
        ' There is one timer for each of the colour's four channels, alpha, red, green and blue.
        Assert.Equal(4, Timers.Count)
        PumpUntil(Function() L.BackColor.ToArgb = Target.ToArgb)
        Assert.Equal(Target.ToArgb, L.BackColor.ToArgb)
    End Sub

    <Fact>
    Public Sub SizeAnimationMovesWidthAndHeight()
        Dim P As New Panel With {.Size = New Size(10, 40)}
        ' The width grows and the height shrinks during the same animation.
        Anim.SizeAnimation(P, "Size", New Size(30, 20), 40)
        PumpUntil(Function() P.Size = New Size(30, 20))
        Assert.Equal(New Size(30, 20), P.Size)
    End Sub

    <Fact>
    Public Sub StringMemberReadsAndWritesByName()
        Dim P As New Panel With {.Width = 15}
        Dim Width As New StringMember(Of Integer) With {.ParentClass = P, .MemberName = "Width"}
        Assert.Equal(15, Width.Value)
        Width.Value = 42
        Assert.Equal(42, P.Width)
        Dim Untyped As New StringMember With {.ParentClass = P, .MemberName = "Width"}
        Assert.Equal(42, CInt(Untyped.Value))

        Dim Missing As New StringMember(Of Integer) With {.ParentClass = P, .MemberName = "NoSuchMember"}
        ' A missing member fails with an exception that names it.
        Dim Ex = Assert.Throws(Of MissingMemberException)(Function() Missing.Value)
        Assert.Contains("NoSuchMember", Ex.Message)
        Dim WrongType As New StringMember(Of Color) With {.ParentClass = P, .MemberName = "Width"}
        ' A value of the wrong type fails with a cast error that names the requested type.
        Dim CastEx = Assert.Throws(Of InvalidCastException)(Function() WrongType.Value)
        Assert.Contains("Color", CastEx.Message)
    End Sub

    <Fact>
    Public Sub IntegerAnimationSnapsToTheTargetWhenAStepWouldPassIt()
        Dim P As New Panel With {.Left = 0}
        ' From 0 in steps of 3 the values are 0, 3, 6 and 9, and the next step, 12, would pass 10,
        ' so the animation ends exactly on 10.
        Anim.IntegerAnimation(P, "Left", 10, 20, 3)
        Assert.Equal(10, P.Left)
        P.Left = 10
        ' Going down from 10 the values are 7, 4 and 1, and the next step, -2, would pass 0, so
        ' the animation ends on 0.
        Anim.IntegerAnimation(P, "Left", 0, 20, 3)
        Assert.Equal(0, P.Left)
    End Sub

    <Fact>
    Public Sub IntegerAnimationRestartsFromAValueSetMeanwhile()
        Dim P As New Panel With {.Width = 200}
        Dim Seen As New List(Of Integer)
        AddHandler P.Resize, Sub()
                                 Seen.Add(P.Width)
                                 ' When the animation reaches 205, the handler moves the width to
                                 ' 280 from outside the animation.
                                 If P.Width = 205 Then P.Width = 280
                             End Sub
        Anim.IntegerAnimation(P, "Width", 290, 30)
        Assert.Equal(290, P.Width)
        Dim Jump = Seen.IndexOf(280)
        Assert.True(Jump > 0)
        ' Every width after the jump stays between 280 and 290, so the animation goes on from 280
        ' and does not return to its own count.
        Assert.All(Seen.Skip(Jump), Sub(W) Assert.InRange(W, 280, 290))
    End Sub
End Class
