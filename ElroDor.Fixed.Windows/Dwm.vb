' Declares the flag enums and the blur-behind structure that AeroWindow and BlurBehind pass to the
' DWM native calls.
Imports System.Runtime.InteropServices

#Region "DWMNativeMethods"

#Region "Enums"

<Flags()> _
Public Enum BlurBehindFlags As Integer
    Enable = 1
    BlurRegion = 2
    TransitionOnMaximized = 4
End Enum

''' <summary>
''' The WindowsAeroEnabled and AeroEnabled setters cast 1 or 0 to these values.
''' </summary>
Friend Enum CompositionEnable As UInteger
    DWM_EC_DISABLECOMPOSITION = 0
    DWM_EC_ENABLECOMPOSITION = 1
End Enum

''' <summary>
''' Same bit values as BlurBehindFlags, typed as UInteger for DWM_BLURBEHIND.dwFlags.
''' </summary>
Friend Enum DwmBlurBehindDwFlags As UInteger
    DWM_BB_ENABLE = 1
    DWM_BB_BLURREGION = 2
    DWM_BB_TRANSITIONONMAXIMIZED = 4
End Enum

#End Region

#Region "Structures"

''' <summary>
'''     Blur-behind information.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Friend Structure DWM_BLURBEHIND
    ''' <summary>
    ''' Tells DWM which of the following fields to read; sequential layout keeps the field order it
    ''' expects.
    ''' </summary>
    Public dwFlags As DwmBlurBehindDwFlags
    Public fEnable As Boolean
    Public hRgnBlur As IntPtr
    Public fTransitionOnMaximized As Boolean
End Structure

#End Region

#End Region
