''' <summary>
''' Error texts and system facts shared by the other modules.
''' </summary>
Module m_CommonFunctions

    ''' <summary>
    ''' The system's text for the error the last API call left in Err.LastDllError.
    ''' </summary>
    Public Function RaiseAPIError() As String
        Return RaiseAPIErrorByNumber(Err.LastDllError)
    End Function

    ''' <summary>
    ''' The system's text for a Win32 error code.
    ''' </summary>
    Public Function RaiseAPIErrorByNumber(ByVal code As Integer) As String
        Return code & " - " & New System.ComponentModel.Win32Exception(code).Message
    End Function

    Public Function IsWinVista() As Boolean
        Return Environment.OSVersion.Version.Major >= 6
    End Function

    Public Function IsWin7() As Boolean
        Return Environment.OSVersion.Version >= New Version(6, 1)
    End Function

    Public Function Is64bit() As Boolean
        Return Environment.Is64BitOperatingSystem
    End Function

    Public Function Is64bitProcess() As Boolean
        Return Environment.Is64BitProcess
    End Function

    ''' <summary>
    ''' The Windows product name, such as "Windows 7 Professional" or "Windows Server 2008 R2".
    ''' </summary>
    Public Function GetWinVersion() As String
        Return GetRegValue(HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows NT\CurrentVersion", "ProductName", "")
    End Function

End Module
