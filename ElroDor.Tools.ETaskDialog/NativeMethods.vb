Imports System.Runtime.InteropServices

''' <summary>
''' Holds the custom-draw notification layout and stage values that PButton reads in its WndProc.
''' The private constructor and NotInheritable keep the class from being created or derived, so its
''' members are reached only through the type name.
''' </summary>
Friend NotInheritable Class NativeMethods

    ''' <summary>
    ''' The custom-draw notification: its NMHDR and RECT are written out field by field.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure NMCUSTOMDRAW
        Public hwndFrom As IntPtr
        Public idFrom As IntPtr
        Public code As Integer
        Public dwDrawStage As CustomDrawDrawStage
        Public hdc As IntPtr
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
        Public dwItemSpec As IntPtr
        Public uItemState As Integer
        Public lItemlParam As IntPtr
    End Structure

    Friend Enum CustomDrawDrawStage As Integer
        CDDS_PREPAINT = 1
        CDDS_POSTPAINT = 2
    End Enum

    ''' <summary>
    ''' PButton returns this at the pre-paint stage so that the control also sends the post-paint
    ''' notification.
    ''' </summary>
    Friend Const CDRF_NOTIFYPOSTPAINT As Integer = &H10

    Private Sub New()
    End Sub
End Class
