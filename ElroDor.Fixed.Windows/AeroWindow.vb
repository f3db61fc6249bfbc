' Provides a WPF window that extends the DWM glass frame into its client area, follows system
' composition and colorization changes, and lets a mouse press on the glass move the window.
' OnSourceInitialized stores the native handle and hooks WndProc, which turns DWM broadcast
' messages into this class's events. The class handles several of its own events to save, restore
' or reapply the window background. The AM* margin fields are written by ExcludeElementFromAero
' and AeroMargins, and IsOutsideMargins reads them when a left press decides whether DragMove
' runs. BlurBehind wraps DwmEnableBlurBehindWindow for one handle, and CommonDllNames holds native
' library file names.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows

''' <summary>
''' Members that pass windowHandle to native calls depend on OnSourceInitialized having stored the
''' handle first.
''' </summary>
Public Class AeroWindow
    Inherits Window

#Region "Fixes"

    ''' <summary>
    ''' Brush that was in place before the glass effect made Background transparent; the
    ''' AeroEffectDisabled handler puts it back when AutoAeroChange is on.
    ''' </summary>
    Private TempBackground As Media.Brush
    ''' <summary>
    ''' Native handle stored in OnSourceInitialized, exposed through Handle and passed to the DWM
    ''' extend calls, BlurBehind and SendMessage.
    ''' </summary>
    Private windowHandle As IntPtr

    ''' <summary>
    ''' Broadcast by DWM when the colorization colour or blend changes; WndProc turns it into
    ''' AeroColorOrTransparentyChanged.
    ''' </summary>
    Private Const WM_DWMCOLORIZATIONCOLORCHANGED = &H320

    ''' <summary>
    ''' True after ExcludeElementFromAero has set custom margins and False after
    ''' ResetAreoBackground; IsOutsideMargins tests the AM* margins only while it is True.
    ''' </summary>
    Private ExceptAeroEnabled As Boolean

    Private _AutoAeroChange As Boolean

    Private _AeroBackgroundEnabled As Boolean

    ''' <summary>
    ''' Margins of the glass area used for drag hit testing, also exposed through AeroMargins.
    ''' </summary>
    Private AMLeft As Integer
    Private AMRight As Integer
    Private AMTop As Integer
    Private AMBottom As Integer

    ''' <summary>
    ''' Last colour and blend seen, so the handler for AeroColorOrTransparentyChanged raises the
    ''' specific events only when a value really differs.
    ''' </summary>
    Private LastAeroColor As Media.Color
    Private LastAeroTransparency As Boolean

    Private _DragAeroArea As Boolean
    Private _DragWindow As Boolean

#End Region

#Region "API"

    ''' <summary>
    ''' Releasing mouse capture lets the caption click sent by DragMove start the system's window
    ''' move.
    ''' </summary>
    Private Declare Function ReleaseCapture Lib "user32" () As Integer

    ''' <summary>
    ''' ANSI entry point; DragMove passes the window handle as a 32-bit integer.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" _
            (ByVal hwnd As Integer, ByVal wMsg As Integer, _
             ByVal wParam As Integer, ByRef lParam As Object) As Integer

    ''' <summary>
    ''' Caption hit-test code; sending it with WM_NCLBUTTONDOWN makes the system treat the press as
    ''' a title-bar click.
    ''' </summary>
    Private Const HTCAPTION As Short = 2

    Private Const WM_NCLBUTTONDOWN As Short = &HA1

    Private Const WM_SYSCOMMAND As Short = &H112

#End Region

#Region "Find Out AreoSupport"

    ''' <summary>
    '''     Enables or disables Windows Aero.
    ''' </summary>
    Public Shared Property WindowsAeroEnabled As Boolean
        Get
            ' Systems before version 6 have no DWM, so the native call is skipped there.
            If Not AeroSupport Then Return False
            Return DesktopWindowManagerNativeMethods.DwmIsCompositionEnabled()
        End Get
        Set(ByVal value As Boolean)
            ' Turns composition on or off for the whole desktop, not only for this window.
            DesktopWindowManagerNativeMethods.DwmEnableComposition(CType(If(value, 1, 0), CompositionEnable))
        End Set
    End Property

    ''' <summary>
    ''' Get\Set Enable or Disable Areo on Current Window.
    ''' </summary>
    Public Property AeroEnabled As Boolean
        Get
            ' AeroBackgroundEnabled acts as a per-window switch: when it is off,
            ' ExcludeElementFromAero and ResetAreoBackground do nothing even with composition on.
            If Not AeroBackgroundEnabled Then Return False

            Return AeroSupport AndAlso DesktopWindowManagerNativeMethods.DwmIsCompositionEnabled()


        End Get
        Set(ByVal value As Boolean)
            ' Same desktop-wide call as the shared WindowsAeroEnabled setter;
            ' AeroBackgroundEnabled is left unchanged.
            DesktopWindowManagerNativeMethods.DwmEnableComposition(CType(If(value, 1, 0), CompositionEnable))
        End Set
    End Property

    ''' <summary>
    ''' Returns true if the current OS version supports Aero.
    ''' </summary>
    Public Shared ReadOnly Property AeroSupport As Boolean
        Get
            ' Major version 6 is Windows Vista, the first with DWM; later versions also pass.
            Return (System.Environment.OSVersion.Version.Major >= 6)
        End Get
    End Property

