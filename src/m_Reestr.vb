' Wraps the Windows registry in two layers. The first is P/Invoke declarations for advapi32 and
' Shlwapi with their access, type and error constants. The second is helper functions that open or
' create a key, act on one value or subtree, and close their handle before returning. Most helpers
' take a root handle such as HKEY_LOCAL_MACHINE, a subkey path and two optional flags; reg64 wins
' over reg32, and either adds a WOW64 view bit to the access mask. Failures come back as False or
' a caller-supplied default rather than as exceptions. Save and restore turn backup and restore
' privileges on the process token on and off around the call, through m_Authorization. The _Net
' helpers do similar jobs through Microsoft.Win32.RegistryKey, and the last few functions turn
' root handles, paths and reg-query hex text into strings or bytes.
#Region "Imports"
Imports Microsoft.Win32

Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Text
Imports System.Runtime
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
#End Region

''' <summary>
''' No fields hold state between calls; every handle a helper opens is a local of that helper.
''' </summary>
Module m_Reestr

#Region "API DEFS"
    '/////////////////////////////////////////'
    ' Declare API Const
    '/////////////////////////////////////////'
#Region "Consts"
    'Registry Specific Access Rights
    Public Const KEY_QUERY_VALUE = &H1
    Public Const KEY_SET_VALUE = &H2
    Public Const KEY_CREATE_SUB_KEY = &H4
    Public Const KEY_ENUMERATE_SUB_KEYS = &H8
    Public Const KEY_NOTIFY = &H10
    Public Const KEY_CREATE_LINK = &H20
    Public Const KEY_READ = &H20019 'READ controll (&H20000 + _KEY_QUERY_VALUE + _KEY_ENUMERATE_SUB_KEYS + _KEY_NOTIFY) And (Not _ SYNCHRONIZE)
    Public Const KEY_WRITE = &H20006 'WRITE controll (&H20000 + _KEY_SET_VALUE + _KEY_CREATE_SUB_KEY) And (Not _ SYNCHRONIZE)
    Public Const KEY_EXECUTE = &H20019 'KEY_READ is the same thing.
    ''' <summary>
    ''' The six specific rights above sum to this value (1+2+4+8+&amp;H10+&amp;H20 = &amp;H3F), with
    ''' no standard-rights bits included.
    ''' </summary>
    Public Const KEY_ALL_ACCESS = &H3F

    'Wow64 (RTL API)
    Public Const KEY_WOW64_64KEY = &H100  '/**//* Out of: winnt.h */
    ''' <summary>
    ''' Helpers add these to an access mask with +. The bits don't overlap any right used here, so +
    ''' gives the same result as Or, e.g. KEY_QUERY_VALUE + KEY_WOW64_64KEY = &amp;H101.
    ''' </summary>
    Public Const KEY_WOW64_32KEY = &H200  '/**//* Out of: winnt.h */

    'Reserved Key Handles.
    Public Const HKEY_CLASSES_ROOT = &H80000000
    ''' <summary>
    ''' VB types these hex literals as Integer, so their values are negative. Callers pass them as
    ''' the root handle, and GetRegRootKeyString and GetRegEntryString match on them.
    ''' </summary>
    Public Const HKEY_CURRENT_USER = &H80000001
    Public Const HKEY_LOCAL_MACHINE = &H80000002
    Public Const HKEY_USERS = &H80000003
    Public Const HKEY_PERFORMANCE_DATA = &H80000004
    Public Const HKEY_CURRENT_CONFIG = &H80000005
    Public Const HKEY_DYN_DATA = &H80000006





    'Registry Creation Types
    Public Const REG_OPTION_NON_VOLATILE = 0L

    ''' <summary>
    ''' These are dwOptions values for RegCreateKeyEx. The helpers pass 0 except RegistryRestoreKey,
    ''' which passes REG_OPTION_BACKUP_RESTORE. The 0 value is also RegistrySaveKey's default
    ''' SaveFlag, where it selects plain RegSaveKey.
    ''' </summary>
    Public Const REG_OPTION_VOLATILE = &H1

    'Only useful if you have the SeBack(up)Privilege privilege
    Public Const REG_OPTION_BACKUP_RESTORE = &H4

    'common errors
    Const ERROR_SUCCESS = 0L
    ''' <summary>
    ''' The registry functions return these Win32 codes directly as their result. The helpers treat
    ''' ERROR_FILE_NOT_FOUND as "key or value absent".
    ''' </summary>
    Const ERROR_FILE_NOT_FOUND = 2
    Const ERROR_ACCESS_DENIED = 5
    Const ERROR_INVALID_PARAMETER = 87
    Const ERROR_INSUFFICIENT_BUFFER = 122L
    Const ERROR_MORE_DATA = 234
    Const ERROR_NO_MORE_ITEMS = 259
    Const ERROR_NOT_ALL_ASSIGNED = 1300


    ''' <summary>
    ''' MAX_VALUE_NAME sizes the value-name buffer in IsRegistryValueExists, in characters.
    ''' MAX_KEY_LENGTH sizes the subkey-name buffer in RegDelnodeRecurse.
    ''' </summary>
    Public Const MAX_VALUE_NAME = 16383
    Public Const MAX_KEY_LENGTH = 255

    ''' <summary>
    ''' These value types are passed as dwType when writing. They are compared against the lpType
    ''' that RegEnumValue reports when reading.
    ''' </summary>
    Public Const REG_NONE = 0
    Public Const REG_SZ = 1
    Public Const REG_EXPAND_SZ = 2
    Public Const REG_BINARY = 3
    Public Const REG_DWORD = 4 ' 32-bit number
    Public Const REG_DWORD_LITTLE_ENDIAN = 4 ' 32-bit number (same as REG_DWORD)
    Public Const REG_DWORD_BIG_ENDIAN = 5 ' 32-bit number
    Public Const REG_LINK = 6 ' Symbolic Link (unicode)
    Public Const REG_MULTI_SZ = 7 ' Multiple Unicode strings
    Public Const REG_RESOURCE_LIST = 8 ' Resource list in the resource map
    Public Const REG_FULL_RESOURCE_DESCRIPTOR = 9 ' Resource list in the hardware description
    Public Const REG_RESOURCE_REQUIREMENTS_LIST = 10

    'RegRestoreKey / RegSaveKeyEx flags
    Public Const REG_FORCE_RESTORE = 8L
    ''' <summary>
    ''' Any of these can be passed as RegistrySaveKey's SaveFlag to route the save through
    ''' RegSaveKeyEx. REG_FORCE_RESTORE above is what RegistryRestoreKey passes to RegRestoreKey.
    ''' </summary>
    Public Const REG_STANDARD_FORMAT = 1
    Public Const REG_LATEST_FORMAT = 2
    Public Const REG_NO_COMPRESSION = 4
#End Region

