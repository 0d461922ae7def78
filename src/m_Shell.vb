' Starts other programs and shell actions for a Windows Forms application and waits for them in
' one of three ways: blocking on WaitForExit, polling while Application.DoEvents keeps the UI
' running, or not waiting at all. Several launchers build a ProcessStartInfo with UseShellExecute
' set. ShellAndContinue and RunCreateProcess work through Win32 process handles instead, and
' ExecuteStatus reports the outcome of ExecuteProcess. IsProgaRun and KillProga find windows by
' title through EnumWindows and share TargetName and hwndEnumTarget with the EnumProc callback, so
' both fields are set before each enumeration. Other helpers show the setup disk prompt, copy
' through SHFileOperation and open Explorer.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Module m_Shell

    ''' <summary>
    ''' ExecuteProcess uses res_CANCEL when the process never started, including a declined
    ''' elevation prompt. It uses res_FAILED when the process ran and exited non-zero, and res_OK
    ''' also when the shell handed the file to a program already running.
    ''' </summary>
    Enum ExecuteStatus
        res_OK = 0
        res_FAILED = 1
        res_CANCEL = 2
    End Enum

    ''' <summary>
    ''' CreateProcess fills this structure, and RunCreateProcess closes both handles as soon as the
    ''' start succeeds.
    ''' </summary>
    Public Structure PROCESS_INFORMATION
        Public hProcess As IntPtr
        Public hThread As IntPtr
        Public dwProcessID As Integer
        Public dwThreadID As Integer
    End Structure

    ''' <summary>
    ''' Fields follow the Win32 STARTUPINFOW order and sizes. cb must hold Marshal.SizeOf of this
    ''' structure before CreateProcess reads it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure STARTUPINFO
        Public cb As Integer
        Public lpReserved As String
        Public lpDesktop As String
        Public lpTitle As String
        Public dwX As Integer
        Public dwY As Integer
        Public dwXSize As Integer
        Public dwYSize As Integer
        Public dwXCountChars As Integer
        Public dwYCountChars As Integer
        Public dwFillAttribute As Integer
        Public dwFlags As Integer
        Public wShowWindow As Short
        Public cbReserved2 As Short
        Public lpReserved2 As IntPtr
        Public hStdInput As IntPtr
        Public hStdOutput As IntPtr
        Public hStdError As IntPtr
    End Structure

    ''' <summary>
    ''' GetExitCodeProcess reports this code while the process is still running, so the
    ''' ShellAndContinue loops keep polling until the code changes.
    ''' </summary>
    Public Const STILL_ACTIVE = &H103
    Public Const STARTF_USESHOWWINDOW = &H1
    Public Const PROCESS_QUERY_INFORMATION As Integer = &H400
    Public Const NORMAL_PRIORITY_CLASS As Long = &H20

    ''' <summary>
    ''' Style bits for the DiskPromptStyle argument of SetupPromptForDisk. SetupDiskPrompt passes
    ''' IDF_WARNIFSKIP unless told otherwise.
    ''' </summary>
    Public Const IDF_CHECKFIRST As Integer = &H100
    Public Const IDF_NOBEEP As Integer = &H200
    Public Const IDF_NOBROWSE As Integer = &H1
    Public Const IDF_NOCOMPRESSED As Integer = &H8
    Public Const IDF_NODETAILS As Integer = &H4
    Public Const IDF_NOFOREGROUND As Integer = &H400
    Public Const IDF_NOSKIP As Integer = &H2
    Public Const IDF_OEMDISK As Integer = &H80000000
    Public Const IDF_WARNIFSKIP As Integer = &H800

    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Boolean
    ''' <summary>
    ''' RunCreateProcess calls this. STARTUPINFO and PROCESS_INFORMATION go by reference so the call
    ''' can read the first and fill the second.
    ''' </summary>
    Declare Unicode Function CreateProcess Lib "kernel32" Alias "CreateProcessW" (ByVal lpApplicationName As String,
                                                                                 ByVal lpCommandLine As String,
                                                                                 ByVal lpProcessAttributes As IntPtr,
                                                                                 ByVal lpThreadAttributes As IntPtr,
                                                                                 ByVal bInheritHandles As Boolean,
                                                                                 ByVal dwCreationFlags As Integer,
                                                                                 ByVal lpEnvironment As IntPtr,
                                                                                 ByVal lpCurrentDirectory As String,
                                                                                 ByRef lpStartupInfo As STARTUPINFO,
                                                                                 ByRef lpProcessInformation As PROCESS_INFORMATION) As Boolean
    Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As IntPtr, ByRef lpExitCode As Integer) As Boolean
    Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Boolean, ByVal dwProcessID As Integer) As IntPtr
    Declare Unicode Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteW" (ByVal hwnd As IntPtr, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Declare Unicode Function SetupPromptForDisk Lib "setupapi.dll" Alias "SetupPromptForDiskW" (ByVal hWndParent As IntPtr,
                                                                                                ByVal DialogTitle As String,
                                                                                                ByVal DiskName As String,
                                                                                                ByVal PathToSource As String,
                                                                                                ByVal FileSought As String,
                                                                                                ByVal TagFile As String,
                                                                                                ByVal DiskPromptStyle As Integer,
                                                                                                ByVal PathBuffer As String,
                                                                                                ByVal PathBufferSize As Integer,
                                                                                                ByRef PathRequiredSize As Integer) As Integer
    Declare Function SetupPromptReboot Lib "setupapi.dll" (ByVal FileQueue As IntPtr, ByVal Owner As IntPtr, ByVal ScanOnly As Boolean) As Integer
    Declare Function MAPISendDocuments Lib "MAPI32.DLL" (ByVal ulUIParam As Integer, ByVal lpszDelimChar As String, ByVal lpszFilePaths As String, ByVal lpszFileNames As String, ByVal ulReserved As Integer) As Integer

    ''' <summary>
    ''' Returns True once Process.Start accepts the request, even when it reuses a running program
    ''' and gives back Nothing, and False if it throws. It never waits, and the Process object is
    ''' dropped. The Object return type only ever holds a Boolean.
    ''' </summary>
    Function ShellExecute_Net(ByVal lpFile As String,
                              Optional ByVal lpOperation As String = Nothing,
                              Optional ByVal lpParameters As String = Nothing,
                              Optional ByVal lpDirectory As String = Nothing,
                              Optional ByVal nShowCmd As ProcessWindowStyle = ProcessWindowStyle.Normal) As Object

        Dim psi As New System.Diagnostics.ProcessStartInfo
        With psi
            ' A Verb of Nothing leaves the shell to use the default action for the file's type.
            .Verb = lpOperation
            .FileName = lpFile
            .Arguments = lpParameters
            .WorkingDirectory = lpDirectory
            .WindowStyle = nShowCmd
            ' Verb only takes effect through the shell, which also lets lpFile name a document
            ' that opens in its associated program.
            .UseShellExecute = True
        End With
        Try
            Process.Start(psi)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With useDoEvent the UI keeps processing messages while waiting, at the cost of a busy loop.
    ''' Returns True when the process exits with code 0 or the shell handed the file to a program
    ''' already running, and False when it cannot be started.
    ''' </summary>
    Function ShellExecute_Wait_Net(ByVal lpFile As String,
                                   Optional ByVal lpOperation As String = Nothing,
                                   Optional ByVal lpParameters As String = Nothing,
                                   Optional ByVal lpDirectory As String = Nothing,
                                   Optional ByVal nShowCmd As ProcessWindowStyle = ProcessWindowStyle.Normal,
                                   Optional ByVal useDoEvent As Boolean = False) As Boolean

        Dim psi As New System.Diagnostics.ProcessStartInfo
        With psi
            .Verb = lpOperation
            .FileName = lpFile
            .Arguments = lpParameters
            .WorkingDirectory = lpDirectory
            .WindowStyle = nShowCmd
            .UseShellExecute = True
        End With

        ' This placeholder is replaced by the result of Process.Start, which is Nothing when no
        ' new process was created.
        Dim pr As New System.Diagnostics.Process
        Try
            pr = Process.Start(psi)
        Catch
            Return False
        End Try
        ' No process was started, so there is nothing to wait for.
        If pr Is Nothing Then Return True

        ' The polling loop pumps messages, so user actions can run other handlers, including this
        ' method again, before it returns.
        If useDoEvent Then
            Do While Not pr.HasExited
                Application.DoEvents()
            Loop
        Else
            ' WaitForExit blocks the calling thread, so a UI thread stops repainting until the
            ' child exits.
            pr.WaitForExit()
        End If
        ' Only exit code 0 counts as success, so a child that exits with 1 gives False, the same
        ' as a failure to start.
        If pr.ExitCode = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Fire-and-forget launch. It leaves UseShellExecute at the ProcessStartInfo default and,
    ''' unlike the other launchers, lets any exception from Process.Start reach the caller.
    ''' </summary>
    Sub Shell_Net(ByVal PathName As String,
                  Optional ByVal Parameters As String = Nothing,
                  Optional ByVal Style As ProcessWindowStyle = ProcessWindowStyle.Normal)

        Dim psi As New System.Diagnostics.ProcessStartInfo
        With psi
            .FileName = PathName
            .Arguments = Parameters
            .WindowStyle = Style
        End With

        Process.Start(psi)

    End Sub

    ''' <summary>
    ''' Starts AppToRun with VB's Shell without waiting and opens the new process by its ID for
    ''' query access. It then polls the exit code while pumping messages until the code is no longer
    ''' STILL_ACTIVE. Any exception, such as Shell failing on a missing file, is swallowed, so the
    ''' caller sees no error.
    ''' </summary>
    Sub ShellAndContinue(AppToRun As String, mode As AppWinStyle)

        Dim result As Integer
        Dim processHandle As IntPtr
        Try
            ' Shell's third argument False makes it return the new process ID at once, and that ID
            ' is what OpenProcess needs.
            processHandle = OpenProcess(PROCESS_QUERY_INFORMATION, True, Shell(AppToRun, mode, False))

            'wait until process End
            Do
                ' result only holds a meaningful value after this call fills it, and DoEvents
                ' keeps the form responsive between polls.
                GetExitCodeProcess(processHandle, result)
                System.Windows.Forms.Application.DoEvents()
            Loop While result = STILL_ACTIVE
            CloseHandle(processHandle)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Performs exactly the same steps as ShellAndContinue, through VB's Shell and Win32 handles
    ''' rather than the Process class.
    ''' </summary>
    Sub ShellAndContinueNet(AppToRun As String, mode As AppWinStyle)

        Dim result As Integer
        Dim processHandle As IntPtr
        Try
            processHandle = OpenProcess(PROCESS_QUERY_INFORMATION, True, Shell(AppToRun, mode, False))

            'wait until process End
            Do
                GetExitCodeProcess(processHandle, result)
                System.Windows.Forms.Application.DoEvents()
            Loop While result = STILL_ACTIVE
            CloseHandle(processHandle)
        Catch
        End Try
    End Sub

    Function ExecuteProcess(ByVal FilePath As String,
                            Optional ByVal nShow As ProcessWindowStyle = ProcessWindowStyle.Normal,
                            Optional ByVal lpParameters As String = Nothing,
                            Optional ByVal LaunchElevated As Boolean = False,
                            Optional ByVal useDoEvent As Boolean = False) As ExecuteStatus

        Dim psi As New System.Diagnostics.ProcessStartInfo
        With psi
            .FileName = FilePath
            .WindowStyle = nShow
            ' The program runs in its own folder, so C:\Tools\app.exe gets C:\Tools and relative
            ' paths it opens resolve there.
            .WorkingDirectory = System.IO.Path.GetDirectoryName(FilePath)
            .Arguments = lpParameters
            .UseShellExecute = True
            ' runas asks the shell to start the program elevated, which brings up the elevation
            ' prompt. Open runs it with the caller's rights.
            If LaunchElevated Then .Verb = "runas" Else .Verb = "Open"
        End With

        Dim pr As New System.Diagnostics.Process
        Try
            pr = Process.Start(psi)
        Catch
            Return ExecuteStatus.res_CANCEL
        End Try
        ' No process was started, so there is nothing to wait for.
        If pr Is Nothing Then Return ExecuteStatus.res_OK

        If useDoEvent Then
            Do While Not pr.HasExited
                Application.DoEvents()
            Loop
        Else
            ' Blocks until the child ends, and the UI freezes meanwhile if this is the UI thread.
            pr.WaitForExit()
        End If
        If pr.ExitCode = 0 Then
            Return ExecuteStatus.res_OK
        Else
            Return ExecuteStatus.res_FAILED
        End If

    End Function

    ''' <summary>
    ''' Starts the process the same way as ExecuteProcess but returns as soon as Process.Start
    ''' succeeds. The exit code is never read, so res_FAILED is never returned.
    ''' </summary>
    Function ExecuteProcessAndExit(ByVal FilePath As String,
                                Optional ByVal nShow As ProcessWindowStyle = ProcessWindowStyle.Normal,
                                Optional ByVal lpParameters As String = Nothing,
                                Optional ByVal LaunchElevated As Boolean = False) As ExecuteStatus

        Dim psi As New System.Diagnostics.ProcessStartInfo
        With psi
            .FileName = FilePath
            .WindowStyle = nShow
            .WorkingDirectory = System.IO.Path.GetDirectoryName(FilePath)
            .Arguments = lpParameters
            .UseShellExecute = True
            If LaunchElevated Then .Verb = "runas" Else .Verb = "Open"
        End With

        Dim pr As New System.Diagnostics.Process
        Try
            pr = Process.Start(psi)
            Return ExecuteStatus.res_OK
        Catch
            Return ExecuteStatus.res_CANCEL
        End Try

    End Function

    ''' <summary>
    ''' Waits about m_pause whole seconds, as measured by DateDiff, calling DoEvents on every pass.
    ''' Because the test comes after the body, m_pause of 0 or less still pumps messages once.
    ''' </summary>
    Sub DoSleep(ByVal m_pause As Integer)

        Dim m_ND As DateTime
        m_ND = Now
        Do
            Call Application.DoEvents()
        Loop While DateDiff(DateInterval.Second, m_ND, Now) < m_pause

    End Sub

    Sub DoSleepShPro(ByVal msec As Integer)

        Dim m_ND As DateTime = Now
        ' The end time is computed once, so each pass only compares Now with it. msec of 0 or less
        ' returns without calling DoEvents, because the check comes first.
        Dim m_ts As TimeSpan = New TimeSpan(0, 0, 0, 0, msec)
        Dim m_ED As DateTime = m_ND.Add(m_ts)
        Do While DateTime.Compare(Now, m_ED) < 0
            Application.DoEvents()
        Loop

    End Sub

    ''' <summary>
    ''' EnumProc reads the text to match from TargetName and writes the first matching window to
    ''' hwndEnumTarget. Both must be reset before each EnumWindows call, or an earlier match would
    ''' survive.
    ''' </summary>
    Dim TargetName As String
    Dim hwndEnumTarget As IntPtr

    ''' <summary>
    ''' True when any top-level window title contains proga, so "Notepad" matches "Untitled -
    ''' Notepad". An empty proga matches the first window that has a non-empty title, since InStr
    ''' finds an empty string at position 1.
    ''' </summary>
    Function IsProgaRun(proga As String) As Boolean

        TargetName = proga
        hwndEnumTarget = IntPtr.Zero
        EnumWindows(AddressOf EnumProc, 0)
        IsProgaRun = (hwndEnumTarget <> IntPtr.Zero)

    End Function

    ''' <summary>
    ''' Callback for EnumWindows. Returning False stops the enumeration at the first match, and True
    ''' moves on to the next window.
    ''' </summary>
    Private Function EnumProc(ByVal app_hwnd As IntPtr, ByVal lParam As Integer) As Boolean

        Dim app_caption As String
        Dim app_len As Integer

        app_caption = StrDup(256, vbNullChar)
        ' GetWindowText returns the number of characters it copied, which is used to cut off the
        ' unused nulls. A window with no title yields an empty caption, which never matches.
        app_len = GetWindowText(app_hwnd, app_caption, Len(app_caption) + 1)
        app_caption = app_caption.Substring(0, app_len)

        If InStr(app_caption, TargetName) > 0 Then
            hwndEnumTarget = app_hwnd
            EnumProc = False
        Else
            EnumProc = True
        End If

    End Function

    ''' <summary>
    ''' Repeats the search after each close request, so it returns once no window title contains
    ''' proga, or when a window found is still there 10 seconds after the request.
    ''' </summary>
    Sub KillProga(proga As String)

        Dim hwndClosing As IntPtr
        Dim dateSave As Date
        Do
            TargetName = proga
            hwndEnumTarget = IntPtr.Zero
            ' Each pass starts a fresh search, so several windows with matching titles are closed
            ' one after another.
            EnumWindows(AddressOf EnumProc, 0)
            If hwndEnumTarget = IntPtr.Zero Then
                Exit Do
            Else
                hwndClosing = hwndEnumTarget
                EndTask(hwndClosing)
                ' A disabled window gets no request, and a window may refuse to close.
                dateSave = Now
                Do While IsWindow(hwndClosing)
                    ' Exit Sub gives up entirely rather than moving on, because the next search
                    ' would find the same window again.
                    If DateDiff(DateInterval.Second, dateSave, Now) > 10 Then Exit Sub
                    Application.DoEvents()
                Loop
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Only an existing, enabled window gets messages. WM_CANCELMODE first ends any capture or menu
    ''' mode, then WM_CLOSE asks the window to close as its close button would. PostMessage queues
    ''' both without waiting, which is why KillProga then polls IsWindow.
    ''' </summary>
    Sub EndTask(TargetHwnd As IntPtr)

        Const WS_DISABLED = &H8000000

        If IsWindow(TargetHwnd) AndAlso (GetWindowLong(TargetHwnd, GWL_STYLE) And WS_DISABLED) = 0 Then
            PostMessage(TargetHwnd, WM_CANCELMODE, 0, IntPtr.Zero)
            PostMessage(TargetHwnd, WM_CLOSE, 0, IntPtr.Zero)
            Application.DoEvents()
        End If

    End Sub

    Function SetupDiskPrompt(ByVal sFileName As String,
                             Optional ByVal sDiskName As String = Nothing,
                             Optional ByVal sTitle As String = Nothing,
                             Optional ByVal sDefaultPath As String = Nothing,
                             Optional ByVal lDiskPromptStyle As Integer = IDF_WARNIFSKIP) As String

        'sTitle		            - [optional] text to display as the dialogs title [default:"Files Needed"]
        'sDiskName	            - [optional] name of disk (used in disk request dialog) [default: unknown]
        'sDefaultPath     	    - [optional] where to search for file to ensure its unknown [default: current dir]
        'sFileName		        - [required] filename of file to find  
        'lDiskPromptStyle       - [optional] One of the following IDF_ constants [default:IDF_WARNIFSKIP]

        ' Returns: "" - User hit Cancel
        '           else a pathname

        Dim lBuffer As Integer
        Dim lPromptResult As Integer
        Dim sDir As String
        Dim sBuffer As String

        'create a buffer to hold new path
        sBuffer = StrDup(255, vbNullChar)

        On Error Resume Next
        ' Len of Nothing is 0, so both Nothing and an empty string fall back to the current
        ' directory.
        If Len(sDefaultPath) = 0 Then
            'if no default spec'ed, then set it up to the current directory
            sDefaultPath = CurDir$
        End If


        SetupDiskPrompt = ""

        'display the dialog
        lPromptResult = SetupPromptForDisk(0&, sTitle, sDiskName, sDefaultPath, sFileName, Nothing, lDiskPromptStyle, sBuffer, 255, lBuffer)
        ' Zero means the user supplied a location. lBuffer then counts the path plus its ending
        ' null, so "D:\setup" comes back with lBuffer 9, keeps 8 characters and becomes
        ' "D:\setup\".
        If lPromptResult = 0 Then
            sDir = Left(sBuffer, lBuffer - 1)
            'if the last character is not a backslace then add one
            If Right(sDir, 1) <> "\" Then sDir = sDir & "\"
            SetupDiskPrompt = sDir
        End If

    End Function
    ''' <summary>
    ''' Starts a process through CreateProcess and returns without waiting. When sApplicationName is
    ''' Nothing, the first token of sCommandLine names the program. Both returned handles are closed
    ''' at once, so the caller keeps none and cannot read an exit code. On failure, err_text
    ''' receives the text from RaiseAPIError.
    ''' </summary>
    Function RunCreateProcess(Optional ByVal sApplicationName As String = Nothing,
                              Optional ByVal sCommandLine As String = Nothing,
                              Optional ByVal sCurrentDirectory As String = Nothing,
                              Optional ByVal bShow As Boolean = True,
                              Optional ByRef err_text As String = Nothing) As Boolean
        Const SW_HIDE As Short = 0

        Dim pi As PROCESS_INFORMATION
        Dim su As STARTUPINFO

        'Initialize structures:
        su = New STARTUPINFO
        su.cb = Marshal.SizeOf(su)

        ' Hiding needs both the flag and SW_HIDE, because wShowWindow is ignored unless dwFlags
        ' includes STARTF_USESHOWWINDOW. When bShow is True, dwFlags stays 0 and the program
        ' chooses its own window state.
        If bShow = False Then
            su.dwFlags = STARTF_USESHOWWINDOW
            su.wShowWindow = SW_HIDE
        End If

        ' Handles are inherited by the child.
        pi = New PROCESS_INFORMATION

        'Execute the command
        If CreateProcess(sApplicationName, _
                            sCommandLine, _
                            IntPtr.Zero, _
                            IntPtr.Zero, _
                            True, _
                            NORMAL_PRIORITY_CLASS, _
                            IntPtr.Zero, _
                            sCurrentDirectory, _
                            su, _
                            pi) Then
            'Close handles
            Call CloseHandle(pi.hProcess)
            Call CloseHandle(pi.hThread)
            Return True
        Else
            'error
            err_text = RaiseAPIError()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Pack 1 is the 32-bit layout of SHFILEOPSTRUCTW. pFrom and pTo are lists that end in two
    ''' nulls.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode, Pack:=1)>
    Public Structure SHFILEOPSTRUCT
        Public hwnd As IntPtr
        Public wFunc As Integer
        Public pFrom As String
        Public pTo As String
        Public fFlags As Short
        ''' <summary>
        ''' The shell sets this field when the user stops part of the operation, but
        ''' ShellCopyFileFolder does not read it back.
        ''' </summary>
        Public fAnyOperationsAborted As Boolean
        Public hNameMappings As IntPtr
        Public lpszProgressTitle As String
    End Structure

    ''' <summary>
    ''' FO_COPY is the only operation used here, and the FOF_ values are bits combined in fFlags.
    ''' </summary>
    Public Const FO_COPY As Integer = &H2
    Public Const FOF_SILENT As Short = &H4
    Public Const FOF_RENAMEONCOLLISION As Short = &H8
    Public Const FOF_NOCONFIRMATION As Short = &H10
    Public Const FOF_ALLOWUNDO As Short = &H40
    Public Const FOF_NOCONFIRMMKDIR As Short = &H200
    Public Const FOF_NOERRORUI As Short = &H400

    Declare Unicode Function SHFileOperation Lib "shell32.dll" Alias "SHFileOperationW" (ByRef lpFileOp As SHFILEOPSTRUCT) As Integer

    ''' <summary>
    ''' Copies a file or a whole folder into the folder strTo, each flag turning on the FOF_ flag
    ''' of its name. Returns True when SHFileOperation reports success.
    ''' </summary>
    Function ShellCopyFileFolder(ByVal strFrom As String, ByVal strTo As String,
                                 ByVal bRenameOnCollision As Boolean, ByVal bAllowUndo As Boolean,
                                 ByVal bNoConfirmation As Boolean, ByVal bSilent As Boolean,
                                 ByVal bNoErrorUI As Boolean, ByVal bNoConfirmMkDir As Boolean) As Boolean
        Dim op As New SHFILEOPSTRUCT
        op.wFunc = FO_COPY
        ' The two nulls make strFrom a one-item list, and a null inside strFrom would split it
        ' into two sources.
        op.pFrom = strFrom & vbNullChar & vbNullChar
        op.pTo = strTo & vbNullChar & vbNullChar
        ' fFlags starts at 0, so each chosen option is ORed in on its own: bSilent with bNoErrorUI
        ' gives &H404.
        If bRenameOnCollision Then op.fFlags = op.fFlags Or FOF_RENAMEONCOLLISION
        If bAllowUndo Then op.fFlags = op.fFlags Or FOF_ALLOWUNDO
        If bNoConfirmation Then op.fFlags = op.fFlags Or FOF_NOCONFIRMATION
        If bSilent Then op.fFlags = op.fFlags Or FOF_SILENT
        If bNoErrorUI Then op.fFlags = op.fFlags Or FOF_NOERRORUI
        If bNoConfirmMkDir Then op.fFlags = op.fFlags Or FOF_NOCONFIRMMKDIR
        ' Any non-zero code from SHFileOperation becomes False, and the code itself is not passed
        ' on.
        Return SHFileOperation(op) = 0
    End Function

    ''' <summary>
    ''' Opens an Explorer window on the folder.
    ''' </summary>
    Sub ShellExplorerFolder(ByVal strPath As String)
        ' Quotes keep a folder with spaces as one argument to explorer.exe, so C:\My Files arrives
        ' whole. The Boolean result is discarded.
        ShellExecute_Net("explorer.exe", Nothing, """" & strPath & """")
    End Sub

End Module