#End Region

#Region "Exclude Element From Areo"

    ''' <summary>
    ''' Makes both the WPF render target and Background transparent; both layers must be transparent
    ''' for the glass drawn by DWM to show through.
    ''' </summary>
    Public Sub SetAeroTransparentyTransparency()
        ' Without composition there is no glass, so the existing background is kept.
        If Not WindowsAeroEnabled Then Return

        Interop.HwndSource.FromHwnd(windowHandle).CompositionTarget.BackgroundColor = Media.Colors.Transparent

        ' Saves the brush before replacing it; skipping a brush that is already
        ' Brushes.Transparent keeps repeated calls from overwriting the saved one with
        ' Transparent.
        If AutoAeroChange AndAlso (Background IsNot Media.Brushes.Transparent) Then TempBackground = Background

        Background = Media.Brushes.Transparent

    End Sub

    ''' <summary>
    ''' Excludes an element from being drawn on the Aero
    ''' borders. Pass in the element you want to cover.
    ''' </summary>
    ''' <param name="Element" >
    ''' rectangle</param>
    Public Sub ExcludeElementFromAero(ByVal Element As FrameworkElement, Optional InValue As Integer = 3)
        ' Runs only when composition is on and this window's glass is enabled; otherwise the
        ' margins and ExceptAeroEnabled stay as they were.
        If AeroEnabled Then
            Dim source As Interop.HwndSource = TryCast(PresentationSource.FromVisual(Me), Interop.HwndSource)

            Dim frame As New CoreNativeMethods.RECT()
            Dim client As New CoreNativeMethods.RECT()

            DesktopWindowManagerNativeMethods.GetWindowRect(source.Handle, frame)
            DesktopWindowManagerNativeMethods.GetClientRect(source.Handle, client)

            ' Frame size minus client size gives the border and caption size; e.g. an 816x639
            ' window with an 800x600 client area gives 16x39, which is added to the element's size
            ' before its far corner is mapped.
            Dim offset As New Size(frame.right - frame.left - (client.right - client.left), frame.bottom - frame.top - (client.bottom - client.top))

            ' Maps element coordinates into window coordinates, so the margins below are distances
            ' from the window's edges to the element.
            Dim transformToDevice As Media.GeneralTransform = Element.TransformToAncestor(Me)

            Dim topLeft As Point = transformToDevice.Transform(New Point(0, 0))

            Dim bottomRight As Point = transformToDevice.Transform(New Point(Element.ActualWidth + offset.Width, Element.ActualHeight + offset.Height))

            Dim extendMargins As New MARGINS()
            ' Each margin is the gap between the element and that window edge, widened by InValue;
            ' e.g. topLeft (20,30), bottomRight (500,400), a 600x450 window and InValue 3 give
            ' Left 23, Top 33, Right 103 and Bottom 53.
            extendMargins.Left = CInt(topLeft.X) + InValue
            extendMargins.Right = CInt(Me.ActualWidth - bottomRight.X) + InValue
            extendMargins.Top = CInt(topLeft.Y) + InValue
            extendMargins.Bottom = CInt(Me.ActualHeight - bottomRight.Y) + InValue

            ' The stored hit-test margins add InValue once more on top of the DWM margins, so the
            ' example above gives AMLeft 26.
            AMLeft = extendMargins.Left + InValue
            AMRight = extendMargins.Right + InValue
            AMTop = extendMargins.Top + InValue
            AMBottom = extendMargins.Bottom + InValue

            ' DWM draws glass into the client area up to these margins.
            DesktopWindowManagerNativeMethods.DwmExtendFrameIntoClientArea(windowHandle, extendMargins)

            ' The backgrounds must be transparent for the newly extended glass to be visible.
            SetAeroTransparentyTransparency()


            ' Makes IsOutsideMargins test against the AM* margins instead of treating the whole
            ' client area as glass.
            ExceptAeroEnabled = True
        End If
    End Sub

    ' If you need to reset the background:
    Public Overridable Sub ResetAreoBackground()
        ' Applies the margins built by MARGINS(True) with transparent backgrounds and clears
        ' ExceptAeroEnabled; it is also called on source initialization and when Aero comes back
        ' on.
        If AeroEnabled Then
            Dim extendMargins As New MARGINS(True)

            DesktopWindowManagerNativeMethods.DwmExtendFrameIntoClientArea(windowHandle, extendMargins)
            SetAeroTransparentyTransparency()

            ExceptAeroEnabled = False
        End If
    End Sub

