Imports System.Runtime.InteropServices

Namespace Global.ElroDor.Tools.TaskDialogTools

    ''' <summary>
    ''' A button id and its text, as the native dialog takes custom and radio buttons.
    ''' </summary>
    Public Class CustomButton
        Public Sub New(ByVal Id As Integer, ByVal Text As String)
            Me.Id = Id
            Me.Text = Text
        End Sub

        ''' <summary>
        ''' Buttons writes this as the Int32 id of each native button entry. The emulated form
        ''' compares it with InitialRadioButtonId and stores it in a command link's Tag.
        ''' </summary>
        Public Property Id As Integer
        Public Property Text As String
    End Class

    ''' <summary>
    ''' Both paths fill ButtonID from the same id space. TaskDialog takes it from the wParam of
    ''' TDN_BUTTON_CLICKED, and FrmTaskDialog takes it from the clicked control's Tag, so common
    ''' buttons report 1, 2, 4, 6, 7 or 8 and custom ones report their own Id.
    ''' </summary>
    Public Class ClickEventArgs
        Inherits EventArgs

        Public Sub New(ByVal ButtonID As Integer)
            Me.ButtonID = ButtonID
        End Sub

        Public ReadOnly Property ButtonID As Integer
    End Class

    ''' <summary>
    ''' What Show returns: the clicked button, the checked radio button and the verification state.
    ''' </summary>
    Public Class Results
        Public Sub New(ByVal ButtonId As Integer, ByVal RadioButtonId As Integer, ByVal VerificationChecked As Boolean)
            Me.ButtonId = ButtonId
            Me.RadioButtonId = RadioButtonId
            Me.VerificationChecked = VerificationChecked
        End Sub

        Public ReadOnly Property ButtonId As Integer
        Public ReadOnly Property RadioButtonId As Integer
        Public ReadOnly Property VerificationChecked As Boolean
    End Class

    ''' <summary>
    ''' The common buttons, with the native TDCBF_ flag values.
    ''' </summary>
    <Flags()> _
    Public Enum TaskDialogButton
        ''' <summary>
        ''' These are bit flags combined with Or, not button ids. For example, OK Or Cancel is 9,
        ''' and FrmTaskDialog maps OK to id 1 and Cancel to id 2, so flag 8 and id 2 name the same
        ''' button.
        ''' </summary>
        None = 0
        OK = 1
        Yes = 2
        No = 4
        Cancel = 8
        Retry = 16
        Close = 32
    End Enum

    ''' <summary>
    ''' The native dialog's icon resource ids; the Security ones are what the SWarning, SError and
    ''' SSuccess bitmaps stand for in the emulated form.
    ''' </summary>
    Public Enum TaskDialogIcon
        ''' <summary>
        ''' GetConfig passes these values straight as the icon handles, so None gives a zero handle
        ''' and FrmTaskDialog draws no picture for it. Any value the form does not list falls to its
        ''' SSuccess bitmap.
        ''' </summary>
        None = 0
        Warning = 65535
        [Error] = 65534
        Information = 65533
        Shield = 65532
        SecurityWarning = 65530
        SecurityError = 65529
        SecuritySuccess = 65528
    End Enum

    ''' <summary>
    ''' Progress bar states, with the native PBST_ values.
    ''' </summary>
    Public Enum States
        ''' <summary>
        ''' OnNotify sends this value as the wParam of TDM_SET_PROGRESS_BAR_STATE, and only while
        ''' ShowProgressBar is set.
        ''' </summary>
        Normal = 1
        [Error] = 2
        Paused = 3
    End Enum

    ''' <summary>
    ''' The native task dialog over comctl32's TaskDialogIndirect (Windows Vista and later).
    ''' </summary>
    Public Class TaskDialog
        Public Property Title As String
        Public Property Instruction As String
        Public Property Content As String
        Public Property ExpandedInformation As String
        Public Property Footer As String
        ''' <summary>
        ''' These start empty because GetConfig reads their Length and Buttons walks them, so they
        ''' must not be set to Nothing.
        ''' </summary>
        Public Property RadioButtons As CustomButton() = {}
        Public Property CustomButtons As CustomButton() = {}
        Public Property NoDefaultRadioButton As Boolean
        Public Property DefaultButton As Integer
        Public Property CommonButtons As TaskDialogButton
        Public Property CommonIcon As TaskDialogIcon
        Public Property FooterCommonIcon As TaskDialogIcon
        Public Property EnableHyperlinks As Boolean
        Public Property ShowProgressBar As Boolean
        Public Property ProgressBarState As States = States.Normal
        Public Property ProgressBarPosition As Integer
        ''' <summary>
        ''' OnNotify packs these into one lParam, max in the high word and min masked to the low
        ''' word. Min 0 and Max 100 give (100 &lt;&lt; 16) Or 0 = 6553600.
        ''' </summary>
        Public Property ProgressBarMinRange As Integer
        Public Property ProgressBarMaxRange As Integer = 100
        Public Property AllowDialogCancellation As Boolean
        Public Property EnableCallbackTimer As Boolean
        Public Property IsExpanded As Boolean
        Public Property ShowExpandedInfoInFooter As Boolean
        Public Property PositionRelativeToWindow As Boolean
        Public Property RightToLeftLayout As Boolean
        Public Property CanBeMinimized As Boolean
        Public Property UseCommandLinks As Boolean
        Public Property UseCommandLinksWithoutIcon As Boolean
        Public Property VerificationText As String
        Public Property IsVerificationChecked As Boolean
        Public Property ExpandedControlText As String
        Public Property CollapsedControlText As String
        Public Event ButtonClick As EventHandler(Of ClickEventArgs)

        ''' <summary>
        ''' SetMarqueeProgressBar sets this value. It adds flag &amp;H400 in GetConfig and sends the
        ''' marquee message once the page exists.
        ''' </summary>
        Private MarqueeProgressBar As Boolean
        ''' <summary>
        ''' The value 0 means no radio button is clicked on creation or navigation.
        ''' </summary>
        Private RadioButtonToClick As Integer
        ''' <summary>
        ''' This is taken from every callback, so Navigate can address the window only after the
        ''' dialog has called back at least once.
        ''' </summary>
        Private Handle As IntPtr
        ''' <summary>
        ''' OnNotify clears this before raising ButtonClick. If a handler calls Navigate meanwhile,
        ''' it comes back True and the click returns 1.
        ''' </summary>
        Private NavigatedByClick As Boolean
        ''' <summary>
        ''' This field keeps the delegate behind pfCallback alive while native code calls it. Each
        ''' GetConfig call replaces it.
        ''' </summary>
        Private Callback As TaskDialogCallback
        ''' <summary>
        ''' The page navigated to, held so that its Callback stays alive while the dialog calls it.
        ''' </summary>
        Private NextPage As TaskDialog
        ''' <summary>
        ''' Native memory of this dialog and of every page navigated to from it, freed when Show ends.
        ''' </summary>
        Private Allocated As New List(Of IntPtr)

        Public Sub SetMarqueeProgressBar(ByVal Marquee As Boolean)
            MarqueeProgressBar = Marquee
        End Sub

        ''' <summary>
        ''' Checks this radio button once the dialog is created.
        ''' </summary>
        Public Sub SimulateRadioButtonClick(ByVal RadioButtonId As Integer)
            RadioButtonToClick = RadioButtonId
        End Sub

        ''' <summary>
        ''' TaskDialogIndirect runs the dialog modally and routes notifications to OnNotify until it
        ''' closes. A failing HRESULT is thrown, and the Finally block frees every block in
        ''' Allocated, including those of pages navigated to, before the three out values become the
        ''' Results.
        ''' </summary>
        Public Function Show(ByVal Owner As IntPtr) As Results
            Dim Config As TASKDIALOGCONFIG = GetConfig(Owner)
            Dim Button, Radio As Integer
            Dim Verified As Boolean
            Try
                Marshal.ThrowExceptionForHR(TaskDialogIndirect(Config, Button, Radio, Verified))
            Finally
                For Each Block As IntPtr In Allocated
                    Marshal.FreeHGlobal(Block)
                Next
                Allocated.Clear()
            End Try
            Return New Results(Button, Radio, Verified)
        End Function

        ''' <summary>
        ''' Replaces the open dialog's page with NextDialog, whose callback then takes the notifications.
        ''' </summary>
        Public Sub Navigate(ByVal NextDialog As TaskDialog)
            ' The next page shares this list, so its strings and arrays outlive the page switch
            ' and are freed only when this dialog's Show ends.
            NextDialog.Allocated = Allocated
            ' This reference keeps NextDialog, and so its Callback, reachable while the page it
            ' configured is shown.
            NextPage = NextDialog
            Dim Config As TASKDIALOGCONFIG = NextDialog.GetConfig(IntPtr.Zero)
            ' TDM_NAVIGATE_PAGE takes a pointer to the config, so the structure is copied into
            ' tracked native memory.
            Dim Block As IntPtr = Alloc(Marshal.SizeOf(Config))
            Marshal.StructureToPtr(Config, Block, False)
            ' This is set before the message so that a Navigate called from a ButtonClick handler
            ' tells OnNotify to keep the dialog open.
            NavigatedByClick = True
            SendMessage(Handle, TDM_NAVIGATE_PAGE, IntPtr.Zero, Block)
        End Sub

        ''' <summary>
        ''' After a navigation the new config carries NextDialog's callback, so TDN_NAVIGATED
        ''' reaches the next page's OnNotify, which then applies its own progress and radio
        ''' settings.
        ''' </summary>
        Private Function OnNotify(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByVal RefData As IntPtr) As Integer
            Handle = hwnd
            Select Case msg
                Case TDN_CREATED, TDN_NAVIGATED
                    If ShowProgressBar Then
                        ' The range is sent before the position so that the position falls within
                        ' the new range.
                        SendMessage(hwnd, TDM_SET_PROGRESS_BAR_RANGE, IntPtr.Zero, New IntPtr((ProgressBarMaxRange << 16) Or (ProgressBarMinRange And &HFFFF)))
                        SendMessage(hwnd, TDM_SET_PROGRESS_BAR_POS, New IntPtr(ProgressBarPosition), IntPtr.Zero)
                        SendMessage(hwnd, TDM_SET_PROGRESS_BAR_STATE, New IntPtr(ProgressBarState), IntPtr.Zero)
                    End If
                    If MarqueeProgressBar Then SendMessage(hwnd, TDM_SET_PROGRESS_BAR_MARQUEE, New IntPtr(1), IntPtr.Zero)
                    ' This runs on both creation and navigation, so a page's default radio button
                    ' is applied even when it is shown by navigation.
                    If RadioButtonToClick <> 0 Then SendMessage(hwnd, TDM_CLICK_RADIO_BUTTON, New IntPtr(RadioButtonToClick), IntPtr.Zero)
                Case TDN_BUTTON_CLICKED
                    NavigatedByClick = False
                    ' The id comes from wParam, which the native dialog fills with the clicked
                    ' button's id.
                    RaiseEvent ButtonClick(Me, New ClickEventArgs(wParam.ToInt32))
                    ' S_FALSE keeps the dialog open on the page a click handler navigated to.
                    If NavigatedByClick Then Return 1
            End Select
            ' Returning 0 lets a clicked button close the dialog as usual.
            Return 0
        End Function

        ''' <summary>
        ''' Every string and array goes through Text, Buttons or Alloc into Allocated. The blocks
        ''' therefore stay allocated until a Show sharing this list ends, and Nothing strings become
        ''' zero pointers.
        ''' </summary>
        Private Function GetConfig(ByVal Owner As IntPtr) As TASKDIALOGCONFIG
            Callback = AddressOf OnNotify
            Dim Config As New TASKDIALOGCONFIG With {
                .cbSize = CUInt(Marshal.SizeOf(GetType(TASKDIALOGCONFIG))),
                .hwndParent = Owner,
                .dwCommonButtons = CommonButtons,
                .pszWindowTitle = Text(Title),
                .hMainIcon = New IntPtr(CommonIcon),
                .pszMainInstruction = Text(Instruction),
                .pszContent = Text(Content),
                .cButtons = CUInt(CustomButtons.Length),
                .pButtons = Buttons(CustomButtons),
                .nDefaultButton = DefaultButton,
                .cRadioButtons = CUInt(RadioButtons.Length),
                .pRadioButtons = Buttons(RadioButtons),
                .pszVerificationText = Text(VerificationText),
                .pszExpandedInformation = Text(ExpandedInformation),
                .pszExpandedControlText = Text(ExpandedControlText),
                .pszCollapsedControlText = Text(CollapsedControlText),
                .hFooterIcon = New IntPtr(FooterCommonIcon),
                .pszFooter = Text(Footer),
                .pfCallback = Marshal.GetFunctionPointerForDelegate(Callback)}
            ' The TDF_ flags, from ENABLE_HYPERLINKS (1) to CAN_BE_MINIMIZED (&H8000).
            Config.dwFlags = If(EnableHyperlinks, &H1, 0) Or If(AllowDialogCancellation, &H8, 0) Or
                If(UseCommandLinks, &H10, 0) Or If(UseCommandLinksWithoutIcon, &H20, 0) Or
                If(ShowExpandedInfoInFooter, &H40, 0) Or If(IsExpanded, &H80, 0) Or
                If(IsVerificationChecked, &H100, 0) Or If(ShowProgressBar, &H200, 0) Or
                If(MarqueeProgressBar, &H400, 0) Or If(EnableCallbackTimer, &H800, 0) Or
                If(PositionRelativeToWindow, &H1000, 0) Or If(RightToLeftLayout, &H2000, 0) Or
                If(NoDefaultRadioButton, &H4000, 0) Or If(CanBeMinimized, &H8000, 0)
            ' dwFlags above is an Or of independent bits. For example, only
            ' AllowDialogCancellation and UseCommandLinks set gives &H8 Or &H10 = &H18.
            Return Config
        End Function

        Private Function Alloc(ByVal Size As Integer) As IntPtr
            Dim Block As IntPtr = Marshal.AllocHGlobal(Size)
            Allocated.Add(Block)
            Return Block
        End Function

        ''' <summary>
        ''' An empty string still gets a Unicode block. Only Nothing yields the zero pointer.
        ''' </summary>
        Private Function Text(ByVal Value As String) As IntPtr
            If Value Is Nothing Then Return IntPtr.Zero
            Dim Block As IntPtr = Marshal.StringToHGlobalUni(Value)
            Allocated.Add(Block)
            Return Block
        End Function

        ''' <summary>
        ''' An array of TASKDIALOG_BUTTON: an Integer id and a string pointer each, packed to 1.
        ''' </summary>
        Private Function Buttons(ByVal List As CustomButton()) As IntPtr
            ' Each entry is a 4-byte id followed by a pointer, so an entry is 8 bytes in a 32-bit
            ' process and 12 in a 64-bit one. In a 64-bit process, entry 2 has its id at offset 24
            ' and its text pointer at 28.
            Dim Size As Integer = 4 + IntPtr.Size
            ' An empty list still gets a one-entry block, so the pointer is never zero while the
            ' count stays 0.
            Dim Block As IntPtr = Alloc(Math.Max(1, List.Length) * Size)
            For i As Integer = 0 To List.Length - 1
                Marshal.WriteInt32(Block, i * Size, List(i).Id)
                Marshal.WriteIntPtr(Block, i * Size + 4, Text(List(i).Text))
            Next
            Return Block
        End Function

#Region "Native"
        ''' <summary>
        ''' The TDN_ values are notification codes passed as msg to the callback. The TDM_ values
        ''' are messages offset from WM_USER (&amp;H400).
        ''' </summary>
        Private Const TDN_CREATED As Integer = 0
        Private Const TDN_NAVIGATED As Integer = 1
        Private Const TDN_BUTTON_CLICKED As Integer = 2
        Private Const TDM_NAVIGATE_PAGE As Integer = &H400 + 101
        Private Const TDM_SET_PROGRESS_BAR_STATE As Integer = &H400 + 104
        Private Const TDM_SET_PROGRESS_BAR_RANGE As Integer = &H400 + 105
        Private Const TDM_SET_PROGRESS_BAR_POS As Integer = &H400 + 106
        Private Const TDM_SET_PROGRESS_BAR_MARQUEE As Integer = &H400 + 107
        Private Const TDM_CLICK_RADIO_BUTTON As Integer = &H400 + 110

        ''' <summary>
        ''' The native side calls this with the standard calling convention, so the delegate must
        ''' declare StdCall.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.StdCall)> _
        Private Delegate Function TaskDialogCallback(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByVal lpRefData As IntPtr) As Integer

        ''' <summary>
        ''' The field order must match the native structure, because cbSize is taken from
        ''' Marshal.SizeOf of this layout and the native side reads the fields in order.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Private Structure TASKDIALOGCONFIG
            Public cbSize As UInteger
            Public hwndParent As IntPtr
            Public hInstance As IntPtr
            Public dwFlags As Integer
            Public dwCommonButtons As TaskDialogButton
            Public pszWindowTitle As IntPtr
            Public hMainIcon As IntPtr
            Public pszMainInstruction As IntPtr
            Public pszContent As IntPtr
            Public cButtons As UInteger
            Public pButtons As IntPtr
            Public nDefaultButton As Integer
            Public cRadioButtons As UInteger
            Public pRadioButtons As IntPtr
            ''' <summary>
            ''' GetConfig never sets this field, so it stays 0. The default radio button is applied
            ''' instead through RadioButtonToClick after creation.
            ''' </summary>
            Public nDefaultRadioButton As Integer
            Public pszVerificationText As IntPtr
            Public pszExpandedInformation As IntPtr
            Public pszExpandedControlText As IntPtr
            Public pszCollapsedControlText As IntPtr
            Public hFooterIcon As IntPtr
            Public pszFooter As IntPtr
            Public pfCallback As IntPtr
            Public lpCallbackData As IntPtr
            Public cxWidth As UInteger
        End Structure

        ''' <summary>
        ''' The HRESULT is returned rather than thrown, and Show passes it to
        ''' Marshal.ThrowExceptionForHR. The three ByRef values receive the clicked button, the
        ''' chosen radio button and the checkbox state.
        ''' </summary>
        <DllImport("comctl32.dll")> _
        Private Shared Function TaskDialogIndirect(ByRef pTaskConfig As TASKDIALOGCONFIG, ByRef pnButton As Integer, ByRef pnRadioButton As Integer, <MarshalAs(UnmanagedType.Bool)> ByRef pfVerificationFlagChecked As Boolean) As Integer
        End Function

        ''' <summary>
        ''' SendMessage is synchronous, so the dialog handles each TDM_ message before the call
        ''' returns.
        ''' </summary>
        <DllImport("user32.dll")> _
        Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        End Function
#End Region
    End Class

End Namespace