#Region "Functions"
    'closing handle
    Private Declare Ansi Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Boolean

    'closing registry key handle
    Public Declare Ansi Function RegCloseKey Lib "advapi32" (ByVal hKey As IntPtr) As Integer

    '/////////////////////////////////////////'
    ' RegCreateKeyEx
    '/////////////////////////////////////////'
    Public Declare Unicode Function RegCreateKeyEx Lib "advapi32" Alias "RegCreateKeyExW" (ByVal hKey As IntPtr, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer,
                                    ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByRef phkResult As IntPtr, ByRef lpdwDisposition As Integer) As Integer

    '/////////////////////////////////////////'
    ' RegDeleteKeyW
    '/////////////////////////////////////////'
    Public Declare Unicode Function RegDeleteKey Lib "advapi32.dll" Alias "RegDeleteKeyW" (ByVal hKey As IntPtr, ByVal lpSubKey As String) As Integer

    '/////////////////////////////////////////'
    ' RegDeleteKeyExW
    '/////////////////////////////////////////'
    Public Declare Unicode Function RegDeleteKeyEx Lib "advapi32.dll" Alias "RegDeleteKeyExW" (ByVal hKey As IntPtr, ByVal lpSubKey As String, ByVal samDesired As Integer, ByVal Reserved As Integer) As Integer

    '/////////////////////////////////////////'
    ' RegDeleteValue
    '/////////////////////////////////////////'
    Public Declare Unicode Function RegDeleteValue Lib "advapi32.dll" Alias "RegDeleteValueW" (ByVal hKey As IntPtr, ByVal lpValueName As String) As Integer

    '/////////////////////////////////////////'
    ' RegEnumKeyEx
    '/////////////////////////////////////////'
    Public Declare Unicode Function RegEnumKeyEx Lib "advapi32.dll" Alias "RegEnumKeyExW" (ByVal hKey As IntPtr, ByVal dwIndex As Integer, ByVal lpName As String, ByRef lpcName As Integer, ByVal lpReserved As Integer,
                                ByVal lpClass As String, ByRef lpcClass As Integer, ByRef lpftLastWriteTime As m_TimeDate.FILETIME) As Integer

    ''' <summary>
    ''' The name and data buffers are caller-allocated StringBuilders the API writes into.
    ''' lpcchValueName is in/out in characters and lpcbData is in/out in bytes, so both must be
    ''' reset before each call.
    ''' </summary>
    Public Declare Unicode Function RegEnumValue Lib "advapi32.dll" Alias "RegEnumValueW" (ByVal hKey As IntPtr, ByVal dwIndex As Integer, ByVal lpValueName As System.Text.StringBuilder, ByRef lpcchValueName As Integer, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As System.Text.StringBuilder, ByRef lpcbData As Integer) As Integer

    '/////////////////////////////////////////'
    ' RegOpenKeyExW
    '/////////////////////////////////////////'
    Public Declare Unicode Function RegOpenKeyEx Lib "advapi32" Alias "RegOpenKeyExW" (ByVal hKey As IntPtr, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As IntPtr) As Integer

    '/////////////////////////////////////////'
    'RegQueryInfoKey 
    '/////////////////////////////////////////'
    Public Declare Unicode Function RegQueryInfoKey Lib "advapi32.dll" Alias "RegQueryInfoKeyW" (ByVal hKey As IntPtr, ByVal lpClass As String, ByRef lpcClass As Integer, ByVal lpReserved As Integer, ByRef lpcSubKeys As Integer, ByRef lpcMaxSubKeyLen As Integer, ByRef lpcMaxClassLen As Integer, ByRef lpcValues As Integer, ByRef lpcMaxValueNameLen As Integer, ByRef lpcMaxValueLen As Integer, ByRef lpcbSecurityDescriptor As Integer, ByRef lpftLastWriteTime As m_TimeDate.FILETIME) As Integer

    '/////////////////////////////////////////'
    'RegQueryValueExW
    '/////////////////////////////////////////'
    Public Declare Unicode Function RegQueryValueEx Lib "advapi32" Alias "RegQueryValueExW" (ByVal hKey As IntPtr, ByVal lpValueName As String, ByVal lpReserved As Integer, Optional ByRef lpType As Integer = 0, Optional ByVal lpData As String = Nothing, Optional ByRef lpcbData As Integer = 0) As Integer

    ''' <summary>
    ''' This binds the same entry point with lpData as ByRef Integer, so a 4-byte value lands
    ''' directly in the caller's Integer; GetDword uses it this way.
    ''' </summary>
    Public Declare Unicode Function RegQueryValueExBin Lib "advapi32" Alias "RegQueryValueExW" (ByVal hKey As IntPtr, ByVal lpValueName As String, ByVal lpReserved As Integer, Optional ByRef lpType As Integer = 0, Optional ByRef lpData As Integer = 0, Optional ByRef lpcbData As Integer = 0) As Integer

    ''' <summary>
    ''' This binds the same entry point with lpData as ByRef Byte. GetRegBINARY passes Value(0), so
    ''' the data is written starting at the array's first element.
    ''' </summary>
    Public Declare Unicode Function RegQueryValueExBINARY Lib "advapi32" Alias "RegQueryValueExW" (ByVal hKey As IntPtr, ByVal lpValueName As String, ByVal lpReserved As Integer, Optional ByRef lpType As Integer = 0, Optional ByRef lpData As Byte = 0, Optional ByRef lpcbData As Integer = 0) As Integer

    Public Declare Unicode Function RegRestoreKey Lib "advapi32.dll" Alias "RegRestoreKeyW" (ByVal hKey As IntPtr, ByVal lpFile As String, ByVal dwFlags As Integer) As Integer

    ''' <summary>
    ''' The security attributes are typed as IntPtr so callers can pass IntPtr.Zero or 0 for default
    ''' security instead of building a structure.
    ''' </summary>
    Public Declare Unicode Function RegSaveKey Lib "advapi32.dll" Alias "RegSaveKeyW" (ByVal hKey As IntPtr, ByVal lpFile As String, ByVal lpSecurityAttributes As IntPtr) As Integer

    Public Declare Unicode Function RegSaveKeyEx Lib "advapi32.dll" Alias "RegSaveKeyExW" (ByVal hKey As IntPtr, ByVal lpFile As String, ByVal lpSecurityAttributes As IntPtr, ByVal Flags As Integer) As Integer

    '/////////////////////////////////////////'
    '" RegSetValueExW
    '/////////////////////////////////////////'
    Public Declare Unicode Function RegSetValueEx Lib "advapi32" Alias "RegSetValueExW" (ByVal hKey As IntPtr, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpData As String, ByVal cbData As Integer) As Integer

    ''' <summary>
    ''' lpData is ByRef Integer, so the API reads the four bytes of the caller's Integer; cbData
    ''' defaults to that size.
    ''' </summary>
    Public Declare Unicode Function RegSetDWORDValueEx Lib "advapi32" Alias "RegSetValueExW" (ByVal hKey As IntPtr, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpData As Integer, Optional ByVal cbData As Integer = 4) As Integer

    ''' <summary>
    ''' The byte array goes to the API as its data buffer, and cbData is the byte count to store.
    ''' </summary>
    Public Declare Unicode Function RegSetBINARYValueEx Lib "advapi32" Alias "RegSetValueExW" (ByVal hKey As IntPtr, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal value As Byte(), ByVal cbData As Integer) As Integer

    ''' <summary>
    ''' SHCopyKey copies the source subkey's values and subkeys under the destination handle;
    ''' RegistryCopyKey relies on it.
    ''' </summary>
    Public Declare Unicode Function SHCopyKey Lib "Shlwapi.dll" Alias "SHCopyKeyW" (ByVal hKeySrc As IntPtr, ByVal pszSrcSubKey As String, ByVal hKeyDest As IntPtr, ByVal fReserved As Integer) As Integer
    Public Declare Unicode Function SHDeleteKey Lib "Shlwapi.dll" Alias "SHDeleteKeyW" (ByVal hKey As IntPtr, ByVal pszSubkey As String) As Integer
#End Region


#End Region


#Region "Structures"

    ''' <summary>
    ''' Each helper passes an uninitialised local of this structure, so every field is zero when it
    ''' reaches RegCreateKeyEx.
    ''' </summary>
    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As IntPtr
        Dim bInheritHandle As Boolean
    End Structure