#End Region

#Region "WndProc"

    ''' <summary>
    ''' Defaults are glass on, automatic background switching on, and dragging only on the glass
    ''' area; AeroColor and AeroTransparentyEnabled read the registry here to seed change detection.
    ''' </summary>
    Public Sub New()
        TempBackground = Background
        ExceptAeroEnabled = False
        AutoAeroChange = True
        AeroBackgroundEnabled = True

        LastAeroColor = AeroColor
        LastAeroTransparency = AeroTransparentyEnabled

        DragAeroArea = True
        DragWindow = False

        Forms.Application.EnableVisualStyles()
    End Sub

    ''' <summary>
    ''' IntPtr.Zero until OnSourceInitialized has run.
    ''' </summary>
    Public ReadOnly Property Handle As IntPtr
        Get
            Return windowHandle
        End Get
    End Property

    ''' <summary>
    ''' Hook installed in OnSourceInitialized; it only raises events, leaves handled False and
    ''' returns zero, so every message still reaches normal WPF processing.
    ''' </summary>
    Private Function WndProc(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByRef handled As Boolean) As IntPtr

        '798 = WM_DWMCOMPOSITIONCHANGED
        '799 = WM_DWMNCRENDERINGCHANGED
        If msg = 798 OrElse msg = 799 Then
            ' Aero has been turned on or off through
            ' the system control panel
            RaiseEvent AeroEffectChanged(Me, New AeroEffectChangedEvenArgs(WindowsAeroEnabled))

            ' Exactly one of the enabled or disabled events follows AeroEffectChanged, and this
            ' class's own handlers then reapply or restore the background.
            If WindowsAeroEnabled Then
                RaiseEvent AeroEffectEnabled(Me, New AeroEffectChangedEvenArgs(WindowsAeroEnabled))
            Else
                RaiseEvent AeroEffectDisabled(Me, New AeroEffectChangedEvenArgs(WindowsAeroEnabled))
            End If
        End If

        If msg = WM_DWMCOLORIZATIONCOLORCHANGED Then
            ' Colour and blend changes are not told apart here; the class's handler compares them
            ' with the last values to pick the specific event.
            RaiseEvent AeroColorOrTransparentyChanged(Me, System.EventArgs.Empty)

        End If
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' Returns True when the point lies outside the glass: with Aero off everything counts as
    ''' outside, and without custom margins the whole client area counts as glass; e.g. all AM* 26
    ''' and client 800x600 give False for (10,300) and True for (400,300).
    ''' </summary>
    Friend Function IsOutsideMargins(ByVal clientPoint As Point, ByVal clientSize As Size) As Boolean
        If Not WindowsAeroEnabled Then Return True
        If Not ExceptAeroEnabled Then Return False

        If _
          clientPoint.X < AMLeft _
          OrElse
          clientPoint.X > clientSize.Width - AMRight _
          OrElse
          clientPoint.Y < AMTop _
          OrElse
          clientPoint.Y > clientSize.Height - AMBottom Then Return False

        Return True
    End Function

    ''' <summary>
    ''' The native handle exists only from here on, so the handle is stored, the hook installed and
    ''' the glass applied here.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(ByVal e As EventArgs)
        MyBase.OnSourceInitialized(e)

        Dim helper As New Interop.WindowInteropHelper(Me)
        windowHandle = helper.Handle

        Dim source As Interop.HwndSource = Interop.HwndSource.FromHwnd(windowHandle)

        ' From here on, DWM broadcast messages reach WndProc.
        source.AddHook(New Interop.HwndSourceHook(AddressOf WndProc))

        If AeroBackgroundEnabled Then ResetAreoBackground()

        ' Raises the disabled event once at startup when composition is off, so its handler
        ' applies the same background as after a later switch-off.
        If Not WindowsAeroEnabled Then RaiseEvent AeroEffectDisabled(Me, New AeroEffectChangedEvenArgs(WindowsAeroEnabled))

    End Sub

#End Region

#Region "Aero"

    ''' <summary>
    ''' Is Automatical change <seealso cref="AeroBackgroundEnabled">AeroBackgound</seealso> to True when <seealso cref="AeroEnabled">Aero</seealso> is Enable?
    ''' </summary>
    ''' <value>True\False</value>
    ''' <returns>True\False</returns>
    ''' <remarks></remarks>
    <Description("Is Automatical change AeroBackgound to True when Aero is Enable?")> _
    <DefaultValue(True)> _
    <Category("Aero")> _
    Public Property AutoAeroChange As Boolean
        Get
            Return _AutoAeroChange
        End Get
        Set(ByVal value As Boolean)
            _AutoAeroChange = value
        End Set
    End Property

    ''' <summary>
    ''' Read by AeroEnabled and OnSourceInitialized; turning it off stops ExcludeElementFromAero and
    ''' ResetAreoBackground for this window.
    ''' </summary>
    <DefaultValue(True)> _
    <Description("Is Automatical change AeroBackgound to True when Aero is Enable?")> _
    <Category("Aero")> _
    Public Property AeroBackgroundEnabled As Boolean
        Get
            Return _AeroBackgroundEnabled
        End Get
        Set(ByVal value As Boolean)
            _AeroBackgroundEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes only the AM* hit-test margins; setting them neither calls DWM nor changes
    ''' ExceptAeroEnabled.
    ''' </summary>
    <Browsable(False)> _
    Public Property AeroMargins As CoreNativeMethods.MARGINS
        Get
            Return New CoreNativeMethods.MARGINS With {.Left = AMLeft, .Right = AMRight, .Top = AMTop, .Bottom = AMBottom}
        End Get
        Set(ByVal value As CoreNativeMethods.MARGINS)
            AMLeft = value.Left
            AMRight = value.Right
            AMTop = value.Top
            AMBottom = value.Bottom
        End Set
    End Property

    ''' <summary>
    ''' Client rectangle from GetClientRect for the window's current HwndSource.
    ''' </summary>
    Public ReadOnly Property ClientRect As CoreNativeMethods.RECT
        Get
            Dim source As Interop.HwndSource = TryCast(PresentationSource.FromVisual(Me), Interop.HwndSource)

            Dim rectangle As New CoreNativeMethods.RECT()

            DesktopWindowManagerNativeMethods.GetClientRect(source.Handle, rectangle)
            Return rectangle
        End Get
    End Property

    ''' <summary>
    ''' Mouse position converted from screen to window coordinates, used by the left-button handler
    ''' for hit testing.
    ''' </summary>
    Public ReadOnly Property ClientPoint As Point
        Get
            Return PointFromScreen(New Point(Forms.Control.MousePosition.X, Forms.Control.MousePosition.Y))
        End Get
    End Property

