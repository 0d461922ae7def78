''' <summary>
''' Holds Win32 user32 message, flag and index constants, the structures those calls exchange, and
''' Declare bindings, so the rest of the program can work with native windows directly by handle.
''' Constants are passed as the message, flag or index arguments of the declared functions. The
''' structures are filled by those functions or handed to them by reference. Several Declares bind
''' one native entry point under different names, so lParam can be marshaled as an integer, pointer,
''' string, point or rectangle. CreateTheButton is the only function with a body, and it wraps
''' CreateWindowEx for one common case.
''' </summary>
Module m_Window

#Region "WM_"
    Public Const WM_CANCELMODE As Integer = 31&
    Public Const WM_GETFONT As Integer = &H31
    Public Const WM_GETTEXT As Integer = &HD
    Public Const WM_GETTEXTLENGTH As Integer = &HE
    Public Const WM_SETFONT As Integer = &H30
    Public Const WM_SETTEXT As Integer = &HC
    ''' <summary>
    ''' Constants declared without As take their type from the literal, so a trailing &amp; as on
    ''' WM_EXITSIZEMOVE and WM_MOUSELEAVE gives a Long, while unsuffixed hex values here are
    ''' Integer.
    ''' </summary>
    Public Const WM_CLOSE = &H10
    Public Const WM_CREATE = &H1
    Public Const WM_DESTROY = &H2
    Public Const WM_ENABLE = &HA
    Public Const WM_EXITSIZEMOVE = &H232&
    Public Const WM_MOVE = &H3
    Public Const WM_MOVING = &H216
    Public Const WM_NCDESTROY = &H82
    Public Const WM_QUERYOPEN = &H13
    Public Const WM_SHOWWINDOW = &H18
    Public Const WM_SIZE = &H5
    Public Const WM_SIZING = &H214
    Public Const WM_STYLECHANGED = &H7D
    Public Const WM_STYLECHANGING = &H7C
    Public Const WM_WINDOWPOSCHANGING = &H46
    Public Const WM_WINDOWPOSCHANGED = &H47
    Public Const WM_NOTIFY = &H4E
    Public Const WM_PAINT = &HF
    Public Const WM_HELP = &H53
#End Region

#Region "HWND_"
    ''' <summary>
    ''' SetWindowPos takes hWndInsertAfter as IntPtr, so these are passed as New
    ''' IntPtr(HWND_TOPMOST). Combined with SWP_NOMOVE Or SWP_NOSIZE, only the z-order changes.
    ''' </summary>
    Public Const HWND_TOPMOST = -1
    Public Const HWND_NOTOPMOST = -2
#End Region

#Region "SWP_"
    ''' <summary>
    ''' These bits are OR-ed into SetWindowPos's wFlags. For example, SWP_NOSIZE Or SWP_NOMOVE Or
    ''' SWP_NOACTIVATE gives &amp;H1 Or &amp;H2 Or &amp;H10 = &amp;H13, which leaves position, size
    ''' and activation untouched.
    ''' </summary>
    Public Const SWP_NOSIZE = &H1
    Public Const SWP_NOMOVE = &H2
    Public Const SWP_NOZORDER = &H4
    Public Const SWP_NOACTIVATE = &H10
    Public Const SWP_FRAMECHANGED = &H20
    Public Const SWP_SHOWWINDOW = &H40
    Public Const SWP_NOOWNERZORDER = &H200
    ''' <summary>
    ''' Shares &amp;H20 with SWP_FRAMECHANGED, so either name makes the system recalculate the
    ''' frame, for instance after GWL_STYLE bits change.
    ''' </summary>
    Public Const SWP_DRAWFRAME = &H20
#End Region

#Region "WM_"
    Public Const WM_CAPTURECHANGED = &H215
    Public Const WM_LBUTTONDBLCLK = &H203
    Public Const WM_LBUTTONDOWN = &H201
    Public Const WM_LBUTTONUP = &H202
    Public Const WM_MOUSELEAVE = &H2A3&
    Public Const WM_MOUSEMOVE = &H200
    ''' <summary>
    ''' Sent with wParam HTCAPTION after ReleaseCapture, this non-client click lets the system run
    ''' its caption-drag loop, so a window can be dragged from any point.
    ''' </summary>
    Public Const WM_NCLBUTTONDOWN = &HA1
    Public Const WM_RBUTTONDBLCLK = &H206
    Public Const WM_RBUTTONDOWN = &H204
    Public Const WM_RBUTTONUP = &H205
    Public Const WM_KEYUP = &H101
    Public Const WM_KILLFOCUS = &H8
    Public Const WM_SETFOCUS = &H7
#End Region

#Region "RDW_ - RedrawWindow() Flags"
    ''' <summary>
    ''' These bits are OR-ed for RedrawWindow's fuRedraw. RDW_INVALIDATE Or RDW_ERASE Or
    ''' RDW_ALLCHILDREN Or RDW_FRAME gives &amp;H1 Or &amp;H4 Or &amp;H80 Or &amp;H400 = &amp;H485,
    ''' which repaints the window, its frame and its descendants.
    ''' </summary>
    Public Const RDW_INVALIDATE = &H1
    Public Const RDW_INTERNALPAINT = &H2
    Public Const RDW_ERASE = &H4
    Public Const RDW_VALIDATE = &H8
    Public Const RDW_NOINTERNALPAINT = &H10
    Public Const RDW_NOERASE = &H20
    Public Const RDW_NOCHILDREN = &H40
    Public Const RDW_ALLCHILDREN = &H80
    Public Const RDW_UPDATENOW = &H100
    Public Const RDW_ERASENOW = &H200
    Public Const RDW_FRAME = &H400
    Public Const RDW_NOFRAME = &H800
