' This Process : Used for create - read - write *.INI files
' =========================================================

Imports System.Runtime.InteropServices

Module m_INIfiles


    ' /////////////////// API Declarations /////////////////////////////////////////////////////

    Declare Unicode Function GetPrivateProfileInt Lib "Kernel32.dll" _
        Alias "GetPrivateProfileIntW" ( _
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpAppName As String, _
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpKeyName As String, _
        ByVal nDefault As Integer, _
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String _
        ) As Integer

    ''' <summary>
    ''' VBByRefStr passes the VB string by reference, so the API writes directly into the caller's
    ''' space-filled buffer. The return value is the number of characters copied, without the
    ''' terminating null.
    ''' </summary>
    Declare Unicode Function GetPrivateProfileString Lib "kernel32" _
        Alias "GetPrivateProfileStringW" ( _
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpAppName As String, _
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpKeyName As String, _
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpDefault As String, _
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpReturnedString As String, _
        ByVal nSize As Integer, _
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String _
        ) As Integer

    ''' <summary>
    ''' If lpKeyName is passed as vbNullString, the whole section is deleted; if lpString is passed
    ''' as vbNullString, only that key is deleted. The result is False when the write fails.
    ''' </summary>
    Declare Unicode Function WritePrivateProfileString Lib "kernel32" _
        Alias "WritePrivateProfileStringW" ( _
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpAppName As String, _
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpKeyName As String, _
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString As String, _
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String _
        ) As Boolean


    '------------------------------------------------------------
    ' Read the Ini File
    '------------------------------------------------------------
    Public Function ReadIni(lpSection As String, lpKeyName As String, _
                            lpDefault As String, lpFileName As String) As String
        ' i starts at 0, so the first pass of the loop uses a 260-character buffer.
        Dim i As Integer, Length As Integer, Sp As String

        ' When the buffer is too small for a single value, the API truncates the value and returns
        ' nSize - 1. The loop therefore grows the buffer while that happens. For example, a
        ' 300-character value returns 259 with i = 260; the next pass uses i = 520 and returns
        ' 300, which ends the loop.
        Do
            i += 260
            Sp = Space(i)
            Length = GetPrivateProfileString(lpSection, lpKeyName, lpDefault, Sp, i, lpFileName)
        Loop While Length >= (i - 1)

        ' Only the characters the API reports are kept, so the unused space padding and the null
        ' are dropped.
        ReadIni = Left(Sp, Length)
    End Function
    Public Function ReadIniMultiString(lpSection As String, lpKeyName As String, _
                                lpDefault As String, lpFileName As String) As String

        ' A value stored on one INI line can hold the two characters backslash and n as a line
        ' marker; each is turned into CR+LF here.
        ReadIniMultiString = Replace(ReadIni(lpSection, lpKeyName, lpDefault, lpFileName), "\n", vbCrLf)

    End Function

    '------------------------------------------------------------
    ' Determines whether [lpKeyName] key exists in [lpSection]
    '------------------------------------------------------------
    Public Function IniKeyExists(lpSection As String, lpKeyName As String, _
                            lpFileName As String) As Boolean
        Dim i As Integer, Length As Integer, Sp As String

        Do
            i += 260
            Sp = Space(i)
            ' A vbNullString key makes the API list every key name in the section, each one
            ' null-terminated, with an extra null at the end. A list cut short returns nSize - 2,
            ' which is why this loop tests i - 2 and not i - 1.
            Length = GetPrivateProfileString _
                     (lpSection, vbNullString, "", Sp, i, lpFileName)
        Loop While Length >= (i - 2)

        ' The leading null gives the first name a null on both sides. Searching for null+name+null
        ' matches whole names only, so "Port" is not found inside "Port2". Case is ignored, as the
        ' profile calls ignore it.
        IniKeyExists = (InStr(1, vbNullChar & Sp, (vbNullChar & lpKeyName & vbNullChar), CompareMethod.Text) > 0)
    End Function

    '------------------------------------------------------------
    ' Determines whether [lpSection] section exists
    '------------------------------------------------------------
    Public Function IniSectionExists(lpSection As String, lpFileName As String) As Boolean
        Dim i As Integer, Length As Integer, Sp As String

        Do
            i += 260
            Sp = Space(i)
            ' When both the section and the key are vbNullString, the API lists every section name
            ' in the file, in the same null-separated form as the key list.
            Length = GetPrivateProfileString _
                     (vbNullString, vbNullString, "", Sp, i, lpFileName)
        Loop While Length >= (i - 2)

        ' The whole-name match works as in IniKeyExists, so a section named "Main" is not found
        ' inside "Main2", and case is ignored.
        IniSectionExists = (InStr(1, vbNullChar & Sp, (vbNullChar & lpSection & vbNullChar), CompareMethod.Text) > 0)
    End Function

End Module