#Region "Events"

    ''' <summary>
    ''' Turns the combined colorization event into AeroColorChanged and AeroTransparentyChanged,
    ''' each raised only when the registry value differs from the last one seen, which is then
    ''' updated.
    ''' </summary>
    Private Sub AeroWindow_AeroColorOrTransparentyChanged(ByVal Sender As System.Object, ByVal NewColor As System.EventArgs) Handles Me.AeroColorOrTransparentyChanged
        If AeroColor <> LastAeroColor Then
            LastAeroColor = AeroColor
            RaiseEvent AeroColorChanged(Me, System.EventArgs.Empty)
        End If

        If AeroTransparentyEnabled <> LastAeroTransparency Then
            LastAeroTransparency = AeroTransparentyEnabled
            RaiseEvent AeroTransparentyChanged(Me, System.EventArgs.Empty)
        End If

    End Sub

    Private Sub AeroWindow_AeroEffectDisabled(ByVal sender As Object, ByVal e As AeroEffectChangedEvenArgs) Handles Me.AeroEffectDisabled
        ' Puts back the brush saved by the constructor or by SetAeroTransparentyTransparency;
        ' nothing changes on systems without Aero support.
        If AutoAeroChange AndAlso AeroSupport Then Background = TempBackground
    End Sub

    Private Sub AeroWindow_AeroEffectEnabled(ByVal sender As Object, ByVal e As AeroEffectChangedEvenArgs) Handles Me.AeroEffectEnabled
        ' Reapplies full glass and transparent backgrounds when composition returns.
        If AutoAeroChange Then ResetAreoBackground()
    End Sub

    ''' <summary>
    ''' A press on the glass moves the window and returns; on any other point, DragWindow decides
    ''' whether the press moves it.
    ''' </summary>
    Private Sub AeroWindow_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        If DragAeroArea Then
            ' ToRectangle is used only for the width and height of the client rectangle.
            If Not IsOutsideMargins(ClientPoint, New Size(ClientRect.ToRectangle().Width, ClientRect.ToRectangle().Height)) Then
                DragMove()
                Return
            End If
        End If
        If DragWindow Then
            DragMove()
        End If

    End Sub

#End Region

#Region "Drging"


    ''' <summary>
    ''' Is Moving Window if AeroArea is Press?
    ''' </summary>
    ''' <value>True\False</value>
    ''' <returns>True\False</returns>
    ''' <remarks></remarks>
    <DefaultValue(True)> _
    <Category("Aero")> _
    Public Property DragAeroArea As Boolean
        Get
            Return _DragAeroArea
        End Get
        Set(ByVal value As Boolean)
            _DragAeroArea = value
        End Set
    End Property

    ''' <summary>
    ''' Is Moving Window if Press?
    ''' </summary>
    ''' <value>True\False</value>
    ''' <returns>True\False</returns>
    ''' <remarks></remarks>
    <DefaultValue(False)> _
    <Category("Behavior")> _
    Public Property DragWindow As Boolean
        Get
            Return _DragWindow
        End Get
        Set(ByVal value As Boolean)
            _DragWindow = value
        End Set
    End Property

    ''' <summary>
    ''' Raised by DragMove before the move starts; setting Cancel stops the move.
    ''' </summary>
    Public Delegate Sub DragingEventHandler(ByVal Sender As Object, ByVal e As CancelEventArgs)

    <Category("Behavior")> _
    Public Event Draging As DragingEventHandler

    ''' <summary>
    ''' Begins to move the form when the left mouse button is pressed and held down.
    ''' </summary>
    ''' <remarks>Call this method from the control's MouseDown event to move the form if the Window doesn't have border.</remarks>
    Public Sub DragMove()
        ' Moves the window by sending it a caption click, after giving handlers of Draging a
        ' chance to cancel.
        Dim E As New CancelEventArgs

        RaiseEvent Draging(Me, E)

        If E.Cancel Then Return
        ReleaseCapture()
        SendMessage(windowHandle.ToInt32, WM_NCLBUTTONDOWN, HTCAPTION, 0)
    End Sub

