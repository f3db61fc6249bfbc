Public Class Animation
    Private Delegate Sub AccessValueDelegate(Of T)(ByVal PA As AnimationArgument(Of T), _
                                                   ByVal Value As T)
    Private Delegate Sub PointAccess(ByVal PA As PointArgument, ByVal Value As Point)
    Private Delegate Sub SizeAccess(ByVal PA As SizeArgument, ByVal Value As Size)
    ''' <summary>
    ''' Gets or sets a value indicating if<br/>
    ''' Animation,when reach a limit value, continue,even value <br/>
    ''' can change with another value (For example if the value is not good, for integer types, PlayAnimationWithAnyValue must be false).
    ''' </summary>
    ''' <value>true if Animation moving to ToValue,otherwise false</value>
    Public Property PlayAnimationWithAnyValue() As Boolean = False
    ''' <summary>
    ''' Access to Value of MemberName in ParentClass 
    ''' </summary>
    ''' <typeparam name="T">Member Type</typeparam>
    ''' <param name="PA">PA has content for access Member.Value and has ToValue of Animation and Duration of Animation </param>
    ''' <param name="Value">The Value for setting</param>
    Friend Shared Sub AccessValue(Of T)(ByVal PA As AnimationArgument(Of T), _
                                        ByVal Value As T)
        ' AndAlso matters here. InvokeRequired is late-bound on Object, so it is only
        ' evaluated once the target is known to be a Control. When called off the UI thread,
        ' this marshals a call back to itself through Invoke and blocks until the UI thread
        ' has written the value.
        If TypeOf PA.Member.ParentClass Is Control AndAlso CBool(PA.Member.ParentClass.InvokeRequired) Then
            DirectCast(PA.Member.ParentClass, _
                       Control).Invoke(New AccessValueDelegate(Of T)(AddressOf AccessValue(Of T)), PA, _
                                       Value)
        Else
            Try
                CallByName(PA.Member.ParentClass, PA.Member.MemberName, CallType.Set, Value)
            Catch ex As ArgumentException
                ' Only this one ArgumentException message is swallowed and retried. The match
                ' is on the exact message text, so any other text, including a translated one,
                ' is rethrown.
                If Not ex.Message = "Destination array was not long enough. Check destIndex and length, and the array's lower bounds." Then
                    Throw ex
                End If

                ' Retries the same write with the same arguments. There is no retry count, so
                ' this repeats until the set succeeds or throws something else.
                AccessValue(PA, Value)
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Integer member changes animation
    ''' </summary>
    ''' <param name="ParentClass">
    ''' Class which has Member
    ''' </param>
    ''' <param name="MemberName">Member will change (Type is Integer)</param>
    ''' <param name="ToValue">Member will change value to it</param>
    ''' <param name="Duration">Duration of the animation in milliseconds</param>
    ''' <param name="EachTimeChange">Member will change value with this much of member range</param>
    Public Sub IntegerAnimation(ByVal ParentClass As Object, _
                           ByVal MemberName As String, _
                                   ByVal ToValue As Integer, _
                                   ByVal Duration As Integer, _
                           Optional ByVal EachTimeChange As Integer = 1)

        Dim ChangeStep As Integer, EachSleep As Integer, _
            GoMore As Boolean, Remaining As Integer, Elapsed As Integer
        Dim Argument As AnimationArgument(Of Integer)

        Dim Value As New StringMember(Of Integer)
        Value.MemberName = MemberName
        Value.ParentClass = ParentClass

        ' Even when nothing has to move, the caller is still held for Duration + 1
        ' one-millisecond sleeps. Messages are pumped meanwhile, so the call always takes
        ' about the same time.
        If Value.Value = ToValue OrElse Value.Value - ToValue = 0 Then
            For i As Integer = 0 To Duration
                Threading.Thread.Sleep(1)
                Application.DoEvents()
            Next
            Return
        End If

        ChangeStep = If(Value.Value < ToValue, EachTimeChange, EachTimeChange * -1)

        If Value.Value - ToValue = 0 Then Return

        ' Sleep per step is Duration divided by the number of steps. Integer assignment rounds
        ' the Double result. Example: 0 to 100 in 1000 ms with EachTimeChange 1 gives 10 ms;
        ' with EachTimeChange 3, 100 / 3 = 33.3 steps, so 30 ms each.
        EachSleep = Duration / ((If(Value.Value < ToValue, ToValue - Value.Value, Value.Value - ToValue) / EachTimeChange))
        ' Thread.Sleep throws on negative values other than -1, so a negative result from a
        ' negative EachTimeChange is clamped to 0.
        If EachSleep < 0 Then EachSleep = 0

        Argument = New AnimationArgument(Of Integer)
        Argument.Member = New StringMember(Of Integer)
        Argument.Member.MemberName = MemberName
        Argument.Member.ParentClass = ParentClass
        Argument.Duration = Duration
        Argument.ToValue = ToValue


        For i As Integer = Value.Value + ChangeStep To ToValue + ChangeStep Step ChangeStep

            ' Both branches reduce to ToValue - Value.Value, the signed distance left.
            ' Example: 9 toward 10 gives 1, and 9 toward 0 gives -9.
            Remaining = If(Value.Value < ToValue, If(Value.Value < ToValue, _
                                                   ToValue - Value.Value, _
                                                   Value.Value - ToValue), _
                         If(Value.Value < ToValue, _
                            ToValue - Value.Value, _
                            Value.Value - ToValue) * -1)

            If ChangeStep < 0 Then
                GoMore = Remaining > ChangeStep
            Else
                GoMore = Remaining < ChangeStep
            End If


            ' Snaps to ToValue when less than one step remains and the next step would not
            ' land on it exactly. Example: 0 to 10 with EachTimeChange 3 writes 3, 6, 9, then
            ' 10 here, on the loop's one step past ToValue (12), which is never written.
            If Not i + ChangeStep = ToValue Then
                If GoMore Then
                    Value.Value = ToValue
                    Return
                End If
            End If

            ' If the member no longer holds the value written last (i - ChangeStep), something
            ' else changed it. The animation then restarts from the new value with the time
            ' left. Elapsed adds up planned sleeps, not measured time. Setting
            ' PlayAnimationWithAnyValue to True turns this check off.
            If (Not PlayAnimationWithAnyValue) AndAlso _
                Not CallByName(ParentClass, MemberName, CallType.Get) = i - ChangeStep Then

                Call IntegerAnimation(ParentClass, MemberName, ToValue, Duration - Elapsed, EachTimeChange)
                Return
            End If


            ' The write goes through AccessValue so that a Control target is updated on its UI
            ' thread.
            AccessValue(Argument, i)

            ' This method blocks its thread, so pumping messages keeps a UI-thread caller
            ' responsive between steps.
            Application.DoEvents()
            Elapsed += EachSleep

            Threading.Thread.Sleep(EachSleep)
        Next

    End Sub
    ''' <summary>
    ''' Integer member changes animation by timer
    ''' </summary>
    ''' <param name="ParentClass">Class which has Member</param>
    ''' <param name="MemberName">Member will change (Type is Integer)</param>
    ''' <param name="ToValue">Member will change value to it</param>
    ''' <param name="Duration">Duration of the animation in milliseconds</param>
    ''' <param name="EachTimeChange">Member will change value with this much of member range</param>
    ''' <param name="ReturnTimer">Timer to reuse, or Nothing to create a new one</param>
    ''' <returns>Timer which processes the member's value.</returns>
    Public Function BackgroundIntegerAnimation(ByVal ParentClass As Object, _
                                               ByVal MemberName As String, _
                                               ByVal ToValue As Integer, _
                                               ByVal Duration As Integer, _
                                               Optional ByVal EachTimeChange As Integer = 1, _
                                               Optional ByVal ReturnTimer As Timer = Nothing) As Timer


        Dim ChangeStep As Integer
        Dim Argument As AnimationArgument(Of Integer)
        Dim Value As New StringMember(Of Integer)
        Value.MemberName = MemberName
        Value.ParentClass = ParentClass
        Dim EachSleep As Integer, GoMore As Boolean, _
        Remaining As Integer, i As Integer, Elapsed As Integer
        Dim t As Timer

        ' Already at the target: returns a new timer that is never enabled and has no handler,
        ' so callers never get Nothing.
        If Value.Value = ToValue Then Return New Timer

        Argument = New AnimationArgument(Of Integer)

        EachSleep = Duration / ((If(Value.Value < ToValue, ToValue - Value.Value, Value.Value - ToValue) / EachTimeChange))
        ' A timer interval of zero or less is not accepted, so the shortest tick is 1 ms.
        If EachSleep <= 0 Then EachSleep = 1

        ChangeStep = If(Value.Value < ToValue, EachTimeChange, EachTimeChange * -1)

        Argument.Member = Value
        Argument.Duration = Duration
        Argument.ToValue = ToValue

        If ReturnTimer Is Nothing Then
            t = New Timer
        Else
            t = ReturnTimer
        End If

        i = Value.Value + ChangeStep
        t.Enabled = True
        t.Interval = EachSleep

        ' The lambda captures i, Elapsed, Remaining and GoMore. Every call, including each
        ' restart, keeps its own progress in its own closure.
        Dim OnTick As EventHandler = Sub(sender As Object, e As EventArgs)

                               Remaining = If(Value.Value < ToValue, If(Value.Value < ToValue, _
                                                                      ToValue - Value.Value, _
                                                                      Value.Value - ToValue), _
                                            If(Value.Value < ToValue, _
                                               ToValue - Value.Value, _
                                               Value.Value - ToValue) * -1)

                               If ChangeStep < 0 Then
                                   GoMore = Remaining > ChangeStep
                               Else
                                   GoMore = Remaining < ChangeStep
                               End If


                               ' Less than one step remains, so the timer is disposed and the
                               ' member jumps to ToValue.
                               If Not i + ChangeStep = ToValue Then
                                   If GoMore Then
                                       t.Dispose()
                                       Value.Value = ToValue
                                       Return
                                   End If
                               End If

                               If i = ToValue Then
                                   t.Dispose()
                                   Value.Value = ToValue

                                   Return
                               End If


                               ' Same outside-change check as IntegerAnimation. This timer is
                               ' disposed, this handler is detached from it, and a new run
                               ' starts on it from the current value with Duration - Elapsed left.
                               If Not PlayAnimationWithAnyValue AndAlso _
                                   Not CallByName(ParentClass, MemberName, CallType.Get) = i - ChangeStep Then
                                   t.Dispose()
                                   RemoveHandler t.Tick, OnTick
                                   BackgroundIntegerAnimation(ParentClass, MemberName, ToValue, Duration - Elapsed, EachTimeChange,
                                                              t)
                                   Return
                               End If

                               Value.Value = i
                               Elapsed += EachSleep
                               i += ChangeStep


                           End Sub
        AddHandler t.Tick, OnTick

        Return t
    End Function


    ''' <summary>
    ''' Decimal point member changes animation.
    ''' </summary>
    ''' <param name="ParentClass">Class which has Member</param>
    ''' <param name="MemberName">Member will change</param>
    ''' <param name="ToValue">Member will change value to it</param>
    ''' <param name="Duration">Duration of the animation in milliseconds</param>
    ''' <param name="EachStep">Member will change each time this much</param>
    ''' <param name="CheckPlayingAttention">
    ''' Because of Double precision, the current value of the member is compared with the expected one 
    ''' as strings made by FormatNumber with this number of decimal digits.<br/>
    ''' for example FormatNumber(0.9555555) has the default number of decimal digits, but with FormatNumber(0.95,1) 
    ''' the string equality is checked easier. <br/>
    ''' WARNING:If CheckPlayingAttention biger than decimal point number of EachStep the animation can be not working.
    ''' </param>
    Public Sub DoubleAnimation(ByVal ParentClass As Object, _
                                        ByVal MemberName As String, _
                                        ByVal ToValue As Double, _
                                        ByVal Duration As Integer, _
                               Optional ByVal EachStep As Double = 0.001, _
                               Optional ByVal CheckPlayingAttention As Integer = 4)
        Dim ChangeStep As Double
        Dim Scale As Integer
        Dim Argument As AnimationArgument(Of Double)
        Dim Value As Double
        Dim EachSleep As Double
        Dim Slept As Double
        Try
            ' The Try only turns late-binding errors into messages that name the expected type
            ' or the class and member. The value read here is read again below.
            Value = CallByName(ParentClass, MemberName, CallType.Get)
        Catch ex As InvalidCastException
            Throw New InvalidCastException("The type of member (It got from MemberName) must be a " & " Double.")
        Catch ex As MissingMemberException
            Throw New MissingMemberException(ParentClass.GetType.Name, MemberName)
        End Try

        If CallByName(ParentClass, MemberName, CallType.Get) = ToValue Then
            For i As Integer = 0 To Duration
                Threading.Thread.Sleep(1)
                Application.DoEvents()
            Next
            Return
        End If

        Value = CallByName(ParentClass, MemberName, CallType.Get)
        ' Scale is 10 raised to the count of characters after the last "." in Str(EachStep).
        ' Str always uses "." whatever the culture. Example: Str(0.001) is " .001", three
        ' digits, so Scale = 1000.
        Scale = 10 ^ Str(EachStep).Substring(Str(EachStep).LastIndexOf(".") + 1).Length()

        If Value - ToValue = 0 Then Return
        ' The distance is measured in units of the last decimal digit of EachStep, and each
        ' step covers EachStep * Scale of them. Example: 0 to 1 in 1000 ms with EachStep
        ' 0.005 gives 1000 / (1 * 1000) * 5 = 5 ms.
        EachSleep = Duration / If(Value < ToValue, (ToValue - Value) * Scale, (Value - ToValue) * Scale) * (EachStep * Scale)
        ChangeStep = If(Value < ToValue, EachStep, (-EachStep))

        Argument = New AnimationArgument(Of Double)
        Argument.Member = New StringMember(Of Double)
        Argument.Member.MemberName = MemberName
        Argument.Member.ParentClass = ParentClass
        Argument.Duration = Duration
        Argument.ToValue = ToValue

        For i As Double = Value + ChangeStep To ToValue Step ChangeStep

            ' Double values may not round-trip through the member exactly, so the comparison
            ' uses strings with CheckPlayingAttention decimals. Example: at 4 digits,
            ' 0.95000001 and 0.95 both format as the same text.
            If (Not PlayAnimationWithAnyValue) AndAlso _
               FormatNumber(CallByName(ParentClass, MemberName, CallType.Get), CheckPlayingAttention) _
               <> _
                FormatNumber(i - ChangeStep, CheckPlayingAttention) Then
                ' CInt rounds the remaining time to whole milliseconds for the restart.
                Call DoubleAnimation(ParentClass, MemberName, ToValue, CInt(Duration - Slept), EachStep, CheckPlayingAttention)
                Return
            End If

            AccessValue(Argument, i)
            Application.DoEvents()
            Slept += EachSleep
            ' CInt rounds each sleep on its own, while Slept adds up the unrounded EachSleep
            ' used for a restart.
            Threading.Thread.Sleep(CInt(EachSleep))
        Next
        AccessValue(Argument, ToValue)
    End Sub

    ''' <summary>
    ''' Give a change color animation.
    ''' </summary>
    ''' <param name="ParentClass">Class which has Member</param>
    ''' <param name="MemberName">Member will change</param>
    ''' <param name="ToValue">Member will change value to it</param>
    ''' <param name="Duration">Duration of the animation in milliseconds</param>
    ''' <param name="EachTimeChange">Member will change each time this much of member range</param>
    Public Sub ColorAnimation(ByVal ParentClass As Object, _
                                ByVal MemberName As String, _
                                ByVal ToValue As Color, _
                                ByVal Duration As Integer, _
                               Optional ByVal EachTimeChange As Integer = 1)
        Dim ChangeColor As ChangingColor
        Dim AlphaThread As Threading.Thread
        Dim BlueThread As Threading.Thread
        Dim GreenThread As Threading.Thread
        Dim RedThread As Threading.Thread
        Dim Argument As ColorArgument
        Dim Value As Color


        Try
            Value = CallByName(ParentClass, MemberName, CallType.Get)
        Catch ex As InvalidCastException
            Throw New InvalidCastException("The type of member (It got from MemberName) must be a " & " Color.")
        Catch ex As MissingMemberException
            Throw New MissingMemberException(ParentClass.GetType.Name, MemberName)
        End Try

        ' Color equality also compares named-color identity, not only ARGB. A named color and
        ' the same ARGB value built another way are not equal, so the animation still runs.
        ' Unlike the other methods, an equal color returns at once without waiting.
        If CType(CallByName(ParentClass, MemberName, CallType.Get), Color) = ToValue Then
            Return
        End If


        ' All four channel threads share this one ChangingColor and reach it by the member
        ' names "A", "R", "G" and "B".
        ChangeColor = New ChangingColor
        ChangeColor.ParentClass = ParentClass
        ChangeColor.MemberName = MemberName

        Argument = New ColorArgument
        Argument.Member = ChangeColor
        Argument.Duration = Duration
        Argument.ToValue = ToValue
        Argument.EachTimeChange = EachTimeChange

        ' Each channel runs a blocking IntegerAnimation on its own thread, so all four move at
        ' once and each finishes in about Duration.
        AlphaThread = New Threading.Thread(AddressOf Alpha)
        AlphaThread.Start(Argument)

        RedThread = New Threading.Thread(AddressOf Red)
        RedThread.Start(Argument)

        GreenThread = New Threading.Thread(AddressOf Green)
        GreenThread.Start(Argument)

        BlueThread = New Threading.Thread(AddressOf Blue)
        BlueThread.Start(Argument)

        ' The caller is held for about Duration with messages pumped. The channel threads are
        ' not joined, so a channel can still be running after this returns.
        For i As Integer = 0 To Duration
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Next


    End Sub

    ''' <summary>
    ''' Give a change color animation by timer
    ''' </summary>
    ''' <param name="ParentClass">Class which has Member</param>
    ''' <param name="MemberName">Member will change</param>
    ''' <param name="ToValue">Member will change value to it</param>
    ''' <param name="Duration">Duration of the animation in milliseconds</param>
    ''' <param name="EachTimeChange">Member will change each time this much of member range</param>
    Public Function BackgroundColorAnimation(ByVal ParentClass As Object, _
                                ByVal MemberName As String, _
                                ByVal ToValue As Color, _
                                ByVal Duration As Integer, _
                               Optional ByVal EachTimeChange As Integer = 1) As List(Of Timer)
        Dim ChangeColor As New ChangingColor With {.ParentClass = ParentClass, .MemberName = MemberName}
        Dim ListOfTimers As New List(Of Timer)

        ' One timer per channel, in the order A, B, G, R. A channel already at its target
        ' yields a timer that is never enabled. The list lets the caller stop or dispose every
        ' channel.
        ListOfTimers.Add(Me.BackgroundIntegerAnimation(ChangeColor, "A", _
                                ToValue.A, _
                                Duration, _
                               EachTimeChange))
        ListOfTimers.Add(Me.BackgroundIntegerAnimation(ChangeColor, "B", _
                                ToValue.B, _
                                Duration, _
                               EachTimeChange))
        ListOfTimers.Add(Me.BackgroundIntegerAnimation(ChangeColor, "G", _
                                ToValue.G, _
                                Duration, _
                               EachTimeChange))
        ListOfTimers.Add(Me.BackgroundIntegerAnimation(ChangeColor, "R", _
                                ToValue.R, _
                                Duration, _
                               EachTimeChange))

        Return ListOfTimers

    End Function

    Private Sub ColorA(ByVal Argument As ColorArgument)
        Me.ColorAnimation(Argument.Member.ParentClass, _
                 Argument.Member.MemberName, _
                         Argument.ToValue, _
                         Argument.Duration)

    End Sub

    ''' <summary>
    ''' Thread start passes its argument as Object, hence the implicit cast back to
    ''' ColorArgument.
    ''' </summary>
    Private Sub Blue(ByVal e As Object)
        Dim Argument As ColorArgument = e
        Me.IntegerAnimation(Argument.Member, "B", Argument.ToValue.B, Argument.Duration, Argument.EachTimeChange)
    End Sub
    Private Sub Green(ByVal e As Object)
        Dim Argument As ColorArgument = e
        Me.IntegerAnimation(Argument.Member, "G", Argument.ToValue.G, Argument.Duration, Argument.EachTimeChange)
    End Sub
    Private Sub Red(ByVal e As Object)
        Dim Argument As ColorArgument = e
        Me.IntegerAnimation(Argument.Member, "R", Argument.ToValue.R, Argument.Duration, Argument.EachTimeChange)
    End Sub
    Private Sub Alpha(ByVal e As Object)
        Dim Argument As ColorArgument = e
        Me.IntegerAnimation(Argument.Member, "A", Argument.ToValue.A, Argument.Duration, Argument.EachTimeChange)
    End Sub


    Private Sub PointAnimation(ByVal ParentClass As Object, _
                                        ByVal MemberName As String, _
                               ByVal ToValue As Point, _
                               ByVal Duration As Integer)
        Dim YThread As Threading.Thread
        Dim PA As PointArgument
        Dim Value As Point

        Try
            Value = CallByName(ParentClass, MemberName, CallType.Get)
        Catch ex As InvalidCastException
            Throw New InvalidCastException("The type of member (It got from MemberName) must be a " & " Point.")
        Catch ex As MissingMemberException
            Throw New MissingMemberException(ParentClass.GetType.Name, MemberName)
        End Try

        If CType(CallByName(ParentClass, MemberName, CallType.Get), Point) = ToValue Then
            For i As Integer = 0 To Duration
                Threading.Thread.Sleep(1)
                Application.DoEvents()
            Next
            Return
        End If


        ' Y runs on a new thread while X runs on the calling thread, so this method returns
        ' once the X axis is done.
        YThread = New Threading.Thread(AddressOf Y)
        PA = New PointArgument
        PA.Member = New StringMember(Of Point)
        PA.Member.MemberName = MemberName
        PA.Member.ParentClass = ParentClass
        PA.Duration = Duration
        PA.ToValue = ToValue
        YThread.Start(PA)
        X(PA)
    End Sub

    ''' <summary>
    ''' Give a value to member that specify in PA, and ParentClass of PA is a Point Type.
    ''' </summary>
    ''' <param name="PA">PA specifying member in </param>
    Private Sub X(ByVal PA As PointArgument)

        ' Point is a structure, so Po is a copy of the member's value. It is passed ByRef to
        ' XPointAnimation as that method's own record of the last X written.
        Dim Po As Point = CallByName(PA.Member.ParentClass, PA.Member.MemberName, CallType.Get)
        Me.XPointAnimation(Po, _
                      PA.ToValue.X, _
                      PA.Duration, PA)
    End Sub
    ''' <summary>
    ''' X of Point (For more information about Animation) 
    ''' </summary>
    Private Sub XPointAnimation(ByRef ParentClass As Point, _
                                     ByVal ToValue As Integer, _
                                     ByVal Duration As Integer, ByVal PA As PointArgument)


        Dim EachSleep As Integer, _
            Value As Integer, Elapsed As Integer

        Try
            Value = ParentClass.X
        Catch ex As InvalidCastException
            Throw New InvalidCastException("The type of member (It got from MemberName) must be a " & " Integer.")
        Catch ex As MissingMemberException
            Throw New MissingMemberException(ParentClass.GetType.Name, "X")
        End Try

        If ParentClass.X = ToValue Then
            For i As Integer = 0 To Duration
                Threading.Thread.Sleep(1)
                Application.DoEvents()
            Next
            Return
        End If

        Value = ParentClass.X
        ' Always one unit per step, so the sleep is Duration divided by the distance. Example:
        ' 0 to 200 in 1000 ms gives 5 ms.
        EachSleep = Duration / If(Value < ToValue, ToValue - Value, Value - ToValue)
        If EachSleep < 0 Then EachSleep = 0


        ' The step is +1 or -1 depending on direction, and ToValue is always reached because
        ' every integer is visited.
        For i As Integer = Value + If(Value < ToValue, 1, -1) To ToValue Step If(Value < ToValue, 1, -1)
            If (Not PlayAnimationWithAnyValue) Then
                If Not ParentClass.X = i - If(Value < ToValue, 1, -1) Then
                    Call XPointAnimation(ParentClass, _
                         ToValue, _
                         Duration - Elapsed, PA)
                    Return
                End If
            End If

            ParentClass.X = i
            ' Y is read back from the member at each step, so the Y thread's latest value is
            ' kept when the combined point is written.
            Me.AccessControl(PA, New Point(i, CallByName(PA.Member.ParentClass, PA.Member.MemberName, CallType.Get).Y))
            Application.DoEvents()
            Elapsed += EachSleep
            Threading.Thread.Sleep(EachSleep)
        Next

    End Sub

    ''' <summary>
    ''' Give a value to member that specify in PA, and ParentClass of PA is a Point Type.
    ''' </summary>
    ''' <param name="PA">PA specifying member in </param>
    Private Sub Y(ByVal PA As PointArgument)

        Dim Po As Point = CallByName(PA.Member.ParentClass, PA.Member.MemberName, CallType.Get)
        Me.YPointAnimation(Po, _
                      PA.ToValue.Y, _
                      PA.Duration, PA)

    End Sub
    ''' <summary>
    ''' Y of Point (For more detail about animation see it doc.)
    ''' </summary>
    Private Sub YPointAnimation(ByRef ParentClass As Point, _
                                     ByVal ToValue As Integer, _
                                     ByVal Duration As Integer, ByVal PA As PointArgument)


        Dim EachSleep As Integer, _
            Value As Integer, Elapsed As Integer

        Try
            Value = ParentClass.Y
        Catch ex As InvalidCastException
            Throw New InvalidCastException("The type of member (It got from MemberName) must be a " & " Integer.")
        Catch ex As MissingMemberException
            Throw New MissingMemberException(ParentClass.GetType.Name, "Y")
        End Try

        If ParentClass.Y = ToValue Then
            For i As Integer = 0 To Duration
                Threading.Thread.Sleep(1)
                Application.DoEvents()
            Next
            Return
        End If


        Value = ParentClass.Y
        EachSleep = Duration / If(Value < ToValue, ToValue - Value, Value - ToValue)
        If EachSleep < 0 Then EachSleep = 0

        For i As Integer = Value + If(Value < ToValue, 1, -1) To ToValue Step If(Value < ToValue, 1, -1)
            If (Not PlayAnimationWithAnyValue) Then
                If Not ParentClass.Y = i - If(Value < ToValue, 1, -1) Then
                    Call YPointAnimation(ParentClass, _
                    ToValue, _
                    Duration - Elapsed, PA)
                    Return
                End If
            End If

            ParentClass.Y = i
            ' X is read back from the member at each step, so the X thread's latest value is
            ' kept when the combined point is written.
            Me.AccessControl(PA, New Point(CallByName(PA.Member.ParentClass, PA.Member.MemberName, CallType.Get).x, i))
            Application.DoEvents()
            Elapsed += EachSleep
            Threading.Thread.Sleep(EachSleep)
        Next
    End Sub

    ''' <summary>
    ''' Same UI-thread marshalling as AccessValue, without the retry on ArgumentException.
    ''' </summary>
    Private Sub AccessControl(ByVal PA As PointArgument, ByVal Value As Point)
        If TypeOf PA.Member.ParentClass Is Control AndAlso CBool(PA.Member.ParentClass.InvokeRequired) Then
            DirectCast(PA.Member.ParentClass, _
                       Control).Invoke(New PointAccess(AddressOf AccessControl), PA, _
                                       Value)
        Else
            CallByName(PA.Member.ParentClass, PA.Member.MemberName, CallType.Set, Value)
        End If
    End Sub
    Public Sub SizeAnimation(ByVal ParentClass As Object, _
                                        ByVal MemberName As String, _
                                         ByVal ToValue As Size, _
                                         ByVal Duration As Integer)
        Dim XThread As Threading.Thread
        Dim YThread As Threading.Thread
        Dim PA As SizeArgument
        Dim Si As Size
        Try
            Si = CallByName(ParentClass, MemberName, CallType.Get)
        Catch ex As InvalidCastException
            Throw New InvalidCastException("The type of member (It got from MemberName) must be a " & " Size.")
        Catch ex As MissingMemberException
            Throw New MissingMemberException(ParentClass.GetType.Name, MemberName)
        End Try
        ' Returns at once when sizes are equal, without waiting for Duration.
        If CType(CallByName(ParentClass, MemberName, CallType.Get), Size) = ToValue Then
            Return
        End If
        ' Width and Height each run a blocking IntegerAnimation on the shared SizeMember on
        ' their own thread, then the caller waits about Duration.
        YThread = New Threading.Thread(AddressOf Height)
        PA = New SizeArgument
        PA.Member = New SizeMember
        PA.Member.MemberName = MemberName
        PA.Member.ParentClass = ParentClass
        PA.Duration = Duration
        PA.ToValue = ToValue
        YThread.Start(PA)
        XThread = New Threading.Thread(AddressOf Width)
        XThread.Start(PA)

        For i As Integer = 0 To Duration
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Next

    End Sub
    Private Sub Width(ByVal PA As SizeArgument)
        Me.IntegerAnimation(PA.Member, "Width", PA.ToValue.Width, PA.Duration)
    End Sub
    Private Sub XSizeAnimation(ByVal Member As SizeMember, _
                                     ByVal ToValue As Integer, _
                                     ByVal Duration As Integer, ByVal PA As SizeArgument)

        Dim EachSleep As Integer, _
            Value As Integer, Elapsed As Integer


        Try
            Value = Member.Value.Width
        Catch ex As InvalidCastException
            Throw New InvalidCastException("The type of member (It got from MemberName) must be a " & " Integer.")
        Catch ex As MissingMemberException
            Throw New MissingMemberException(Member.Value.GetType.Name, "Width")
        End Try


        If Member.Value.Width = ToValue Then
            Return
        End If

        Value = Member.Value.Width
        EachSleep = Duration / If(Value < ToValue, ToValue - Value, Value - ToValue)
        If EachSleep < 0 Then EachSleep = 0


        For i As Integer = Value + If(Value < ToValue, 1, -1) To ToValue Step If(Value < ToValue, 1, -1)

            If (Not PlayAnimationWithAnyValue) Then
                If Not Member.Value.Width = i - If(Value < ToValue, 1, -1) Then
                    Call XSizeAnimation(Member, _
                     ToValue, _
                     Duration - Elapsed, PA)
                    Return
                End If
            End If

            ' The current Height is kept while Width is written, so the other axis is not
            ' reset.
            Me.AccessSize(PA, New Size(i, Member.Value.Height))
            Application.DoEvents()
            Elapsed += EachSleep
            Threading.Thread.Sleep(EachSleep)

        Next

    End Sub

    Private Sub Height(ByVal PA As SizeArgument)
        Me.IntegerAnimation(PA.Member, "Height", PA.ToValue.Height, PA.Duration)

    End Sub
    Private Sub YSizeAnimation(ByRef Member As SizeMember, _
                                     ByVal ToValue As Integer, _
                                     ByVal Duration As Integer, ByVal PA As SizeArgument)
        Dim EachSleep As Integer, _
                           Value As Integer, Elapsed As Integer


        Try
            Value = Member.Value.Height
        Catch ex As InvalidCastException
            Throw New InvalidCastException("The type of member (It got from MemberName) must be a " & " Integer.")
        Catch ex As MissingMemberException
            Throw New MissingMemberException(Member.Value.GetType.Name, "Height")
        End Try


        If Member.Value.Height = ToValue Then
            Return
        End If

        Value = Member.Value.Height
        EachSleep = Duration / If(Value < ToValue, ToValue - Value, Value - ToValue)
        If EachSleep < 0 Then EachSleep = 0


        For i As Integer = Value + If(Value < ToValue, 1, -1) To ToValue Step If(Value < ToValue, 1, -1)

            If (Not PlayAnimationWithAnyValue) Then
                If Not Member.Value.Height = i - If(Value < ToValue, 1, -1) Then
                    Call YSizeAnimation(Member, _
                     ToValue, _
                     Duration - Elapsed, PA)
                    Return
                End If
            End If

            ' The current Width is kept while Height is written, so the other axis is not
            ' reset.
            Me.AccessSize(PA, New Size(Member.Value.Width, i))
            Application.DoEvents()
            Elapsed += EachSleep
            Threading.Thread.Sleep(EachSleep)

        Next
    End Sub

    ''' <summary>
    ''' When the target Control needs it, this marshals itself to the UI thread before writing
    ''' through the SizeMember.
    ''' </summary>
    Private Sub AccessSize(ByVal PA As SizeArgument, ByVal Value As Size)
        If TypeOf PA.Member.ParentClass Is Control AndAlso CBool(PA.Member.ParentClass.InvokeRequired) Then
            DirectCast(PA.Member.ParentClass, _
                       Control).Invoke(New SizeAccess(AddressOf AccessSize), PA, _
                                       Value)
        Else
            PA.Member.Value = Value
        End If
    End Sub

End Class
