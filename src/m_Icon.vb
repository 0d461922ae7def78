Imports System.Runtime.InteropServices

''' <summary>
''' Shell stock icons.
''' </summary>
Module m_Icon

    ''' <summary>
    ''' The numbers are the shell's own stock icon ids and are passed to SHGetStockIconInfo
    ''' unchanged.
    ''' </summary>
    Public Enum SHSTOCKICONID As Integer
        SIID_DOCNOASSOC = 0
        SIID_FOLDER = 3
        SIID_WARNING = 78
        SIID_INFO = 79
        SIID_ERROR = 80
        SIID_SHIELD = 77
    End Enum

    ''' <summary>
    ''' SHGSI_ICON asks for an icon handle in hIcon; with SHGSI_SMALLICON added, the handle is for
    ''' the small size.
    ''' </summary>
    Private Const SHGSI_ICON As Integer = &H100
    Private Const SHGSI_SMALLICON As Integer = &H1

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure SHSTOCKICONINFO
        Public cbSize As Integer
        Public hIcon As IntPtr
        Public iSysImageIndex As Integer
        Public iIcon As Integer
        ''' <summary>
        ''' A fixed 260-character buffer, so the marshalled size matches the native structure.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szPath As String
    End Structure

    Private Declare Function SHGetStockIconInfo Lib "shell32.dll" (ByVal siid As SHSTOCKICONID, ByVal uFlags As Integer, ByRef psii As SHSTOCKICONINFO) As Integer

    ''' <summary>
    ''' Returns a new icon handle for the stock icon, or IntPtr.Zero. The caller destroys it.
    ''' </summary>
    Public Function GetStockIcon(ByVal siid As SHSTOCKICONID, ByVal small As Boolean) As IntPtr
        Dim info As New SHSTOCKICONINFO
        ' The shell checks cbSize, so it must be set to the marshalled size before the call.
        info.cbSize = Marshal.SizeOf(info)
        ' Any nonzero HRESULT is a failure, and the caller then gets IntPtr.Zero.
        If SHGetStockIconInfo(siid, SHGSI_ICON Or If(small, SHGSI_SMALLICON, 0), info) <> 0 Then Return IntPtr.Zero
        Return info.hIcon
    End Function

End Module
