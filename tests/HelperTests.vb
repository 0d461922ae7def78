Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' Helpers of m_Shell and m_TimeDate that the wizard's jobs do not reach today.
''' </summary>
Module HelperTests

    ''' <summary>
    ''' The parameter list matches the DDEML callback. The delegate instance below is captured by
    ''' the server thread's lambda, so it stays reachable for as long as that thread runs.
    ''' </summary>
    Private Delegate Function DdeCallback(ByVal uType As Integer, ByVal uFmt As Integer, ByVal hconv As IntPtr, ByVal hsz1 As IntPtr, ByVal hsz2 As IntPtr, ByVal hdata As IntPtr, ByVal dwData1 As IntPtr, ByVal dwData2 As IntPtr) As IntPtr
    Private Declare Unicode Function DdeInitializeW Lib "user32" (ByRef pidInst As Integer, ByVal pfnCallback As DdeCallback, ByVal afCmd As Integer, ByVal ulRes As Integer) As Integer
    Private Declare Unicode Function DdeCreateStringHandleW Lib "user32" (ByVal idInst As Integer, ByVal psz As String, ByVal iCodePage As Integer) As IntPtr
    Private Declare Function DdeNameService Lib "user32" (ByVal idInst As Integer, ByVal hsz1 As IntPtr, ByVal hsz2 As IntPtr, ByVal afCmd As Integer) As IntPtr
    Private Declare Function DdeGetData Lib "user32" (ByVal hData As IntPtr, ByVal pDst As Byte(), ByVal cbMax As Integer, ByVal cbOff As Integer) As Integer
    Private Const XTYP_CONNECT As Integer = &H1062, XTYP_EXECUTE As Integer = &H4050, DDE_FACK As Integer = &H8000

    ''' <summary>
    ''' A document whose program is already running is handed to it by DDE: the shell starts no
    ''' process, and the call still succeeds.
    ''' </summary>
    Public Sub DocumentHandedToRunningProgramIsStartedWithNothingToWaitFor()
        ' The document exists and its extension's open verb has both a command and a ddeexec
        ' entry. Handing it over by DDE is therefore something the shell can choose instead of
        ' starting the command.
        Dim letter As String = IO.Path.Combine(NewFolder("BelraTix letters"), "letter.bltxletter")
        IO.File.WriteAllText(letter, "Dear reader")
        Registry.ClassesRoot.CreateSubKey(".bltxletter").SetValue("", "BelraTix.Letter")
        Using open As RegistryKey = Registry.ClassesRoot.CreateSubKey("BelraTix.Letter\shell\open")
            open.CreateSubKey("command").SetValue("", "notepad.exe ""%1""")
            open.CreateSubKey("ddeexec").SetValue("", "[open(""%1"")]")
            open.CreateSubKey("ddeexec\application").SetValue("", "BelraTixLetters")
            open.CreateSubKey("ddeexec\topic").SetValue("", "System")
        End Using
        ' Collects each execute string the fake server receives. Each of the two helper calls
        ' below should add one entry, so a count of 2 shows that neither call fell back to
        ' starting the command.
        Dim opened As New List(Of String)
        ' Accepts every connect by returning nonzero and ignores other transaction types with
        ' zero. For an execute, it copies the command data, decodes it as UTF-16 and acknowledges
        ' it with DDE_FACK.
        Dim callback As DdeCallback = Function(uType, uFmt, hconv, hsz1, hsz2, hdata, dwData1, dwData2)
                                          If uType = XTYP_CONNECT Then Return New IntPtr(1)
                                          If uType <> XTYP_EXECUTE Then Return IntPtr.Zero
                                          Dim buffer(1023) As Byte
                                          ' DdeGetData returns the number of bytes it copied, and
                                          ' that count becomes the decode length. With the
                                          ' 1024-byte buffer, a command longer than 512 characters
                                          ' is cut short.
                                          opened.Add(Text.Encoding.Unicode.GetString(buffer, 0, DdeGetData(hdata, buffer, buffer.Length, 0)))
                                          Return New IntPtr(DDE_FACK)
                                      End Function
        ' Signalled only after the service name is registered, so the shell's DDE lookup cannot
        ' run before the server is listening.
        Dim ready As New ManualResetEvent(False)
        Dim running As New Thread(Sub()
                                      Dim inst As Integer
                                      DdeInitializeW(inst, callback, 0, 0)
                                      DdeNameService(inst, DdeCreateStringHandleW(inst, "BelraTixLetters", 1200), IntPtr.Zero, 1)
                                      ready.Set()
                                      ' DDEML delivers transactions as window messages to the
                                      ' thread that initialized the instance, so this thread must
                                      ' keep pumping messages.
                                      Application.Run()
                                  End Sub)
        running.IsBackground = True
        running.Start()
        Check(ready.WaitOne(10000), "the running program did not start")
        Same(ExecuteStatus.res_OK, ExecuteProcess(letter), "ExecuteProcess")
        Check(ShellExecute_Wait_Net(letter), "ShellExecute_Wait_Net")
        Same(2, opened.Count, "documents handed over")
        ' Contains rather than equality, because the path is substituted for %1 inside the
        ' open(...) wrapper of the ddeexec string.
        Check(opened(0).Contains(letter), "handed over: " & opened(0))
    End Sub

    ''' <summary>
    ''' The form cancels every close until closable is set. KillProga runs on its own thread and is
    ''' joined with a timeout, so a call that never returns fails the test instead of hanging it.
    ''' </summary>
    Public Sub KillProgaGivesUpOnWindowThatStaysOpen()
        Dim shown As New ManualResetEvent(False), closable As Boolean = False, hwnd As IntPtr
        Dim window As New Form With {.Text = "BelraTix window that stays open"}
        ' The flag is read when each close arrives, so setting closable in Finally lets the later
        ' WM_CLOSE succeed.
        AddHandler window.FormClosing, Sub(s, e) e.Cancel = Not closable
        AddHandler window.Shown, Sub()
                                     ' Captured on the form's thread before shown is signalled, so
                                     ' the Finally block always has a handle to post to.
                                     hwnd = window.Handle
                                     shown.Set()
                                 End Sub
        Dim stays As New Thread(Sub() Application.Run(window))
        stays.IsBackground = True
        stays.Start()
        Check(shown.WaitOne(10000), "the window did not show")
        Dim killer As New Thread(Sub() KillProga("BelraTix window that stays open"))
        killer.IsBackground = True
        killer.Start()
        Try
            Check(killer.Join(30000), "KillProga did not return")
            ' After KillProga has returned, the window is expected to still exist: it gave up
            ' rather than forcing the window away.
            Check(IsProgaRun("BelraTix window that stays open"), "the window closed")
        Finally
            closable = True
            PostMessage(hwnd, WM_CLOSE, 0, IntPtr.Zero)
        End Try
    End Sub

    ''' <summary>
    ''' A valid ISO string must parse. Text that is no date must raise a COMException carrying
    ''' DISP_E_TYPEMISMATCH. The Return inside Catch ends the test as passed, so reaching the final
    ''' Throw means no exception was raised.
    ''' </summary>
    Public Sub DateFromStringRefusesTextThatIsNoDate()
        Same(#2/8/2003#, DateFromString("2003-02-08"), "ISO date")
        Try
            DateFromString("no date")
        Catch ex As Runtime.InteropServices.COMException
            Same(DISP_E_TYPEMISMATCH, ex.ErrorCode, "error")
            Return
        End Try
        Throw New Exception("no error for text that is no date")
    End Sub

End Module
