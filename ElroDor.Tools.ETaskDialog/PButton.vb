' A Button that paints its own Image over the face the native control has already drawn. WndProc
' catches the custom-draw notification and, at the post-paint stage, calls OnPaint, which runs the
' base paint and then DrawImage. DrawImage places the image by ImageAlign with a 5-pixel margin,
' or draws it greyed when the button is disabled. The Text setter adds three leading spaces when
' an image is set, and PreferredSize adds the image width to the base size.
Imports System.Runtime.InteropServices

Public Class PButton : Inherits Button
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' The base handler runs first, so the Result set for the pre-paint stage below replaces
        ' whatever the base handler stored.
        MyBase.WndProc(m)

        ' This message carries an NMCUSTOMDRAW structure in LParam, and its draw stage decides
        ' what happens next.
        If m.Msg = 8270 Then
            Dim customdraw As NativeMethods.NMCUSTOMDRAW = CType(Marshal.PtrToStructure(m.LParam, GetType(NativeMethods.NMCUSTOMDRAW)), NativeMethods.NMCUSTOMDRAW)

            ' The pre-paint stage asks for the post-paint one, and only that stage repaints, so
            ' each draw cycle paints the image once, over the face the control has drawn.
            If customdraw.dwDrawStage = NativeMethods.CustomDrawDrawStage.CDDS_PREPAINT Then
                m.Result = New IntPtr(NativeMethods.CDRF_NOTIFYPOSTPAINT)
            ElseIf customdraw.dwDrawStage = NativeMethods.CustomDrawDrawStage.CDDS_POSTPAINT Then
                ' Each post-paint stage wraps the control's device context in a new Graphics and
                ' PaintEventArgs, and both are disposed once painting ends.
                Dim g As Graphics = Graphics.FromHdc(customdraw.hdc)
                Dim e As PaintEventArgs = New PaintEventArgs(g, ClientRectangle)

                OnPaint(e)

                e.Dispose()
                g.Dispose()
            End If

        End If
    End Sub
    Public Overloads Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            ' The padding is added only if Image is already set when Text is assigned, and Get
            ' returns the padded string. The property is declared Overloads rather than Overrides,
            ' so a Button-typed reference reads and writes the base Text without padding.
            MyBase.Text = If(Image IsNot Nothing, "   ", "") & Value
        End Set
    End Property
    Protected Overrides Sub OnPaint(ByVal pevent As PaintEventArgs)
        MyBase.OnPaint(pevent)
        DrawImage(pevent.Graphics)
    End Sub
    Protected Overridable Sub DrawImage(ByVal g As Graphics)
        If Me.Image Is Nothing Then Return

        Dim imageDest As PointF
        ' Centred cases split the leftover space evenly: a width of 100 with a 20-pixel image
        ' gives X = 40. Case Else covers BottomRight and any other value.
        Select Case Me.ImageAlign
            Case Drawing.ContentAlignment.TopLeft
                imageDest.X = 5
                imageDest.Y = 5
            Case Drawing.ContentAlignment.TopCenter
                imageDest.X = CSng(Me.Width - Me.Image.Width) / 2
                imageDest.Y = 5
            Case Drawing.ContentAlignment.TopRight
                imageDest.X = Me.Width - Me.Image.Width - 5
                imageDest.Y = 5

                'Start second row
            Case Drawing.ContentAlignment.MiddleLeft
                imageDest.X = 5
                imageDest.Y = CSng(Me.Height - Me.Image.Height) / 2
            Case Drawing.ContentAlignment.MiddleCenter
                imageDest.X = CSng(Me.Width - Me.Image.Width) / 2
                imageDest.Y = CSng(Me.Height - Me.Image.Height) / 2
            Case Drawing.ContentAlignment.MiddleRight
                imageDest.X = Me.Width - Me.Image.Width - 5
                imageDest.Y = CSng(Me.Height - Me.Image.Height) / 2

                'Start third row
            Case Drawing.ContentAlignment.BottomLeft
                imageDest.X = 5
                imageDest.Y = Me.Height - Me.Image.Height - 5
            Case Drawing.ContentAlignment.BottomCenter
                imageDest.X = CSng(Me.Width - Me.Image.Width) / 2
                imageDest.Y = Me.Height - Me.Image.Height - 5
            Case Else
                imageDest.X = Me.Width - Me.Image.Width - 5
                imageDest.Y = Me.Height - Me.Image.Height - 5
        End Select

        ' When enabled and an ImageList is set, the ImageIndex entry is drawn at the rounded point
        ' instead of Image. When disabled, Image is always drawn greyed against BackColor.
        If Me.Enabled Then
            If ImageList Is Nothing Then
                g.DrawImage(Me.Image, imageDest.X, imageDest.Y)
            Else
                ImageList.Draw(g, Point.Round(imageDest), ImageIndex)
            End If
        Else
            Dim pt As Point = Point.Round(imageDest)

            ControlPaint.DrawImageDisabled(g, Me.Image, pt.X, pt.Y, Me.BackColor)
        End If
    End Sub
    ''' <summary>
    ''' Declared without Overrides, so it hides the base property, and code reading PreferredSize
    ''' through a Control reference gets the base size.
    ''' </summary>
    Public ReadOnly Property PreferredSize As Size
        Get
            Dim s As Size = MyBase.PreferredSize
            If Me.Image IsNot Nothing Then
                s.Width += Me.Image.Width
            End If
            Return s
        End Get
    End Property
End Class