#End Region

#Region "Color"

    ''' <summary>
    ''' Current Aero Color.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Aero")> _
    <Description("Current Aero Color.")> _
    Public Shared Property AeroColor As Media.Color
        Get
            ' Without DWM there is no colorization value, so Transparent is returned.
            If Not AeroSupport Then Return Media.Colors.Transparent

            Dim RegValue = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\DWM", "ColorizationColor", "00000000")

            ' The registry value is turned into a signed Integer so Color.FromArgb can split it
            ' into alpha, red, green and blue bytes.
            Dim convertedValue As Integer = Convert.ToInt32(CStr(CLng(RegValue.ToString())), 10)

            Dim GColor As Drawing.Color = Drawing.Color.FromArgb(convertedValue)

            Return Media.Color.FromArgb(GColor.A, GColor.R, GColor.G, GColor.B)

        End Get
        Set(ByVal value As Media.Color)
            Dim DrawingColor As Drawing.Color = Drawing.Color.FromArgb(value.A, value.R, value.G, value.B)
            ' Stores the colour as a DWORD in the same ARGB layout that the getter reads.
            Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\DWM", "ColorizationColor", DrawingColor.ToArgb(), Microsoft.Win32.RegistryValueKind.DWord)
        End Set
    End Property

    <Description("Aero Transparenty Enabled.")> _
    <Category("Aero")> _
    <DefaultValue(True)> _
    <Browsable(False)> _
    Public Property AeroTransparentyEnabled As Boolean
        Get
            Dim regvalue = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\DWM", "ColorizationOpaqueBlend", "00000001")

            ' A ColorizationOpaqueBlend of zero means the blend is not opaque, which this property
            ' reports as transparency on.
            If regvalue = 0 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            Dim RegV As String
            ' Writes 0 for transparent and 1 for opaque, the inverse of the getter's test.
            If value Then
                RegV = "00000000"
            Else
                RegV = "00000001"
            End If

            Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\DWM", "ColorizationOpaqueBlend", RegV, Microsoft.Win32.RegistryValueKind.DWord)
        End Set
    End Property

