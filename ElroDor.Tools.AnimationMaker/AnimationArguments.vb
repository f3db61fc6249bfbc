''' <summary>
''' Colour animation targets a ChangingColor instead of a StringMember, so single channels of the
''' colour can be written.
''' </summary>
Class ColorArgument
    ''' <summary>
    ''' A value that the member will reach in the end.
    ''' </summary>
    ''' <remarks></remarks>
    Property ToValue As Drawing.Color
    ''' <summary>
    ''' The member that will be changed animatedly.
    ''' </summary>
    ''' <remarks></remarks>
    Property Member As ChangingColor
    ''' <summary>
    ''' The duration of the animation in milliseconds.
    ''' </summary>
    ''' <remarks></remarks>
    Property Duration As Integer
    Property EachTimeChange As Integer
End Class

Class PointArgument
    Inherits AnimationArgument(Of Drawing.Point)
End Class

''' <summary>
''' Member is a SizeMember so Width or Height can be changed on its own.
''' </summary>
Class SizeArgument
    ''' <summary>
    ''' A value that the member will reach in the end.
    ''' </summary>
    ''' <remarks></remarks>
    Property ToValue As Drawing.Size
    ''' <summary>
    ''' The duration of the animation in milliseconds.
    ''' </summary>
    ''' <remarks></remarks>
    Property Duration As Integer
    ''' <summary>
    ''' The member that will be changed animatedly.
    ''' </summary>
    ''' <remarks></remarks>
    Property Member As SizeMember
End Class

Class AnimationArgument(Of T)
    ''' <summary>
    ''' A value that the member will reach in the end.
    ''' </summary>
    ''' <remarks></remarks>
    Property ToValue As T
    ''' <summary>
    ''' The duration of the animation in milliseconds.
    ''' </summary>
    ''' <remarks></remarks>
    Property Duration As Integer
    ''' <summary>
    ''' The member that will be changed animatedly.
    ''' </summary>
    ''' <remarks></remarks>
    Property Member As StringMember(Of T)
End Class

''' <summary>
''' Reads and writes a Color member by name on ParentClass; nothing is cached, so every channel
''' access reads the member again.
''' </summary>
Class ChangingColor
    Public ParentClass As Object
    Public MemberName As String

    ReadOnly Property Color As Drawing.Color
        Get
            Dim ColorObj = CallByName(ParentClass, MemberName, CallType.Get)
            ' A member that returns Nothing gives the default Color instead of a cast error.
            If IsNothing(ColorObj) Then Return Nothing
            Return CType(ColorObj, Drawing.Color)
        End Get
    End Property

    Property A As Integer
        Get
            Return Color.A
        End Get
        Set(value As Integer)
            ' Keeps R, G and B and replaces only alpha: setting A to 128 on (255, 10, 20, 30)
            ' gives (128, 10, 20, 30). Values outside 0 to 255 make FromArgb throw an
            ' ArgumentException.
            CallByName(ParentClass, MemberName, CallType.Set, Drawing.Color.FromArgb(value, Color))
        End Set
    End Property

    Property R As Integer
        Get
            Return Color.R
        End Get
        Set(value As Integer)
            ' The With block reads Color once, so the kept channels all come from the same read.
            With Color
                CallByName(ParentClass, MemberName, CallType.Set, Drawing.Color.FromArgb(.A, value, .G, .B))
            End With
        End Set
    End Property

    Property G As Integer
        Get
            Return Color.G
        End Get
        Set(value As Integer)
            With Color
                CallByName(ParentClass, MemberName, CallType.Set, Drawing.Color.FromArgb(.A, .R, value, .B))
            End With
        End Set
    End Property

    Property B As Integer
        Get
            Return Color.B
        End Get
        Set(value As Integer)
            With Color
                CallByName(ParentClass, MemberName, CallType.Set, Drawing.Color.FromArgb(.A, .R, .G, value))
            End With
        End Set
    End Property
End Class