#End Region

#Region "GW_"
    ''' <summary>
    ''' Passed to GetWindow, it returns the owner rather than the parent, or IntPtr.Zero for an
    ''' unowned window.
    ''' </summary>
    Public Const GW_OWNER = 4
#End Region

#Region "LWA_"
    ''' <summary>
    ''' With SetLayeredWindowAttributes, bAlpha then applies to the whole window, from 0 (fully
    ''' transparent) to 255 (opaque). The window needs WS_EX_LAYERED in its GWL_EXSTYLE bits first.
    ''' </summary>
    Public Const LWA_ALPHA = 2
#End Region

#Region "SW_"
    Public Const SW_HIDE = 0&
    Public Const SW_SHOWNORMAL = 1&
    Public Const SW_SHOWMINIMIZED = 2
    ''' <summary>
    ''' SW_SHOWMAXIMIZED and SW_MAXIMIZE share the value 3, so ShowWindow treats them alike.
    ''' </summary>
    Public Const SW_SHOWMAXIMIZED = 3
    Public Const SW_MAXIMIZE = 3
    Public Const SW_SHOWNOACTIVATE = 4
    Public Const SW_SHOW = 5
    Public Const SW_MINIMIZE = 6
    Public Const SW_SHOWMINNOACTIVE = 7
    Public Const SW_SHOWNA = 8
    Public Const SW_RESTORE = 9
    Public Const SW_SHOWDEFAULT = 10
#End Region

#Region "COLOR_"
    ''' <summary>
    ''' GetSysColor returns a COLORREF laid out as &amp;H00BBGGRR, so red sits in the low byte, the
    ''' reverse of a .NET ARGB value.
    ''' </summary>
    Public Const COLOR_GRAYTEXT = 17&
#End Region

#Region "SM_"
    ''' <summary>
    ''' GetSystemMetrics with these indexes returns the large and small icon sizes in pixels.
    ''' </summary>
    Public Const SM_CXICON = 11
    Public Const SM_CYICON = 12
    Public Const SM_CXSMICON = 49
    Public Const SM_CYSMICON = 50
#End Region

    ''' <summary>
    ''' These negative offsets select the owner, style and extended-style slots for GetWindowLong
    ''' and SetWindowLong. GWL_HWNDPARENT changes the owner, not the parent link that SetParent
    ''' changes.
    ''' </summary>
    Public Const GWL_HWNDPARENT = (-8)
    Public Const GWL_STYLE = (-16)
    Public Const GWL_EXSTYLE = (-20)

    Public Const HTCAPTION As Integer = 2

    ''' <summary>
    ''' Used with ChangeWindowMessageFilter to add a message to, or remove it from, the process-wide
    ''' filter. This lets a message, such as one from RegisterWindowMessage, reach this process from
    ''' a lower-integrity one.
    ''' </summary>
    Public Const MSGFLT_ADD As Integer = 1&
    Public Const MSGFLT_REMOVE As Integer = 2&

    ''' <summary>
    ''' Structure fields are laid out in declared order, which must match the native layout. Right
    ''' and Bottom are exclusive, so Left 10 and Right 110 mean a width of 100.
    ''' </summary>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    Public Structure POINTAPI
        Public x As Integer
        Public y As Integer
    End Structure

    ''' <summary>
    ''' Arrives through the lParam of WM_WINDOWPOSCHANGING and WM_WINDOWPOSCHANGED and is read with
    ''' Marshal.PtrToStructure. Flags carries SWP_ bits saying which of x, y, cx and cy apply.
    ''' </summary>
    Public Structure WINDOWPOS
        Public hwnd As IntPtr
        Public hWndInsertAfter As IntPtr
        Public x As Integer
        Public y As Integer
        Public cx As Integer
        Public cy As Integer
        Public Flags As UInteger
    End Structure

    ''' <summary>
    ''' Delivered through WM_HELP's lParam. cbSize holds the structure size the sender filled in.
    ''' </summary>
    Public Structure tagHELPINFO
        Public cbSize As UInteger
        Public iContextType As Integer
        Public iCtrlId As Integer
        Public hItemHandle As IntPtr
        Public dwContextId As Integer
        Public MousePos As POINTAPI
    End Structure

    Public Declare Function EnableWindow Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal bEnable As Boolean) As Boolean
    Public Declare Function IsWindowEnabled Lib "user32.dll" (ByVal hwnd As IntPtr) As Boolean
    Public Declare Function SetFocus Lib "user32" (ByVal hwnd As IntPtr) As IntPtr
    Public Declare Function GetClientRect Lib "user32" (ByVal hwnd As IntPtr, ByRef lpRect As RECT) As Boolean
    Public Declare Function GetWindowRect Lib "user32" (ByVal hwnd As IntPtr, ByRef lpRect As RECT) As Boolean
    Public Declare Function ClientToScreen Lib "user32" (ByVal hWnd As IntPtr, ByRef lpPoint As POINTAPI) As Boolean
    Public Declare Function MapWindowPoints Lib "user32" (ByVal hwndFrom As IntPtr, ByVal hWndTo As IntPtr, ByRef lpPoints As POINTAPI, ByVal cPoints As UInteger) As Integer
    ''' <summary>
    ''' With cPoints 2, this overload maps the rectangle as two points. Passing IntPtr.Zero as
    ''' hWndTo maps to screen coordinates. The result packs the horizontal offset in its low word
    ''' and the vertical offset in its high word.
    ''' </summary>
    Public Declare Function MapWindowPoints Lib "user32" (ByVal hwndFrom As IntPtr, ByVal hWndTo As IntPtr, ByRef lpPoints As RECT, ByVal cPoints As UInteger) As Integer
    Public Declare Function ScreenToClient Lib "user32" (ByVal hwnd As IntPtr, ByRef lpPoint As POINTAPI) As Boolean
    Public Declare Function SetWindowPos Lib "user32" (ByVal hwnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Boolean
    Public Declare Function RedrawWindow Lib "user32" (ByVal hwnd As IntPtr, ByVal lprcUpdate As IntPtr, ByVal hrgnUpdate As IntPtr, ByVal fuRedraw As Integer) As Boolean
    Public Declare Function DestroyWindow Lib "user32" (ByVal hwnd As IntPtr) As Boolean
    Public Declare Function GetDesktopWindow Lib "user32" () As IntPtr
    Public Declare Function GetForegroundWindow Lib "user32" () As IntPtr
    Public Declare Function GetParent Lib "user32" (ByVal hwnd As IntPtr) As IntPtr
    Public Declare Function GetWindow Lib "user32" (ByVal hwnd As IntPtr, ByVal wCmd As Integer) As IntPtr
    ''' <summary>
    ''' lpString must be a buffer of at least nMaxCount characters. The result is the number of
    ''' characters copied, not counting the terminator, and text longer than nMaxCount - 1 is cut.
    ''' </summary>
    Public Declare Unicode Function GetWindowText Lib "user32" Alias "GetWindowTextW" (ByVal hwnd As IntPtr, ByVal lpString As String, ByVal nMaxCount As Integer) As Integer
    Public Declare Function IsIconic Lib "user32.dll" (ByVal hwnd As IntPtr) As Boolean
    Public Declare Function IsWindow Lib "user32" (ByVal hwnd As IntPtr) As Boolean
    Public Declare Function IsWindowVisible Lib "user32" (ByVal hwnd As IntPtr) As Boolean
    Public Declare Function MoveWindow Lib "user32" (ByVal hwnd As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal bRepaint As Boolean) As Boolean
    Public Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As IntPtr) As Boolean
    Public Declare Unicode Function FindWindowEx Lib "user32" Alias "FindWindowExW" (ByVal hwndParent As IntPtr, ByVal hwndChildAfter As IntPtr, ByVal lpszClass As String, ByVal lpszWindow As String) As IntPtr
    Public Declare Function SetLayeredWindowAttributes Lib "user32" (ByVal hwnd As IntPtr, ByVal crKey As Integer, ByVal bAlpha As Byte, ByVal dwFlags As Integer) As Boolean
    Public Declare Function SetParent Lib "user32" (ByVal hwndChild As IntPtr, ByVal hWndNewParent As IntPtr) As IntPtr
    Public Declare Unicode Function SetWindowText Lib "user32" Alias "SetWindowTextW" (ByVal hwnd As IntPtr, ByVal lpString As String) As Boolean
    Public Declare Function ShowWindow Lib "user32" (ByVal hwnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    Public Declare Function GetSysColor Lib "user32" (ByVal nIndex As Integer) As Integer
    Public Declare Function GetSystemMetrics Lib "user32" (ByVal nIndex As Integer) As Integer
    ''' <summary>
    ''' These five Declares all bind SendMessageW and differ only in how lParam is marshaled.
    ''' SendMessage waits for the target's window procedure, while PostMessage queues the message
    ''' and returns at once.
    ''' </summary>
    Public Declare Unicode Function SendMessage Lib "user32" Alias "SendMessageW" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As Integer
    Public Declare Unicode Function SendMessage_Int Lib "user32" Alias "SendMessageW" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Public Declare Unicode Function SendMessage_String Lib "user32" Alias "SendMessageW" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
    Public Declare Unicode Function SendMessage_POINTAPI Lib "user32" Alias "SendMessageW" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As POINTAPI) As Integer
    Public Declare Unicode Function SendMessage_RECT Lib "user32" Alias "SendMessageW" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As RECT) As Integer
    Public Declare Unicode Function PostMessage Lib "user32" Alias "PostMessageW" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As Integer
    ''' <summary>
    ''' Returns the same message number for the same string in every process during a session, or 0
    ''' on failure.
    ''' </summary>
    Public Declare Unicode Function RegisterWindowMessage Lib "user32" Alias "RegisterWindowMessageW" (ByVal lpString As String) As Integer
    Public Declare Unicode Function GetClassName Lib "user32" Alias "GetClassNameW" (ByVal hwnd As IntPtr, ByVal lpClassName As String, ByVal nMaxCount As Integer) As Integer
    ''' <summary>
    ''' Both functions take and return 32-bit values. SetWindowLong returns the previous value,
    ''' which a caller can keep to restore a style later.
    ''' </summary>
    Public Declare Unicode Function SetWindowLong Lib "user32" Alias "SetWindowLongW" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Public Declare Unicode Function GetWindowLong Lib "user32" Alias "GetWindowLongW" (ByVal hwnd As IntPtr, ByVal nIndex As Integer) As Integer
    Public Declare Function ReleaseCapture Lib "user32" () As Boolean
    ''' <summary>
    ''' EnumWindows calls the delegate once per top-level window until the delegate returns False.
    ''' The call is synchronous, so the delegate only has to stay alive for its duration.
    ''' </summary>
    Public Declare Function EnumWindows Lib "user32" (ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As Integer) As Boolean
    Public Declare Function ChangeWindowMessageFilter Lib "user32" (ByVal message As Integer, ByVal dwFlag As Integer) As Boolean

    Public Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Boolean
    Public Declare Unicode Function CreateWindowEx Lib "user32" Alias "CreateWindowExW" (ByVal dwExStyle As Integer, ByVal lpClassName As String, ByVal lpWindowName As String, ByVal dwStyle As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hWndParent As IntPtr, ByVal hMenu As IntPtr, ByVal hInstance As IntPtr, ByVal lpParam As IntPtr) As IntPtr
    ''' <summary>
    ''' Creates a BUTTON child of hwndParent with the given style and text, and returns its handle.
    ''' </summary>
    Public Function CreateTheButton(ByVal hwndParent As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal style As Integer, ByVal text As String) As IntPtr
        ' hMenu is IntPtr.Zero, so the control ID is 0, and the parent tells such buttons apart by
        ' the handle in WM_COMMAND's lParam. The style is used as given, so WS_CHILD and
        ' WS_VISIBLE must come from the caller. Returns IntPtr.Zero on failure.
        Return CreateWindowEx(0, "BUTTON", text, style, x, y, cx, cy, hwndParent, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
    End Function

End Module