#End Region

#Region "Transforming Aero"

    ''' <summary>
    ''' Turns on blur behind the window through a short-lived BlurBehind; it does nothing while
    ''' composition is off and throws ArgumentNullException before OnSourceInitialized has stored
    ''' the handle.
    ''' </summary>
    Public Sub SetAeroBlur()
        Dim bb As New BlurBehind(windowHandle)
        bb.Enabled = True
        bb = Nothing
    End Sub

#End Region

#Region "Aero Events"

    <Description("Occurs when Areo Turn on.")> _
    <Category("Aero")> _
    Public Event AeroEffectEnabled As EventHandler(Of AeroEffectChangedEvenArgs)

    <Description("Occurs when Areo Turn off.")> _
    <Category("Aero")> _
    Public Event AeroEffectDisabled As EventHandler(Of AeroEffectChangedEvenArgs)

    ''' <summary>
    ''' Raised from WndProc for every colorization broadcast; AeroColorChanged and
    ''' AeroTransparentyChanged come from it only after a real change.
    ''' </summary>
    <Category("Aero")> _
    <Description("Occurs when the value of Aero Color property or AeroTransparentyEnabled property changes.")> _
    Public Event AeroColorOrTransparentyChanged As EventHandler

    <Category("Aero")> _
    <Description("Occurs when the value of the AeroColor property changes.")> _
    Public Event AeroColorChanged As EventHandler

    <Description("Occurs when the value of the AeroTransparenty property changes.")> _
    <Category("Aero")> _
    Public Event AeroTransparentyChanged As EventHandler

    ''' <summary>
    ''' Occurs when the value of the AreoEnabled (Enabled or Disabled)   changes.
    ''' </summary>
    ''' <param name="sender">The source of the event</param>
    ''' <param name="e">A <see cref="AeroEffectChangedEvenArgs">AeroEffectChangedEvenArgs</see>
    ''' that contains the event data.</param>
    ''' <remarks></remarks>
    Public Event AeroEffectChanged As EventHandler(Of AeroEffectChangedEvenArgs)

#End Region

#End Region


End Class