#End Region

    ''' <summary>
    ''' This creates or opens the key with full access, writes sValue as REG_SZ and closes the
    ''' handle. The result of RegCreateKeyEx is not inspected, so success is judged by the set call
    ''' alone.
    ''' </summary>
    Public Function SetRegValue(ByVal hKey As IntPtr, ByVal lpszSubKey As String, ByVal sSetValue As String, ByVal sValue As String, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean
        ' RegCreateKeyEx and RegSetValueEx

        On Error GoTo ErrHandler

        Dim lpdwDisposition As Integer
        Dim phkResult As IntPtr
        Dim tSA As SECURITY_ATTRIBUTES
        Dim lRetVal As Integer

        'RegCreateKeyEx will OPEN an existing Key if it already exists, or CREATE if it does not.

        If reg64 Then
            ' The access masks here work out to &H3F + &H100 = &H13F for the 64-bit view and &H3F
            ' + &H200 = &H23F for the 32-bit view.
            RegCreateKeyEx(hKey, lpszSubKey, 0, Nothing, 0, KEY_ALL_ACCESS + KEY_WOW64_64KEY, tSA, phkResult, lpdwDisposition)
        ElseIf reg32 Then
            RegCreateKeyEx(hKey, lpszSubKey, 0, Nothing, 0, KEY_ALL_ACCESS + KEY_WOW64_32KEY, tSA, phkResult, lpdwDisposition)
        Else
            RegCreateKeyEx(hKey, lpszSubKey, 0, Nothing, 0, KEY_ALL_ACCESS, tSA, phkResult, lpdwDisposition)
        End If

        ' The byte count includes the UTF-16 terminator, at two bytes per character. For "abc" it
        ' is (3 + 1) * 2 = 8.
        lRetVal = RegSetValueEx(phkResult, sSetValue, 0, REG_SZ, sValue, (sValue.Length + 1) * 2)

        'release the handle before back to caller regardless if sucess or not.
        RegCloseKey(phkResult)

        ' A runtime error before this point, such as sValue being Nothing at sValue.Length, jumps
        ' to ErrHandler and yields False.
        If lRetVal = ERROR_SUCCESS Then
            SetRegValue = True
        Else
            SetRegValue = False
        End If

        Exit Function

ErrHandler:    'Gets executed ONLY when an error occurs.
        SetRegValue = False
        Exit Function


    End Function

    ''' <summary>
    ''' This follows the same steps as SetRegValue, but the value is typed REG_EXPAND_SZ, so readers
    ''' such as RegGetValue_Net expand %NAME% references. The text itself is stored unchanged.
    ''' </summary>
    Public Function SetRegValueExpandSZ(ByVal hKey As IntPtr, ByVal lpszSubKey As String, ByVal sSetValue As String, ByVal sValue As String, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean
        ' RegCreateKeyEx and RegSetValueEx

        On Error GoTo ErrHandler

        Dim lpdwDisposition As Integer
        Dim phkResult As IntPtr
        Dim tSA As SECURITY_ATTRIBUTES
        Dim lRetVal As Integer

        'RegCreateKeyEx will OPEN an existing Key if it already exists, or CREATE if it does not.

        If reg64 Then
            RegCreateKeyEx(hKey, lpszSubKey, 0, Nothing, 0, KEY_ALL_ACCESS + KEY_WOW64_64KEY, tSA, phkResult, lpdwDisposition)
        ElseIf reg32 Then
            RegCreateKeyEx(hKey, lpszSubKey, 0, Nothing, 0, KEY_ALL_ACCESS + KEY_WOW64_32KEY, tSA, phkResult, lpdwDisposition)
        Else
            RegCreateKeyEx(hKey, lpszSubKey, 0, Nothing, 0, KEY_ALL_ACCESS, tSA, phkResult, lpdwDisposition)

        End If

        lRetVal = RegSetValueEx(phkResult, sSetValue, 0, REG_EXPAND_SZ, sValue, (sValue.Length + 1) * 2)

        'release the handle before back to caller regardless if sucess or not.
        RegCloseKey(phkResult)

        If lRetVal = ERROR_SUCCESS Then
            SetRegValueExpandSZ = True
        Else
            SetRegValueExpandSZ = False
        End If

        Exit Function

ErrHandler:    'Gets executed ONLY when an error occurs.
        SetRegValueExpandSZ = False
        Exit Function


    End Function

    ''' <summary>
    ''' This writes a zero-length REG_NONE value that acts as a marker. IsRegNONEEmpty reports True
    ''' for such a value.
    ''' </summary>
    Public Function CreateRegNoneValue(ByVal hKey As IntPtr, ByVal lpszSubKey As String, ByVal sSetValue As String, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean
        ' RegCreateKeyEx and RegSetValueEx

        On Error GoTo ErrHandler

        Dim lpdwDisposition As Integer
        Dim phkResult As IntPtr
        Dim tSA As SECURITY_ATTRIBUTES
        Dim lRetVal As Integer

        'RegCreateKeyEx will OPEN an existing Key if it already exists, or CREATE if it does not.

        If reg64 Then
            RegCreateKeyEx(hKey, lpszSubKey, 0, Nothing, 0, KEY_ALL_ACCESS + KEY_WOW64_64KEY, tSA, phkResult, lpdwDisposition)
        ElseIf reg32 Then
            RegCreateKeyEx(hKey, lpszSubKey, 0, Nothing, 0, KEY_ALL_ACCESS + KEY_WOW64_32KEY, tSA, phkResult, lpdwDisposition)
        Else
            RegCreateKeyEx(hKey, lpszSubKey, 0, Nothing, 0, KEY_ALL_ACCESS, tSA, phkResult, lpdwDisposition)
        End If

        ' With Nothing as the data and 0 as the size, the value is created with no data bytes.
        lRetVal = RegSetValueEx(phkResult, sSetValue, 0, REG_NONE, Nothing, 0)

        'release the handle before back to caller regardless if sucess or not.
        RegCloseKey(phkResult)

        If lRetVal = ERROR_SUCCESS Then
            CreateRegNoneValue = True
        Else
            CreateRegNoneValue = False
        End If

        Exit Function

ErrHandler:    'Gets executed ONLY when an error occurs.
        CreateRegNoneValue = False
        Exit Function


    End Function


    ''' <summary>
    ''' This reads a string value in two queries: the first gets the stored size in bytes, and the
    ''' second reads into a buffer of that size. Any query failure returns szDefault. The open
    ''' result is not checked, so the outcome rests on the queries alone.
    ''' </summary>
    Public Function GetRegValue(ByVal hKey As IntPtr, ByVal lpszSubKey As String, ByVal szKey As String, ByVal szDefault As String, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As String
        ' returns a string when given a key

        On Error GoTo ErrHandler

        Dim lRetVal As Integer
        Dim hKeyR As IntPtr
        Dim lRetDataSize As Integer
        Dim Value As String

        'This API OPENS an existing Key (no creation)

        If reg64 Then
            RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE + KEY_WOW64_64KEY, hKeyR)
        ElseIf reg32 Then
            RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE + KEY_WOW64_32KEY, hKeyR)
        Else
            RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE, hKeyR)
        End If

        ' No buffer is passed, so this call only fills lRetDataSize with the byte count.
        lRetVal = RegQueryValueEx(hKeyR, szKey, 0, 0, Nothing, lRetDataSize)

        If lRetVal = ERROR_SUCCESS Then

            ' Space(n) allocates n characters, which is twice the n bytes the data needs. An
            ' 8-byte "abc" gets an 8-character buffer.
            Value = Space(lRetDataSize)
            lRetVal = RegQueryValueEx(hKeyR, szKey, 0, 0, Value, lRetDataSize)

            'release the handle before back to caller regardless if sucess or not.
            RegCloseKey(hKeyR)

            ' Halving the byte count and removing the terminator gives the text length: 8 / 2 - 1
            ' = 3 keeps "abc". An empty string stored as 2 bytes gives 0. A value stored with 0
            ' bytes gives -1, which makes Left throw, so ErrHandler returns "".
            If lRetVal = ERROR_SUCCESS Then
                'Return ONLY the data inside Value and NOT the whole string.
                ' Take the left part restricted to the sie -1 to remove the null terminator char
                GetRegValue = Left(Value, lRetDataSize / 2 - 1)
            Else
                GetRegValue = szDefault
            End If

        Else
            'release the handle before back to caller regardless if sucess or not.
            RegCloseKey(hKeyR)
            GetRegValue = szDefault
        End If

        Exit Function

