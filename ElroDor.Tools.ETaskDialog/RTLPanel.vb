''' <summary>
''' A Panel that, when RightToLeft is Yes, adds the mirrored-layout and no-inherit-layout extended
''' styles as its handle is created, so the panel mirrors but its child windows do not inherit the
''' mirroring.
''' </summary>
Public Class RTLPanel : Inherits Panel

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            If Me.RightToLeft = RightToLeft.Yes Then
                CP.ExStyle = CP.ExStyle Or WS_EX_LAYOUTRTL Or WS_EX_NOINHERITLAYOUT
            End If
            Return cp
        End Get
    End Property

    Private Const WS_EX_LAYOUTRTL As Integer = 4194304
    Private Const WS_EX_NOINHERITLAYOUT As Integer = 1048576

End Class
