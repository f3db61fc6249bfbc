''' <summary>
''' Handles a member of a class by names.
''' </summary>
''' <remarks></remarks>
Public Class StringMember
    Inherits StringMember(Of Object)
End Class

''' <summary>
''' Width and Height read and write one side of a Size member; each setter builds a new Size and
''' keeps the other side from the current value.
''' </summary>
Class SizeMember
    Inherits StringMember(Of Drawing.Size)

    Property Width As Integer
        Get
            Return Value.Width
        End Get
        Set(value As Integer)
            ' For a member at 40x30, setting Width to 100 writes 100x30 through Value.
            Me.Value = New Drawing.Size(value, Me.Height)
        End Set
    End Property

    Property Height As Integer
        Get
            Return Me.Value.Height
        End Get
        Set(value As Integer)
            Me.Value = New Drawing.Size(Me.Width, value)
        End Set
    End Property
End Class

''' <summary>
''' Handles a member of a class by names.
''' </summary>
''' <remarks></remarks>
Public Class StringMember(Of T)

#Region "Constructors"
#End Region

#Region "Properties"
    Property ParentClass As Object
    Property MemberName As String
    ''' <summary>
    ''' The default value of the member.
    ''' </summary>
    ''' <remarks></remarks>
    Property Value As T
        Get
            Return GetValue()
        End Get
        Set(ByVal value As T)
            ' The read makes a missing member or wrong type fail before any animation is built.
            GetValue() 'HAce referencia a la exepcion de que el miembro no exista.
            Try
                ' Animation.AccessValue gets the target value and a new StringMember for the same
                ' parent and member name.
                Dim Anim As New AnimationArgument(Of T) With {.Member = New StringMember(Of T) With {.MemberName = MemberName, .ParentClass = Me.ParentClass}}
                Animation.AccessValue(Anim, value)
            Catch ex As ArgumentException
                ' Only this exact ArgumentException message leads to a direct assignment; any
                ' other one is rethrown.
                If ex.Message <> "Destination array was not long enough. Check destIndex and length, and the array's lower bounds." Then
                    Throw ex
                End If
                SetMyValue(value)
            End Try
        End Set
    End Property

    Private Sub SetMyValue(ByVal SetValue As T)
        Value = SetValue
    End Sub

    Private Function GetValue() As T
        Try
            ' CallByName finds the member by name at run time, so a type mismatch shows up in this
            ' cast.
            Return CType(CallByName(ParentClass, MemberName, CallType.Get), T)
        Catch ex As InvalidCastException
            ' The new exception names the type T that the member must have.
            Throw New InvalidCastException("The type of member (It got from MemberName) must be a " & GetType(T).Name & ".")
        Catch ex As MissingMemberException
            Throw New MissingMemberException(ParentClass.GetType.Name, MemberName)
        End Try
    End Function
#End Region

#Region "Methods"
#End Region
End Class