' This path returns "" rather than szDefault.
ErrHandler:    'Gets executed ONLY when an error occurs.
        GetRegValue = ""
        Exit Function

    End Function

    ''' <summary>
    ''' This starts from dwDefault and overwrites it only when both the open and the query succeed.
    ''' Unlike the string readers, it opens with KEY_READ and checks the open result.
    ''' </summary>
    Public Function GetDword(ByVal hKey As IntPtr, ByVal lpszSubKey As String, ByVal strValue As String, Optional ByVal dwDefault As Integer = 0, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Integer
        Dim Value As Integer
        Dim dwRet As Integer
        Dim hKeyR As IntPtr

        GetDword = dwDefault

        If reg64 Then
            dwRet = RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_READ + KEY_WOW64_64KEY, hKeyR)
        ElseIf reg32 Then
            dwRet = RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_READ + KEY_WOW64_32KEY, hKeyR)
        Else
            dwRet = RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_READ, hKeyR)
        End If

        If dwRet = ERROR_SUCCESS Then
            ' The literals 4 reach the ByRef type and size parameters as temporaries. A value
            ' longer than 4 bytes fails with ERROR_MORE_DATA, and dwDefault stays. The type is not
            ' checked, so a 4-byte REG_BINARY value is also returned as an Integer.
            dwRet = RegQueryValueExBin(hKeyR, strValue, 0, 4, Value, 4)
            If dwRet = ERROR_SUCCESS Then
                GetDword = Value
            End If
            dwRet = RegCloseKey(hKeyR)
        End If

    End Function

    ''' <summary>
    ''' This creates or opens the key and stores dwValue as a 4-byte REG_DWORD. It returns True only
    ''' when RegSetValueEx succeeds.
    ''' </summary>
    Public Function SetRegDWORD(ByVal hKey As IntPtr, ByVal lpszSubKey As String, ByVal sSetValue As String, ByVal dwValue As Integer, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean
        ' RegCreateKeyEx and RegSetValueEx

        On Error GoTo ErrHandler

        Dim lpdwDisposition As Integer
        Dim phkResult As IntPtr
        Dim tSA As SECURITY_ATTRIBUTES
        Dim lRetVal As Integer

        'RegCreateKeyEx will OPEN an existing Key if it already exists, or CREATE if it does not.

        If reg64 Then
            RegCreateKeyEx(hKey, lpszSubKey, 0, "", 0, KEY_ALL_ACCESS + KEY_WOW64_64KEY, tSA, phkResult, lpdwDisposition)
        ElseIf reg32 Then
            RegCreateKeyEx(hKey, lpszSubKey, 0, "", 0, KEY_ALL_ACCESS + KEY_WOW64_32KEY, tSA, phkResult, lpdwDisposition)
        Else
            RegCreateKeyEx(hKey, lpszSubKey, 0, "", 0, KEY_ALL_ACCESS, tSA, phkResult, lpdwDisposition)
        End If

        lRetVal = RegSetDWORDValueEx(phkResult, sSetValue, 0, REG_DWORD, dwValue, 4)

        'release the handle before back to caller regardless if sucess or not.
        RegCloseKey(phkResult)

        If lRetVal = ERROR_SUCCESS Then
            SetRegDWORD = True
        Else
            SetRegDWORD = False
        End If

        Exit Function

ErrHandler:    'Gets executed ONLY when an error occurs.
        SetRegDWORD = False
        Exit Function


    End Function


    ''' <summary>
    ''' The key is reached through RegCreateKeyEx with only KEY_SET_VALUE, so a missing subkey is
    ''' created before the delete is tried.
    ''' </summary>
    Public Function DeleteRegValueKeySetValueOnly(ByVal hKey As IntPtr, ByVal lpszSubKey As String, ByVal sValueName As String, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean
        ' RegCreateKeyEx to Open the key chosen then RegDeleteValue to delete ONLY the value

        On Error GoTo ErrHandler

        Dim lRetVal As Integer
        Dim lpdwDisposition As Integer
        Dim phkResult As IntPtr
        Dim tSA As SECURITY_ATTRIBUTES


        'RegCreateKeyEx will OPEN an existing Key if it already exists, or CREATE if it does not.

        If reg64 Then
            RegCreateKeyEx(hKey, lpszSubKey, 0, "", 0, KEY_SET_VALUE + KEY_WOW64_64KEY, tSA, phkResult, lpdwDisposition)
        ElseIf reg32 Then
            RegCreateKeyEx(hKey, lpszSubKey, 0, "", 0, KEY_SET_VALUE + KEY_WOW64_32KEY, tSA, phkResult, lpdwDisposition)
        Else
            RegCreateKeyEx(hKey, lpszSubKey, 0, "", 0, KEY_SET_VALUE, tSA, phkResult, lpdwDisposition)
        End If

        lRetVal = RegDeleteValue(phkResult, sValueName)

        'release the handle before back to caller regardless if sucess or not.
        RegCloseKey(phkResult)

        ' A value that is already absent counts as deleted, so repeated calls keep returning True.
        If lRetVal = ERROR_SUCCESS Or lRetVal = ERROR_FILE_NOT_FOUND Then
            DeleteRegValueKeySetValueOnly = True
        Else
            DeleteRegValueKeySetValueOnly = False
        End If

        Exit Function


ErrHandler:    'Gets executed ONLY when an error occurs.
        DeleteRegValueKeySetValueOnly = False
        Exit Function

    End Function

    ''' <summary>
    ''' This finds the value by enumerating the key's values and comparing names without regard to
    ''' case, rather than querying by name. On a match it reports the type through lpType and, for
    ''' REG_SZ or REG_EXPAND_SZ, the data through szValue. lpType is passed to every enumeration
    ''' call, so its value belongs to szValueName only when True comes back.
    ''' </summary>
    Public Function IsRegistryValueExists(ByVal hKey As IntPtr, ByVal lpszSubKey As String, ByVal szValueName As String, Optional ByRef lpType As Integer = 0, Optional ByRef szValue As String = "", Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean

        Dim bKeyExists As Boolean = False
        Dim dwNameLen As Integer
        Dim dwRet As Integer
        Dim dwIndex As Integer
        Dim szName As Text.StringBuilder

        Dim hKeyR As IntPtr

        If reg64 Then
            dwRet = RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE + KEY_WOW64_64KEY, hKeyR)
        ElseIf reg32 Then
            dwRet = RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE + KEY_WOW64_32KEY, hKeyR)
        Else
            dwRet = RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE, hKeyR)
        End If


        If dwRet = ERROR_SUCCESS Then

            dwIndex = 0

            ' The buffer holds up to 16383 name characters and is reused for every index.
            szName = New StringBuilder(MAX_VALUE_NAME)


            Do
                ' RegEnumValue overwrites dwNameLen with the name's length, so it is reset to the
                ' buffer size before each call.
                dwNameLen = MAX_VALUE_NAME
                ' Passing Nothing as the data and 0 as the size makes this call return only the
                ' name and type.
                dwRet = RegEnumValue(hKeyR, dwIndex, szName, dwNameLen, 0, lpType, Nothing, 0)

                ' The loop ends either past the last value or on any other error; in both cases
                ' bKeyExists stays False.
                If dwRet = ERROR_NO_MORE_ITEMS Then
                    Exit Do
                ElseIf dwRet <> ERROR_SUCCESS Then
                    Exit Do
                End If


                ' Left trims the buffer to the reported length, and UCase on both sides makes
                ' "Foo" match "FOO".
                If UCase(Left(szName.ToString, dwNameLen)) = UCase(szValueName) Then
                    bKeyExists = True

                    ' For string types, a first call with a zero-capacity data buffer is expected
                    ' to return ERROR_MORE_DATA with dwDataLen set to the needed byte count.
                    ' Capacity is set to that count in characters, which is at least twice enough,
                    ' and the call is repeated. If the first call does not return ERROR_MORE_DATA,
                    ' szValue keeps whatever the caller passed in.
                    If lpType = REG_SZ Or lpType = REG_EXPAND_SZ Then
                        Dim dwDataLen As Integer = 0
                        Dim szDataBuf As New Text.StringBuilder(0)

                        dwNameLen = MAX_VALUE_NAME
                        dwRet = RegEnumValue(hKeyR, dwIndex, szName, dwNameLen, 0, lpType, szDataBuf, dwDataLen)
                        If dwRet = ERROR_MORE_DATA Then
                            szDataBuf.Capacity = dwDataLen

                            dwNameLen = MAX_VALUE_NAME
                            dwRet = RegEnumValue(hKeyR, dwIndex, szName, dwNameLen, 0, lpType, szDataBuf, dwDataLen)

                            szValue = szDataBuf.ToString
                        End If

                    End If

                    ' The search stops at the first match, and True is returned even if fetching
                    ' the data did not succeed.
                    Exit Do
                End If

                dwIndex = dwIndex + 1
            Loop

            ' The handle is closed only in this branch, because a failed open produced nothing to
            ' close.
            RegCloseKey(hKeyR)
        End If

        Return bKeyExists
    End Function

    ''' <summary>
    ''' This opens or creates the destination subkey with full access, then copies the source
    ''' subtree into it with SHCopyKey. There is no WOW64 flag, so the default view is used. It
    ''' returns True only when both steps succeed, and the destination handle is closed either way.
    ''' </summary>
    Public Function RegistryCopyKey(ByVal hKeySrc As IntPtr, ByVal szSrcSubKey As String, ByVal hKeyDest As IntPtr, ByVal szDestSubKey As String) As Boolean
        Dim bRet As Boolean = False
        Dim dwDisp As Integer
        Dim tSA As SECURITY_ATTRIBUTES
        Dim hKeySub As IntPtr
        Dim dwRet As Integer

        dwRet = RegCreateKeyEx(hKeyDest, szDestSubKey, 0, "", 0, KEY_ALL_ACCESS, tSA, hKeySub, dwDisp)

        If dwRet = ERROR_SUCCESS Then 'Success
            dwRet = SHCopyKey(hKeySrc, szSrcSubKey, hKeySub, 0)
            If dwRet = ERROR_SUCCESS Then
                bRet = True
            End If

            RegCloseKey(hKeySub)
        End If


        Return bRet
    End Function

    Public Function IsRegistryKeyExists(ByVal hKey As IntPtr, ByVal lpszSubKey As String, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean
        ' RegOpenKeyEx

        Dim lRetVal As Integer
        Dim bRetVal As Boolean = False
        Dim hKeyR As IntPtr

        If reg64 Then
            lRetVal = RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE + KEY_WOW64_64KEY, hKeyR)
        ElseIf reg32 Then
            lRetVal = RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE + KEY_WOW64_32KEY, hKeyR)
        Else
            lRetVal = RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE, hKeyR)
        End If


        ' Only ERROR_FILE_NOT_FOUND means absent. Any other result, such as ERROR_ACCESS_DENIED, is
        ' reported as existing.
        If lRetVal <> ERROR_FILE_NOT_FOUND Then
            bRetVal = True
        End If

        ' The handle is closed only if the open produced a non-zero handle.
        If hKeyR <> IntPtr.Zero Then
            RegCloseKey(hKeyR)
        End If

        Return bRetVal
    End Function

    ''' <summary>
    ''' This saves a subtree to a hive file. It deletes any existing file first, opens the key with
    ''' KEY_READ, enables SeBackupPrivilege on the process token, saves, then disables the
    ''' privilege. A SetPrivilege result of 0 is treated as success. It returns True only when the
    ''' save call succeeds.
    ''' </summary>
    Public Function RegistrySaveKey(ByVal hKey As IntPtr, ByVal lpszSubKey As String, ByVal lpFile As String, Optional ByVal SaveFlag As Integer = REG_OPTION_NON_VOLATILE, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean

        Dim rc As Boolean

        Dim hKeyR As IntPtr
        Dim lRetVal As Integer
        Dim bRetVal As Boolean = False
        Dim hToken As IntPtr

        If IO.File.Exists(lpFile) Then
            Try
                IO.File.Delete(lpFile)
            Catch
                ' If the old file cannot be deleted, control jumps to the final label and False is
                ' returned without touching the registry.
                GoTo ErrHandler
            End Try
        End If

        If reg64 Then
            lRetVal = RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_READ + KEY_WOW64_64KEY, hKeyR)
        ElseIf reg32 Then
            lRetVal = RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_READ + KEY_WOW64_32KEY, hKeyR)
        Else
            lRetVal = RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_READ, hKeyR)
        End If

        If lRetVal = ERROR_SUCCESS Then
            ' If OpenProcessToken fails, the Win32 error is placed in lRetVal and the save is
            ' skipped, leaving False.
            rc = m_Authorization.OpenProcessToken(Process.GetCurrentProcess().Handle, TOKEN_QUERY Or TOKEN_ADJUST_PRIVILEGES, hToken)
            If Not rc Then
                lRetVal = Err.LastDllError
            Else
                lRetVal = m_Authorization.SetPrivilege(hToken, "SeBackupPrivilege", True)

                If lRetVal = ERROR_SUCCESS Then


                    ' SaveFlag 0 uses RegSaveKey. Any other value, such as REG_LATEST_FORMAT, is
                    ' passed through as the RegSaveKeyEx flags.
                    If SaveFlag = REG_OPTION_NON_VOLATILE Then
                        lRetVal = RegSaveKey(hKeyR, lpFile, IntPtr.Zero)
                        If lRetVal = ERROR_SUCCESS Then
                            bRetVal = True
                        End If
                    Else
                        lRetVal = m_Reestr.RegSaveKeyEx(hKeyR, lpFile, 0, SaveFlag)
                        If lRetVal = ERROR_SUCCESS Then
                            bRetVal = True
                        End If
                    End If


                    ' The privilege is turned off only after it was turned on and the save was
                    ' tried. The result of turning it off does not change bRetVal.
                    lRetVal = m_Authorization.SetPrivilege(hToken, "SeBackupPrivilege", False)
                    If lRetVal <> 0 Then

                    End If
                End If
            End If

            ' Both handles are released here, in the branch where the key was opened. If the open
            ' failed, no token was opened either.
            If hToken <> IntPtr.Zero Then CloseHandle(hToken)

            If hKeyR <> IntPtr.Zero Then RegCloseKey(hKeyR)
        End If

ErrHandler:
        Return bRetVal

    End Function

    ''' <summary>
    ''' This restores a hive file over a key. It enables SeRestorePrivilege and then
    ''' SeBackupPrivilege, opens or creates the key with REG_OPTION_BACKUP_RESTORE, restores, and
    ''' turns both privileges off. It returns True only when both the open and RegRestoreKey
    ''' succeed.
    ''' </summary>
    Public Function RegistryRestoreKey(ByVal hKey As IntPtr, ByVal lpszSubKey As String, ByVal lpFile As String, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean

        Dim bRetVal As Boolean = False
        Dim rc As Boolean
        Dim lRetVal As Integer
        Dim hRestore As IntPtr, hToken As IntPtr
        Dim tSA As SECURITY_ATTRIBUTES
        Dim lpdwDisposition As Integer

        ' Exit Function returns the Boolean default, False, without touching the token or the
        ' registry.
        If Not IO.File.Exists(lpFile) Then Exit Function

        rc = m_Authorization.OpenProcessToken(Process.GetCurrentProcess().Handle, TOKEN_QUERY Or TOKEN_ADJUST_PRIVILEGES, hToken)
        If Not rc Then
            lRetVal = Err.LastDllError
        Else
            lRetVal = m_Authorization.SetPrivilege(hToken, "SeRestorePrivilege", True)
            If lRetVal = ERROR_SUCCESS Then
                lRetVal = m_Authorization.SetPrivilege(hToken, "SeBackupPrivilege", True)

                If lRetVal = ERROR_SUCCESS Then
                    If reg64 Then
                        lRetVal = RegCreateKeyEx(hKey, lpszSubKey, 0, "", REG_OPTION_BACKUP_RESTORE, KEY_ALL_ACCESS + KEY_WOW64_64KEY, tSA, hRestore, lpdwDisposition)
                    ElseIf reg32 Then
                        lRetVal = RegCreateKeyEx(hKey, lpszSubKey, 0, "", REG_OPTION_BACKUP_RESTORE, KEY_ALL_ACCESS + KEY_WOW64_32KEY, tSA, hRestore, lpdwDisposition)
                    Else
                        lRetVal = RegCreateKeyEx(hKey, lpszSubKey, 0, "", REG_OPTION_BACKUP_RESTORE, KEY_ALL_ACCESS, tSA, hRestore, lpdwDisposition)
                    End If
                    ' REG_FORCE_RESTORE lets the restore go ahead even while other handles to
                    ' subkeys are open. Existing values and subkeys of the key are replaced by the
                    ' file's contents. A key that cannot be opened is not restored, and the
                    ' privileges are still turned off below.
                    If lRetVal = ERROR_SUCCESS Then lRetVal = m_Reestr.RegRestoreKey(hRestore, lpFile, REG_FORCE_RESTORE)
                    ' After a failed open, lRetVal still holds the RegCreateKeyEx error, so this
                    ' test is False.
                    If lRetVal = ERROR_SUCCESS Then
                        bRetVal = True
                    End If

                    lRetVal = m_Authorization.SetPrivilege(hToken, "SeRestorePrivilege", False)
                    If lRetVal <> ERROR_SUCCESS Then

                    End If

                    lRetVal = m_Authorization.SetPrivilege(hToken, "SeBackupPrivilege", False)
                    If lRetVal <> ERROR_SUCCESS Then

                    End If
                End If
            End If
        End If

        If hToken <> IntPtr.Zero Then CloseHandle(hToken)
        ' hRestore is non-zero only if RegCreateKeyEx set it, so a restore that never reached the
        ' key has nothing to close here.
        If hRestore <> IntPtr.Zero Then RegCloseKey(hRestore)

        Return bRetVal
    End Function

    ''' <summary>
    ''' This deletes a key and everything under it. It first tries a direct delete, which works for
    ''' a key with no subkeys. Otherwise it opens the key and repeatedly takes the subkey at index
    ''' 0, recursing into it, because each deletion shifts the remaining subkeys down to index 0. It
    ''' then deletes the emptied key. err_text keeps the last failure message, even on paths that go
    ''' on to return True.
    ''' </summary>
    Public Function RegDelnodeRecurse(ByVal hKeyRoot As IntPtr, ByVal lpSubKey As String, ByRef err_text As String, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean

        Dim szSubPath As String
        Dim dwRtn As Integer
        Dim hKey As IntPtr
        Dim dwLenName As Integer
        Dim AccessFlag As Integer = 0

        If reg64 Then
            ' AccessFlag is both the samDesired passed to RegDeleteKeyEx and the bit Or'd into
            ' KEY_READ, so every level works in the same WOW64 view.
            AccessFlag = KEY_WOW64_64KEY
        ElseIf reg32 Then
            AccessFlag = KEY_WOW64_32KEY
        End If


        hKey = IntPtr.Zero

        dwRtn = RegDeleteKeyEx(hKeyRoot, lpSubKey, AccessFlag, 0)

        If dwRtn <> ERROR_SUCCESS Then 'Error in deleting key
            err_text = "RegDeleteKeyEx Error " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRtn)
        Else
            ' The direct delete worked, meaning there were no subkeys, so no enumeration is
            ' needed.
            Return True
        End If

        dwRtn = RegOpenKeyEx(hKeyRoot, lpSubKey, 0, KEY_READ Or AccessFlag, hKey)


        If dwRtn <> ERROR_SUCCESS Then 'Error in open an existing key
            err_text = "RegOpenKeyEx Error " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRtn)
            ' A key that cannot be found has nothing left to delete, so this counts as success,
            ' though err_text has already been set.
            If dwRtn = ERROR_FILE_NOT_FOUND Then
                Return True
            End If
            Return False
        End If


        ' The trailing backslash lets each child path be built by appending its name. For example,
        ' "Software\App" becomes "Software\App\" and then "Software\App\Sub".
        If Right(lpSubKey, 1) <> "\" Then
            lpSubKey = lpSubKey & "\"
        End If

        dwLenName = MAX_KEY_LENGTH 'MSDN recommends only 255 character/byte limit for key name

        ' The buffer holds MAX_KEY_LENGTH null characters. dwLenName receives the returned name
        ' length, and Left later trims the buffer to it.
        Dim szBuf As String = StrDup(MAX_KEY_LENGTH, Chr(0)) 'fill in buffer with 255 null characters 

        dwRtn = RegEnumKeyEx(hKey, 0, szBuf, dwLenName, 0, Nothing, 0, New m_TimeDate.FILETIME)


        ' If the first enumeration fails, err_text is set but the final delete is still attempted
        ' below.
        If dwRtn = ERROR_SUCCESS Then
            Do
                szBuf = Left(szBuf, dwLenName)

                szSubPath = lpSubKey & szBuf

                Dim rc As Boolean
                ' The recursion uses the full path from hKeyRoot, not a path relative to hKey, so
                ' each level opens its own handle. The first failing child stops the loop.
                rc = RegDelnodeRecurse(hKeyRoot, szSubPath, err_text, reg64, reg32)
                If Not rc Then
                    Exit Do
                End If

                ' The length and buffer are reset because the previous call overwrote both.
                dwLenName = MAX_KEY_LENGTH
                szBuf = StrDup(MAX_KEY_LENGTH, Chr(0)) 'in case buf got changed, reassign a fresh 255 NULL characters 

                dwRtn = RegEnumKeyEx(hKey, 0, szBuf, dwLenName, 0, Nothing, 0, New m_TimeDate.FILETIME)

                ' The normal end is ERROR_NO_MORE_ITEMS, which also writes err_text here. The
                ' function can still return True afterwards with that message in err_text.
                If dwRtn <> ERROR_SUCCESS Then
                    err_text = "RegEnumKeyEx Error " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRtn)
                    Exit Do
                End If
            Loop
        Else
            err_text = "RegEnumKeyEx Error " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRtn)
        End If

        ' This removes the backslash added above, so the final delete names the key exactly as it
        ' was passed in.
        lpSubKey = Left(lpSubKey, Len(lpSubKey) - 1)

        RegCloseKey(hKey)

        ' By now the subkeys are gone, unless a recursive call failed, in which case this delete
        ' reports the failure.
        dwRtn = RegDeleteKeyEx(hKeyRoot, lpSubKey, AccessFlag, 0)

        If dwRtn <> ERROR_SUCCESS Then 'Error in deleting key
            err_text = "RegDeleteKeyEx Error " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRtn)
        Else
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' This makes a single RegDeleteKeyEx call in the chosen view, so a key with subkeys is not
    ''' deleted. Unlike RegDelnodeRecurse, an absent key returns False.
    ''' </summary>
    Public Function RegDelKeyNoRecurse(ByVal hKeyRoot As IntPtr, ByVal lpSubKey As String, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean
        Dim AccessFlag As Integer = 0

        If reg64 Then
            AccessFlag = KEY_WOW64_64KEY
        ElseIf reg32 Then
            AccessFlag = KEY_WOW64_32KEY
        End If

        If RegDeleteKeyEx(hKeyRoot, lpSubKey, AccessFlag, 0) <> ERROR_SUCCESS Then
            Return False
        End If

        Return True
    End Function

    'Function to create a registry key. Does nothing if already exists
    Public Function CreateRegistryKey(ByVal hKey As IntPtr, ByVal lpszSubKey As String, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean
        ' RegCreateKeyEx


        Dim lpdwDisposition As Integer
        Dim phkResult As IntPtr
        Dim tSA As SECURITY_ATTRIBUTES
        Dim lRetVal As Integer

        'RegCreateKeyEx will OPEN an existing Key if it already exists, or CREATE if it does not.
        If reg64 Then
            lRetVal = RegCreateKeyEx(hKey, lpszSubKey, 0, Nothing, 0, KEY_ALL_ACCESS + KEY_WOW64_64KEY, tSA, phkResult, lpdwDisposition)
        ElseIf reg32 Then
            lRetVal = RegCreateKeyEx(hKey, lpszSubKey, 0, Nothing, 0, KEY_ALL_ACCESS + KEY_WOW64_32KEY, tSA, phkResult, lpdwDisposition)
        Else
            lRetVal = RegCreateKeyEx(hKey, lpszSubKey, 0, Nothing, 0, KEY_ALL_ACCESS, tSA, phkResult, lpdwDisposition)
        End If
        'release the handle before back to caller regardless if sucess or not.
        RegCloseKey(phkResult)

        ' The disposition is ignored, so a newly created key and an already existing key both
        ' return True.
        If lRetVal = ERROR_SUCCESS Then
            CreateRegistryKey = True
        Else
            CreateRegistryKey = False
        End If

    End Function


    ''' <summary>
    ''' This stores the byte array as REG_BINARY with cbData equal to its length, so an empty array
    ''' is written with size 0. Passing Nothing throws at value.Length and returns False through
    ''' ErrHandler.
    ''' </summary>
    Public Function SetRegBINARY(ByVal hKey As IntPtr, ByVal lpszSubKey As String, ByVal sSetValue As String, ByVal value As Byte(), Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean
        ' RegCreateKeyEx and RegSetValueEx

        On Error GoTo ErrHandler

        Dim lpdwDisposition As Integer

        Dim phkResult As IntPtr
        Dim tSA As SECURITY_ATTRIBUTES
        Dim lRetVal As Integer

        'RegCreateKeyEx will OPEN an existing Key if it already exists, or CREATE if it does not.
        If reg64 Then
            RegCreateKeyEx(hKey, lpszSubKey, 0, "", 0, KEY_ALL_ACCESS + KEY_WOW64_64KEY, tSA, phkResult, lpdwDisposition)
        ElseIf reg32 Then
            RegCreateKeyEx(hKey, lpszSubKey, 0, "", 0, KEY_ALL_ACCESS + KEY_WOW64_32KEY, tSA, phkResult, lpdwDisposition)
        Else
            RegCreateKeyEx(hKey, lpszSubKey, 0, "", 0, KEY_ALL_ACCESS, tSA, phkResult, lpdwDisposition)
        End If


        lRetVal = RegSetBINARYValueEx(phkResult, sSetValue, 0, REG_BINARY, value, value.Length)
        'release the handle before back to caller regardless if sucess or not.
        RegCloseKey(phkResult)

        If lRetVal = ERROR_SUCCESS Then
            SetRegBINARY = True
        Else
            SetRegBINARY = False
        End If

        Exit Function

ErrHandler:
        SetRegBINARY = False
        Exit Function

    End Function

    ''' <summary>
    ''' This reads a value's raw bytes in two queries: the first gets the byte count, and the second
    ''' fills an array of exactly that size. The type is not checked, so a REG_DWORD comes back as
    ''' its 4 bytes. Any query failure returns lpDefaultData.
    ''' </summary>
    Public Function GetRegBINARY(ByVal hKey As IntPtr, ByVal lpszSubKey As String, ByVal szKey As String, ByVal lpDefaultData As Byte(), Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Byte()
        ' returns an array of bytes when given a key

        Dim lRetVal As Integer
        Dim hR As IntPtr
        Dim lRetDataSize As Integer
        Dim Value() As Byte
        Value = New Byte() {}


        'This API OPENS an existing Key (no creation)
        If reg64 Then
            RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE + KEY_WOW64_64KEY, hR)
        ElseIf reg32 Then
            RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE + KEY_WOW64_32KEY, hR)
        Else
            RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE, hR)

        End If

        lRetVal = RegQueryValueEx(hR, szKey, 0, 0, Nothing, lRetDataSize)
        If lRetVal = ERROR_SUCCESS Then
            ' With size 0 the second query is skipped. lRetVal still holds the first success, so
            ' the empty array from the start is returned rather than the default.
            If lRetDataSize > 0 Then
                ReDim Value(0 To lRetDataSize - 1)
                lRetVal = RegQueryValueExBINARY(hR, szKey, 0, 0, Value(0), lRetDataSize)
            End If

            RegCloseKey(hR)

            If lRetVal = ERROR_SUCCESS Then
                GetRegBINARY = Value
            Else
                'Return default Data
                GetRegBINARY = lpDefaultData
            End If
        Else
            'release the handle before back to caller regardless if sucess or not.
            RegCloseKey(hR)
            GetRegBINARY = lpDefaultData

        End If

    End Function


    ''' <summary>
    ''' This returns True only when the value exists and its data length is 0, the state
    ''' CreateRegNoneValue produces. A missing key or value returns False. The type is not checked,
    ''' so any zero-length value counts.
    ''' </summary>
    Public Function IsRegNONEEmpty(ByVal hKey As IntPtr, ByVal lpszSubKey As String, ByVal szKey As String, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean

        Dim lRetVal As Integer
        Dim hR As IntPtr
        Dim lRetDataSize As Integer

        'This API OPENS an existing Key (no creation)
        If reg64 Then
            RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE + KEY_WOW64_64KEY, hR)
        ElseIf reg32 Then
            RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE + KEY_WOW64_32KEY, hR)
        Else
            RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE, hR)
        End If

        lRetVal = RegQueryValueEx(hR, szKey, 0, 0, Nothing, lRetDataSize)
        If lRetVal = ERROR_SUCCESS Then
            RegCloseKey(hR)
            Return (lRetDataSize = 0)
        Else
            RegCloseKey(hR)
            Return False
        End If

    End Function

    ''' <summary>
    ''' There is no single rename call here, so this copies the value under the new name and then
    ''' deletes the old one. Only REG_SZ values are handled; a REG_EXPAND_SZ value returns False. If
    ''' IsRegistryValueExists did not fetch the data, sValue stays "" and that is what gets written.
    ''' </summary>
    Public Function RenameRegValue(ByVal hKey As IntPtr, ByVal lpszSubKey As String, ByVal sOldValueName As String, ByVal sNewValueName As String, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean

        ' This function is not that fast really.
        'I don't think there is an Api that directly renames a value.

        Dim lpType As Integer
        Dim sValue As String = ""

        If IsRegistryValueExists(hKey, lpszSubKey, sOldValueName, lpType, sValue, reg64, reg32) Then
            If lpType = REG_SZ Then

                ' Once the new value is written, True is returned whatever the delete reports.
                If SetRegValue(hKey, lpszSubKey, sNewValueName, sValue, reg64, reg32) Then
                    'If successful then delete the other one completely.
                    DeleteRegValueKeySetValueOnly(hKey, lpszSubKey, sOldValueName, reg64, reg32)
                    Return True
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' This copy-then-delete works only for REG_DWORD values. The type comes from the enumeration,
    ''' and the data is read again with GetDword.
    ''' </summary>
    Public Function RenameRegValueDWORD(ByVal hKey As IntPtr, ByVal lpszSubKey As String, ByVal sOldValueName As String, ByVal sNewValueName As String, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean

        ' This function is not that fast really.
        'I don't think there is an Api that directly renames a value.

        Dim lpType As Integer
        Dim dwData As Integer
        Dim sValue As String = ""

        If IsRegistryValueExists(hKey, lpszSubKey, sOldValueName, lpType, sValue, reg64, reg32) Then
            If lpType = REG_DWORD Then
                ' The default of 1 is what gets copied if this read fails after the type check
                ' succeeded.
                dwData = GetDword(hKey, lpszSubKey, sOldValueName, 1, reg64, reg32)

                If SetRegDWORD(hKey, lpszSubKey, sNewValueName, dwData, reg64, reg32) Then
                    'If successful then delete the other one completely.
                    DeleteRegValueKeySetValueOnly(hKey, lpszSubKey, sOldValueName, reg64, reg32)
                    Return True
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' OpenSubKey opens read-only and returns Nothing for a missing key. Using tolerates Nothing.
    ''' Exceptions from OpenSubKey are not caught here.
    ''' </summary>
    Public Function RegKeyExists_Net(ByVal Key As RegistryKey, ByVal SubKey As String) As Boolean
        Using RegKey As RegistryKey = Key.OpenSubKey(SubKey)
            Return RegKey IsNot Nothing
        End Using
    End Function
    ''' <summary>
    ''' keyName must be a full path starting with a root name, such as
    ''' "HKEY_CURRENT_USER\Software\App". With a default of Nothing, a missing key and a missing
    ''' value both give False.
    ''' </summary>
    Public Function RegValueExists_Net(ByVal keyName As String, ByVal valueName As String) As Boolean
        Return Not IsNothing(My.Computer.Registry.GetValue(keyName, valueName, Nothing))
    End Function
    Public Function RegDeleteValueKeySetValueOnly_Net(ByVal Key As RegistryKey, ByVal SubKey As String, ByVal valueName As String, Optional ByRef errText As String = Nothing) As Boolean
        Try
            ' DeleteValue is called with throwOnMissingValue False, so an absent value succeeds. A
            ' missing subkey makes OpenSubKey return Nothing, and the resulting exception is
            ' reported through errText.
            Key.OpenSubKey(SubKey, RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.SetValue).DeleteValue(valueName, False)
            Return True
        Catch
            errText = Err.Number.ToString() & " (" & Err.Description & ")"
            Return False
        End Try
    End Function
    Public Function RegGetValueKind_Net(ByVal Key As RegistryKey, ByVal SubKey As String, ByVal valueName As String, ByRef valueKind As RegistryValueKind, Optional ByRef errText As String = Nothing) As Boolean
        Try
            ' GetValueKind throws for a missing value, and a missing subkey throws on Nothing.
            ' Both end in the Catch and return False.
            valueKind = Key.OpenSubKey(SubKey).GetValueKind(valueName)
            Return True
        Catch
            errText = Err.Number.ToString() & " (" & Err.Description & ")"
            Return False
        End Try
    End Function
    ''' <summary>
    ''' This returns defaultValue for a missing key, a missing value, a kind other than DWord, or
    ''' any exception. Only a DWord value is converted and returned.
    ''' </summary>
    Public Function RegGetDword_Net(ByVal Key As RegistryKey, ByVal SubKey As String, ByVal valueName As String, Optional ByVal defaultValue As Integer = 0) As Integer
        Try
            Using RegKey As RegistryKey = Key.OpenSubKey(SubKey)
                If RegKey Is Nothing Then
                    Return defaultValue
                End If
                Dim obj As Object = RegKey.GetValue(valueName)
                If obj Is Nothing Then
                    Return defaultValue
                End If
                If RegKey.GetValueKind(valueName) = RegistryValueKind.DWord Then
                    Return CInt(obj)
                End If
                Return defaultValue
            End Using
        Catch
            Return defaultValue
        End Try
    End Function
    Public Function RegSetDword_Net(ByVal Key As RegistryKey, ByVal SubKey As String, ByVal valueName As String, ByVal value As Integer) As Boolean
        Try
            ' CreateSubKey opens the subkey writable, or creates it, before the value is written
            ' as DWord.
            Using RegKey As RegistryKey = Key.CreateSubKey(SubKey)
                RegKey.SetValue(valueName, value, RegistryValueKind.DWord)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' This uses the same fallbacks as RegGetDword_Net, but accepts only Binary values, which
    ''' GetValue returns as Byte().
    ''' </summary>
    Public Function RegGetBinary_Net(ByVal Key As RegistryKey, ByVal SubKey As String, ByVal valueName As String, Optional ByVal defaultValue As Byte() = Nothing) As Byte()
        Try
            Using RegKey As RegistryKey = Key.OpenSubKey(SubKey)
                If RegKey Is Nothing Then
                    Return defaultValue
                End If
                Dim obj As Object = RegKey.GetValue(valueName)
                If obj Is Nothing Then
                    Return defaultValue
                End If
                If RegKey.GetValueKind(valueName) = RegistryValueKind.Binary Then
                    Return DirectCast(obj, Byte())
                End If
                Return defaultValue
            End Using
        Catch
            Return defaultValue
        End Try
    End Function
    Public Function RegSetBinary_Net(ByVal Key As RegistryKey, ByVal SubKey As String, ByVal valueName As String, ByVal value As Byte()) As Boolean
        Try
            ' The array is stored with the Binary kind. Passing Nothing makes SetValue throw,
            ' which returns False.
            Using RegKey As RegistryKey = Key.CreateSubKey(SubKey)
                RegKey.SetValue(valueName, value, RegistryValueKind.Binary)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' This accepts String and ExpandString values and otherwise returns defaultValue. GetValue is
    ''' called without RegistryValueOptions.DoNotExpandEnvironmentNames, so ExpandString data comes
    ''' back with environment variables already expanded.
    ''' </summary>
    Public Function RegGetValue_Net(ByVal Key As RegistryKey, ByVal SubKey As String, ByVal valueName As String, Optional ByVal defaultValue As String = Nothing) As String
        Try
            Using RegKey As RegistryKey = Key.OpenSubKey(SubKey)
                If RegKey Is Nothing Then
                    Return defaultValue
                End If
                Dim obj As Object = RegKey.GetValue(valueName)
                If obj Is Nothing Then
                    Return defaultValue
                End If
                If RegKey.GetValueKind(valueName) = RegistryValueKind.String Or RegKey.GetValueKind(valueName) = RegistryValueKind.ExpandString Then
                    Return CStr(obj)
                End If
                Return defaultValue
            End Using
        Catch
            Return defaultValue
        End Try
    End Function
    Public Function RegSetValue_Net(ByVal Key As RegistryKey, ByVal SubKey As String, ByVal valueName As String, ByVal value As String) As Boolean
        Try
            Using RegKey As RegistryKey = Key.CreateSubKey(SubKey)
                ' The String kind stores REG_SZ, the managed counterpart of SetRegValue.
                RegKey.SetValue(valueName, value, RegistryValueKind.String)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function
    Public Function RegSetValueExpandSZ_Net(ByVal Key As RegistryKey, ByVal SubKey As String, ByVal valueName As String, ByVal value As String) As Boolean
        Try
            Using RegKey As RegistryKey = Key.CreateSubKey(SubKey)
                ' The ExpandString kind stores REG_EXPAND_SZ, the managed counterpart of
                ' SetRegValueExpandSZ.
                RegKey.SetValue(valueName, value, RegistryValueKind.ExpandString)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' This returns -1 when Policy is missing, not binary or empty. Otherwise it returns the first
    ''' byte, 0 to 255; for example, bytes {1,0,0,0} give 1.
    ''' </summary>
    Public Function GetDriverSigningValue() As Integer
        Dim val As Integer = -1
        Dim obj As Object = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Driver Signing", "Policy", Nothing)

        If IsNothing(obj) Then Return val

        If TypeOf obj Is Byte() Then
            Dim byt As Byte() = CType(obj, Byte())

            If UBound(byt) >= 0 Then val = byt(0)
        End If

        Return val

    End Function
    ''' <summary>
    ''' This maps the four matched root handles to their full names. Any other handle, including
    ''' HKEY_CURRENT_CONFIG, gives "".
    ''' </summary>
    Function GetRegRootKeyString(ByVal hKey As IntPtr) As String
        Select Case hKey

            Case HKEY_CLASSES_ROOT
                Return "HKEY_CLASSES_ROOT"

            Case HKEY_CURRENT_USER
                Return "HKEY_CURRENT_USER"

            Case HKEY_LOCAL_MACHINE
                Return "HKEY_LOCAL_MACHINE"

            Case HKEY_USERS
                Return "HKEY_USERS"

        End Select
        Return ""
    End Function
    ''' <summary>
    ''' This builds a root-prefixed path such as "MACHINE\Software\App" for HKEY_LOCAL_MACHINE and
    ''' "Software\App". For an unmatched root the subkey is dropped as well and "" is returned.
    ''' </summary>
    Public Function GetRegEntryString(ByVal hKey As IntPtr, ByVal sSubKey As String) As String
        Dim subs As String = ""
        Select Case hKey

            Case HKEY_CLASSES_ROOT
                subs = "CLASSES_ROOT\" & sSubKey

            Case HKEY_CURRENT_USER
                subs = "CURRENT_USER\" & sSubKey

            Case HKEY_LOCAL_MACHINE
                subs = "MACHINE\" & sSubKey

            Case HKEY_USERS
                subs = "USERS\" & sSubKey

        End Select

        Return subs
    End Function

    Public Function GetRegKeyParentString(ByVal sKey As String) As String
        Dim sKeyParent As String = ""
        ' Splitting on backslash drops empty pieces, so doubled or trailing separators disappear.
        ' The result joins every piece but the last: "HKLM\Software\App\" gives "HKLM\Software",
        ' and a single segment or "" gives "".
        Dim ar As String() = sKey.Split(New String() {"\"}, StringSplitOptions.RemoveEmptyEntries)
        Dim intIndex As Integer

        If UBound(ar) > 0 Then
            For intIndex = 0 To UBound(ar) - 1
                If sKeyParent <> "" Then
                    sKeyParent = sKeyParent + "\" + ar(intIndex)
                Else
                    sKeyParent = ar(intIndex)
                End If
            Next
        End If

        Return sKeyParent

    End Function

    ''' <summary>
    ''' Функция преобразует строку, состоящую из шестнадцатеричных символов
    '''  в массив байтов
    ''' 00,00,00,00 - запятой разделяется каждый байт
    ''' моделируется данными, полученными из регистра командой reg query ...
    ''' </summary>
    Public Function HexStringToByteArray(ByVal sHexString As String) As Byte()
        ' Each comma-separated piece is parsed as base 16, so "0a,ff" gives {10, 255}. An empty
        ' string yields an empty array. A piece that is not hex or is larger than ff makes
        ' Convert.ToByte throw, and nothing here catches it.
        Dim ar As String() = sHexString.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
        Dim ar1 = New Byte(UBound(ar)) {}
        Dim ind As Integer
        For ind = 0 To UBound(ar)
            ar1(ind) = Convert.ToByte(ar(ind), 16)
        Next
        Return ar1
    End Function

    Public Function ByteArrayToHexString(ByVal data As Byte()) As String
        ' This is the inverse of HexStringToByteArray. BitConverter gives "0A-FF", which becomes
        ' "0A,FF" with uppercase digits, and an empty array gives "".
        Return BitConverter.ToString(data).Replace("-", ",")
    End Function
End Module
