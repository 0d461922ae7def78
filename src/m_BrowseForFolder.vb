Imports System.Runtime.InteropServices

''' <summary>
''' The shell's folder browser, used before Vista where the common item dialog does not exist.
''' </summary>
Module m_BrowseForFolder

    Private Const BIF_RETURNONLYFSDIRS As Integer = &H1
    Private Const BIF_NEWDIALOGSTYLE As Integer = &H40
    Private Const BFFM_INITIALIZED As Integer = 1
    Private Const BFFM_SETSELECTIONW As Integer = &H400 + 103
    Private Const MAX_PATH As Integer = 260

    Private Delegate Function BrowseCallbackProc(ByVal hwnd As IntPtr, ByVal uMsg As Integer, ByVal lParam As IntPtr, ByVal lpData As IntPtr) As Integer

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure BROWSEINFO
        Public hwndOwner As IntPtr
        Public pidlRoot As IntPtr
        Public pszDisplayName As IntPtr
        Public lpszTitle As String
        Public ulFlags As Integer
        Public lpfn As BrowseCallbackProc
        Public lParam As IntPtr
        Public iImage As Integer
    End Structure

    Private Declare Unicode Function SHBrowseForFolder Lib "shell32.dll" Alias "SHBrowseForFolderW" (ByRef lpbi As BROWSEINFO) As IntPtr
    Private Declare Unicode Function SHGetPathFromIDList Lib "shell32.dll" Alias "SHGetPathFromIDListW" (ByVal pidl As IntPtr, ByVal pszPath As System.Text.StringBuilder) As Boolean

    ''' <summary>
    ''' Start folder handed to the callback, which selects it once the dialog is up.
    ''' </summary>
    Private m_StartFolder As String

    Private Function BrowseProc(ByVal hwnd As IntPtr, ByVal uMsg As Integer, ByVal lParam As IntPtr, ByVal lpData As IntPtr) As Integer
        If uMsg = BFFM_INITIALIZED AndAlso m_StartFolder <> "" Then
            SendMessage_String(hwnd, BFFM_SETSELECTIONW, 1, m_StartFolder)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Shows the folder browser, opening on startFolder when it exists. Returns the chosen folder,
    ''' or "" when the user cancels.
    ''' </summary>
    Public Function GetBrowseForFolder(ByVal hwndOwner As IntPtr, ByVal startFolder As String, ByVal title As String) As String
        Dim callback As BrowseCallbackProc = AddressOf BrowseProc
        Dim bi As New BROWSEINFO
        m_StartFolder = If(IO.Directory.Exists(startFolder), startFolder, "")
        bi.hwndOwner = hwndOwner
        bi.lpszTitle = title
        bi.ulFlags = BIF_RETURNONLYFSDIRS Or BIF_NEWDIALOGSTYLE
        bi.lpfn = callback
        Dim pidl As IntPtr = SHBrowseForFolder(bi)
        GC.KeepAlive(callback)
        If pidl = IntPtr.Zero Then Return ""
        Dim path As New System.Text.StringBuilder(MAX_PATH)
        SHGetPathFromIDList(pidl, path)
        Marshal.FreeCoTaskMem(pidl)
        Return path.ToString
    End Function

End Module
