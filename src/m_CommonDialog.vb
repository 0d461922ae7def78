Imports System.Runtime.InteropServices

''' <summary>
''' Dialog-box declarations shared by the wizard page procedures.
''' </summary>
Module m_CommonDialog

    ''' <summary>
    ''' A Win32 dialog procedure; returning True tells the dialog manager that the message was
    ''' handled.
    ''' </summary>
    Public Delegate Function DialogProc(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

    Public Declare Function GetDlgItem Lib "user32" (ByVal hDlg As IntPtr, ByVal nIDDlgItem As Integer) As IntPtr

    Public Const WM_INITDIALOG As Integer = &H110
    Public Const BM_GETCHECK As Integer = &HF0
    Public Const BM_SETCHECK As Integer = &HF1
    Public Const BST_CHECKED As Integer = &H1
    Public Const BN_CLICKED As Integer = 0
    Public Const IDCANCEL As Integer = 2
    Public Const CB_ADDSTRING As Integer = &H143
    Public Const CB_SELECTSTRING As Integer = &H14D

    ''' <summary>
    ''' Header that starts every WM_NOTIFY block; idFrom is pointer-sized because the native field
    ''' is UINT_PTR.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NMHDR
        Public hwndFrom As IntPtr
        Public idFrom As IntPtr
        Public code As Integer
    End Structure

    ''' <summary>
    ''' Low 16 bits, for example the control id of a WM_COMMAND: &amp;H10003 gives 3.
    ''' </summary>
    Public Function LOWORD(ByVal wParam As IntPtr) As Integer
        Return CInt(wParam.ToInt64 And &HFFFF)
    End Function

    ''' <summary>
    ''' Bits 16 to 31, for example the notification code: &amp;H10003 gives 1. Going through ToInt64
    ''' gives the same answer for 32-bit and 64-bit pointers.
    ''' </summary>
    Public Function HIWORD(ByVal wParam As IntPtr) As Integer
        Return CInt((wParam.ToInt64 >> 16) And &HFFFF)
    End Function

End Module