#Region "BlurBehind"
''' <summary>
''' Holds one window's blur-behind settings and sends each change to DwmEnableBlurBehindWindow; the
''' Enabled, HRegion and TransitionOnMaximized setters skip both the native call and their cached
''' field while composition is off.
''' </summary>
Friend Class BlurBehind

    ''' <summary>
    ''' Rectangle last given to RectRegion, or the client rectangle when no region has been applied.
    ''' </summary>
    Private m_rcBlur As CoreNativeMethods.RECT
    Private m_hwnd As IntPtr
    ''' <summary>
    ''' GDI region handle currently applied as the blur region; IntPtr.Zero means none.
    ''' </summary>
    Private m_hRgn As IntPtr
    Private m_fEnabled As Boolean
    Private m_fTrans As Boolean

#Region "API"
    <DllImport("Gdi32")> _
    Public Shared Function CreateRectRgn(ByVal nLeftRect As Integer, ByVal nTopRect As Integer, ByVal nRightRect As Integer, ByVal nBottomRect As Integer) As IntPtr
    End Function

    <DllImport("User32")> _
    Public Shared Function GetClientRect(ByVal hWnd As IntPtr, ByRef lpRect As CoreNativeMethods.RECT) As Integer
    End Function

    <DllImport("Gdi32")> _
    Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function

#End Region


    Public Sub New(ByVal Hwnd As IntPtr)
        ' A zero handle would give the DWM calls no window to act on, so it is rejected at
        ' construction.
        If Hwnd = IntPtr.Zero Then Throw New ArgumentNullException("Hwnd")
        m_hwnd = Hwnd
    End Sub

    Public ReadOnly Property Handle As IntPtr
        Get
            Return m_hwnd
        End Get
    End Property

    Public Property Enabled As Boolean
        Get
            Return m_fEnabled
        End Get
        Set(ByVal value As Boolean)

            If Not AeroEnabled Then Return

            Dim bb = New DWM_BLURBEHIND()
            ' Only the enable flag is set, so DWM leaves any earlier blur region and maximize
            ' setting as they were.
            bb.dwFlags = DwmBlurBehindDwFlags.DWM_BB_ENABLE
            bb.fEnable = value

            DesktopWindowManagerNativeMethods.DwmEnableBlurBehindWindow(m_hwnd, bb)
            m_fEnabled = value
        End Set
    End Property

    Public Property RectRegion As CoreNativeMethods.RECT
        Get
            ' With no region the blur covers the client area, so that rectangle is reported.
            If m_hRgn = IntPtr.Zero Then

                GetClientRect(m_hwnd, m_rcBlur)

            End If
            Return m_rcBlur
        End Get
        Set(ByVal value As CoreNativeMethods.RECT)
            ' Setting a rectangle creates a GDI region and applies it through HRegion. The region
            ' it replaces, or the new one when HRegion does not take it, is then deleted.
            Dim Region As IntPtr = CreateRectRgn(value.left, value.top, value.right, value.bottom)
            Dim Previous As IntPtr = m_hRgn
            HRegion = Region
            DeleteObject(If(m_hRgn = Region, Previous, Region))

            ' The rectangle is cached even when composition is off and no region was applied.
            m_rcBlur = value
        End Set
    End Property

    Public Property HRegion As IntPtr
        Get
            Return m_hRgn
        End Get
        Set(ByVal value As IntPtr)

            If Not AeroEnabled Then Return

            Dim bb = New DWM_BLURBEHIND()
            ' Both flags are sent, so setting a region also turns blur on.
            bb.dwFlags = DwmBlurBehindDwFlags.DWM_BB_BLURREGION Or DwmBlurBehindDwFlags.DWM_BB_ENABLE
            bb.fEnable = True
            bb.hRgnBlur = value

            DesktopWindowManagerNativeMethods.DwmEnableBlurBehindWindow(m_hwnd, bb)

            m_hRgn = value
        End Set
    End Property

    Public Property TransitionOnMaximized As Boolean
        Get
            Return m_fTrans
        End Get
        Set(ByVal value As Boolean)
            If Not AeroEnabled Then Return

            Dim bb = New DWM_BLURBEHIND()
            ' Only the maximize-transition flag is sent; the enabled state and region are left
            ' alone.
            bb.dwFlags = DwmBlurBehindDwFlags.DWM_BB_TRANSITIONONMAXIMIZED
            bb.fTransitionOnMaximized = value

            DesktopWindowManagerNativeMethods.DwmEnableBlurBehindWindow(m_hwnd, bb)

            m_fTrans = value
        End Set
    End Property

    ''' <summary>
    ''' Composition state is read from the system on each call, not cached.
    ''' </summary>
    Friend ReadOnly Property AeroEnabled As Boolean
        Get
            Return AeroWindow.WindowsAeroEnabled
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Prints the region handle in hex; the doubled braces produce literal braces.
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "{{Enabled = {0}, Region = 0x{1:X}}}", Me.Enabled, Me.HRegion)
    End Function

End Class

#End Region

''' <summary>
''' File names for native libraries; the private constructor prevents instances.
''' </summary>
Public NotInheritable Class CommonDllNames
    Public Const ComCtl32 As String = "comctl32.dll"
    Public Const Kernel32 As String = "kernel32.dll"
    Public Const ComDlg32 As String = "comdlg32.dll"
    Public Const User32 As String = "user32.dll"
    Public Const Shell32 As String = "shell32.dll"

    Private Sub New()
    End Sub
End Class
