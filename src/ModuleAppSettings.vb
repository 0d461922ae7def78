' Sets the module's shared fields at startup: OS flags, the common application data folder and its
' settings.ini, the selected language folder, the install folder and version of
' SolmeNexModemConfig.exe, and a registry flag. LoadIniSettings must run before other code reads
' these fields, because they are set only there. It sets path_AppData and path_IniFile before it
' calls GetLanguagePath, which reads both. The install folder comes from the startup folder first,
' then from the Uninstall registry entry.
Option Strict On
Option Explicit On

Friend Module ModuleAppSettings

    ''' <summary>
    ''' Keeps its initial empty value when no language folder matches, because LoadIniSettings
    ''' assigns it only when one does.
    ''' </summary>
    Public path_Language As String = ""
    Public RU_version As Boolean = False '_INI_FROM_OS_RU

    Private Const ERROR_SUCCESS As Long = 0

    Public sys_WinVista As Boolean
    Public sys_Win7 As Boolean
    Public sys_x64 As Boolean
    Public process_x64 As Boolean
    Public sys_WinServer As Boolean

    Public path_App As String
    Public path_AppData As String
    Public path_IniFile As String
    Public path_LanguageFolder As String

    Public app_Version As String
    Public app_VersionMajor As Integer

    Public Sub LoadIniSettings()

        sys_WinVista = IsWinVista()
        sys_Win7 = IsWin7()
        sys_x64 = Is64bit()
        process_x64 = Is64bitProcess()
        sys_WinServer = InStr(GetWinVersion, "Windows Server") > 0
        path_AppData = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "SolmeNex Modem")
        path_IniFile = System.IO.Path.Combine(path_AppData, "settings.ini")

        ' The language lookup runs only when settings.ini exists, so a first run with no settings
        ' gets no language folder.
        If System.IO.File.Exists(path_IniFile) = True Then
            path_LanguageFolder = GetLanguagePath()
        Else
            path_LanguageFolder = ""
        End If
        If path_LanguageFolder <> "" Then
            path_Language = System.IO.Path.Combine(path_LanguageFolder, "BelraTix.ini")
        End If

        If System.IO.File.Exists(System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "SolmeNexModemConfig.exe")) = True Then
            path_App = System.Windows.Forms.Application.StartupPath
        Else
            Dim path As String = GetSolmeNexT38ModemPathFromRegistry()
            If System.IO.File.Exists(System.IO.Path.Combine(path, "SolmeNexModemConfig.exe")) = True Then
                path_App = path
            End If
        End If

        ' path_App stays unset when neither location holds the executable, and Len of Nothing is
        ' 0, so both version fields keep their defaults.
        If Len(path_App) > 0 Then
            app_Version = GetFileVersionOnly(System.IO.Path.Combine(path_App, "SolmeNexModemConfig.exe"))
            app_VersionMajor = CInt(Val(Trim(Split(" " & app_Version, ".")(0))))
        End If

        ' Any nonzero DWORD sets the flag, and the 0 argument is the fallback value.
        RU_version = (GetDword(New IntPtr(HKEY_LOCAL_MACHINE), "SOFTWARE\SolmeNex\T38Modem", "RU", 0, False, True) <> 0) '_INI_FROM_OS_RU

    End Sub

    ''' <summary>
    ''' Returns InstallLocation of the first Uninstall subkey whose name starts with "SolmeNex",
    ''' ignoring case.
    ''' </summary>
    Private Function GetSolmeNexT38ModemPathFromRegistry() As String
        Dim cbClass, index As Integer
        Dim hKey As IntPtr
        Dim ret, lenFind As Integer
        Dim ft As FILETIME
        Dim cbName As Integer
        Dim className, keyLower As String
        Dim findName As String = "SolmeNex"
        lenFind = Len(findName)
        Dim hRoot As IntPtr = New IntPtr(HKEY_LOCAL_MACHINE)
        Dim keyName As String
        Dim subKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
        ret = RegOpenKeyEx(hRoot, subKey, 0, KEY_READ, hKey)
        If ret <> ERROR_SUCCESS Then
            Return ""
        End If
        index = 0
        Do
            ' cbName and cbClass are reset on each pass because RegEnumKeyEx overwrites them with
            ' the length it wrote. The buffers are refilled with nulls as 2000-character output
            ' space.
            cbName = 2000
            keyName = StrDup(cbName, Chr(0))
            cbClass = 2000
            className = StrDup(cbClass, Chr(0))
            ret = RegEnumKeyEx(hKey, index, keyName, cbName, 0, className, cbClass, ft)
            ' The index advances whatever the result. The loop ends on the first non-success
            ' return, such as running out of subkeys.
            index = index + 1
            If ret = ERROR_SUCCESS Then
                ' Keeps only the cbName characters that were returned. The original-case name
                ' stays in keyName to build the registry path, and only the lowercase copy is
                ' compared.
                keyLower = Left(keyName, cbName)
                keyName = keyLower
                keyLower = LCase(keyLower)
                findName = LCase(findName)
                ' This is a prefix test, so "solmenex t38 modem" matches "solmenex".
                If Left(keyLower, lenFind) = findName Then
                    Exit Do
                End If
            End If
        Loop While ret = ERROR_SUCCESS
        RegCloseKey(hKey)
        If keyName <> "" Then
            Return GetRegValue(New IntPtr(HKEY_LOCAL_MACHINE), "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & keyName, "InstallLocation", "", False, True)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Gives every language folder that has SolmeNexModemConfig.ini a unique LanguageID and returns
    ''' the folder matching General/LanguageID.
    ''' </summary>
    Private Function GetLanguagePath() As String
        Dim DIR As String = ""
        Dim KATALOG() As String
        GetLanguagePath = ""
        Dim CollValue As New Collection
        ' The ID of the selected language, read from settings.ini; it is empty when the key is
        ' absent.
        Dim Value As String = ReadIni("General", "LanguageID", "", path_IniFile)
        ' The folder is created first so GetDirectories has a folder to list.
        If System.IO.Directory.Exists(System.IO.Path.Combine(path_AppData, "Language")) = False Then
            System.IO.Directory.CreateDirectory(System.IO.Path.Combine(path_AppData, "Language"))
        End If
        KATALOG = System.IO.Directory.GetDirectories(System.IO.Path.Combine(path_AppData, "Language"))
        For Each Cod As String In KATALOG
            Dim AppIniFile As String = System.IO.Path.Combine(Cod, "SolmeNexModemConfig.ini")
            If System.IO.File.Exists(AppIniFile) = True Then
                Dim _Value As String = ReadIni("Options_Language", "LanguageID", "", AppIniFile)
                ' A folder with no ID gets a new one, written into its own ini so it can be
                ' selected on later runs.
                If _Value = "" Then
                    _Value = StringCurTimeRndHex()
                    WritePrivateProfileString("Options_Language", "LanguageID", _Value, AppIniFile)
                Else
                    ' An ID already taken by a folder earlier in the enumeration order is
                    ' replaced, so the earlier folder keeps it.
                    For Each kod As String In CollValue
                        If _Value = kod Then
                            _Value = StringCurTimeRndHex()
                            WritePrivateProfileString("Options_Language", "LanguageID", _Value, AppIniFile)
                            Exit For
                        End If
                    Next
                End If
                CollValue.Add(_Value)
                ' The comparison uses the folder's final ID, after any reassignment.
                If _Value = Value Then
                    DIR = Cod
                End If
            End If
        Next

        ' Clears a stale selection: passing Nothing as the value to WritePrivateProfileString
        ' deletes the LanguageID key.
        If DIR = "" And Value <> "" Then
            WritePrivateProfileString("General", "LanguageID", Nothing, path_IniFile)
        End If

        GetLanguagePath = DIR

    End Function

End Module
