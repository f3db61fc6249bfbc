Imports System.Runtime.InteropServices

''' <summary>
''' Structures shared by the native calls. A Public Module, so RECT and MARGINS are also visible
''' unqualified.
''' </summary>
Public Module CoreNativeMethods

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer

        Public Function ToRectangle() As Drawing.Rectangle
            Return Drawing.Rectangle.FromLTRB(left, top, right, bottom)
        End Function
    End Structure

    ''' <summary>
    ''' How far the frame reaches into the client area on each side, in the native field order.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure MARGINS
        Public Left As Integer
        Public Right As Integer
        Public Top As Integer
        Public Bottom As Integer

        ''' <summary>
        ''' True makes every margin -1, so the glass covers the whole window.
        ''' </summary>
        Public Sub New(ByVal FullWindow As Boolean)
            If FullWindow Then
                Left = -1
                Right = -1
                Top = -1
                Bottom = -1
            End If
        End Sub
    End Structure

End Module

''' <summary>
''' dwmapi.dll and user32 calls. The DWM functions return an HRESULT, which PreserveSig False turns
''' into an exception; the RECT functions fill the caller's structure.
''' </summary>
Friend NotInheritable Class DesktopWindowManagerNativeMethods

    <DllImport("dwmapi.dll", PreserveSig:=False)> _
    Friend Shared Function DwmIsCompositionEnabled() As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("dwmapi.dll", PreserveSig:=False)> _
    Friend Shared Sub DwmEnableComposition(ByVal uCompositionAction As CompositionEnable)
    End Sub

    <DllImport("dwmapi.dll", PreserveSig:=False)> _
    Friend Shared Sub DwmExtendFrameIntoClientArea(ByVal hwnd As IntPtr, ByRef pMarInset As MARGINS)
    End Sub

    <DllImport("dwmapi.dll", PreserveSig:=False)> _
    Friend Shared Sub DwmEnableBlurBehindWindow(ByVal hwnd As IntPtr, ByRef pBlurBehind As DWM_BLURBEHIND)
    End Sub

    <DllImport(CommonDllNames.User32)> _
    Friend Shared Function GetWindowRect(ByVal hwnd As IntPtr, ByRef lpRect As RECT) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport(CommonDllNames.User32)> _
    Friend Shared Function GetClientRect(ByVal hwnd As IntPtr, ByRef lpRect As RECT) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    Private Sub New()
    End Sub
End Class

''' <summary>
''' The event data of AeroEffectChanged, AeroEffectEnabled and AeroEffectDisabled.
''' </summary>
Public Class AeroEffectChangedEvenArgs
    Inherits EventArgs

    Public Sub New(ByVal AeroEnabled As Boolean)
        Me.AeroEnabled = AeroEnabled
    End Sub

    ''' <summary>
    ''' Whether Windows Aero was on when the event was raised.
    ''' </summary>
    Public ReadOnly Property AeroEnabled As Boolean
End Class
