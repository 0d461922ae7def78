Option Strict Off
Public Class SubclassMyHWND
    Public Event CallBackWndProc(ByRef m As Message, ByRef Cancel As Boolean)
    'Reference to user32.dll API SetWindowLong.
    Private Declare Function SetWindowLong_delegate Lib "user32" Alias "SetWindowLongW" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As WindowProcDelegate) As WindowProcDelegate
    'A 64-bit process stores the pointer-sized procedure with SetWindowLongPtr, which 32-bit user32 lacks.
    Private Declare Function SetWindowLongPtr_delegate Lib "user32" Alias "SetWindowLongPtrW" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As WindowProcDelegate) As WindowProcDelegate
    'Reference to user32.dll API CallWindowProc.
    Private Declare Function CallWindowProc_delegate Lib "user32" Alias "CallWindowProcW" (ByVal lpPrevWndFunc As WindowProcDelegate, ByVal hwnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    'Define GWL_WNDPROC constant.
    Private Const GWL_WNDPROC As Int32 = (-4)
    'Declare variable to get the handle reference to the subclassed window.
    Dim m_hwnd As IntPtr
    'Declare variable that will hold an instance of the delegate.
    Dim NewProc As WindowProcDelegate
    'Delegate for WindowProc.
    Private Delegate Function WindowProcDelegate(ByVal hwnd As IntPtr, ByVal Msg As Int32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    'Declare variable that will hold a reference to the original WindowProc.
    Dim OldWindowProc As WindowProcDelegate



    'Handle SubClassing by using SetWindowLong to replace the window procedure
    'and keep a reference to the original one.
    Public Sub Subclass(ByVal hwnd As IntPtr)
        m_hwnd = hwnd
        'Keeps the Garbage Collector from reclaiming the delegate while it is in use.
        NewProc = AddressOf NewWindowProc
        ' SetWindowLong returns the previous procedure, which is kept so passed-on messages and
        ' UnSubclass can reach it.
        If IntPtr.Size = 8 Then
            OldWindowProc = SetWindowLongPtr_delegate(m_hwnd, GWL_WNDPROC, NewProc)
        Else
            OldWindowProc = SetWindowLong_delegate(m_hwnd, GWL_WNDPROC, NewProc)
        End If

    End Sub
    'Reset the original WindowProc from the cached data.
    Public Sub UnSubclass()
        If IntPtr.Size = 8 Then
            SetWindowLongPtr_delegate(m_hwnd, GWL_WNDPROC, OldWindowProc)
        Else
            SetWindowLong_delegate(m_hwnd, GWL_WNDPROC, OldWindowProc)
        End If
    End Sub
    Private Function NewWindowProc(ByVal hwnd As IntPtr, ByVal Msg As Int32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        ' The raw arguments are wrapped so handlers get the same Message type as SubclassHWND's
        ' event.
        Dim m As Message = Message.Create(hwnd, Msg, wParam, lParam) 'Create new Windows message
        Dim Cancel As Boolean = False
        RaiseEvent CallBackWndProc(m, Cancel)
        If Cancel Then
            ' A cancelled message never reaches the original procedure; the handler's Result is
            ' returned instead.
            Return m.Result
        End If
        ' Reads from m, so handler edits to the message reach the original procedure.
        Return CallWindowProc_delegate(OldWindowProc, m.HWnd, m.Msg, m.WParam, m.LParam)
    End Function
    ''' <summary>
    ''' Setting Handle does not move the subclass, but UnSubclass acts on this value.
    ''' </summary>
    Public Property Handle() As IntPtr
        Get
            Return m_hwnd
        End Get
        Set(ByVal value As IntPtr)
            m_hwnd = value
        End Set
    End Property

End Class
