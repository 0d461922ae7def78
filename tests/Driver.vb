Imports System.Threading

''' <summary>
''' Runs the real wizard on a thread of its own and drives it from the test's thread, the way a
''' user would: pages, controls, buttons and message boxes.
''' </summary>
Module Driver

    Private Const WM_USER As Integer = &H400
    Private Const PSM_GETCURRENTPAGEHWND As Integer = WM_USER + 118
    Private Const BM_CLICK As Integer = &HF5
    Public Const BTN_BACK As Integer = 0, BTN_NEXT As Integer = 1, BTN_FINISH As Integer = 2

    Private WizardThread As Thread
    Public Sheet As IntPtr

    Public Sub Check(ByVal condition As Boolean, ByVal message As String)
        If Not condition Then Throw New Exception(message)
    End Sub

    Public Sub Same(ByVal expected As Object, ByVal actual As Object, ByVal what As String)
        If Not Object.Equals(expected, actual) Then Throw New Exception(what & ": expected [" & CStr(expected) & "], got [" & CStr(actual) & "]")
    End Sub

    ''' <summary>
    ''' Polls until the condition holds; fails the test after the timeout.
    ''' </summary>
    Public Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String, Optional ByVal seconds As Integer = 60)
        Dim limit As Date = Now.AddSeconds(seconds)
        While Not condition()
            If Now > limit Then Throw New Exception("timed out waiting for " & what)
            Thread.Sleep(50)
        End While
    End Sub

    ''' <summary>
    ''' Forgets what an earlier start found, as a new process would.
    ''' </summary>
    Public Sub ResetSettings()
        path_App = Nothing
        path_Language = ""
        path_LanguageFolder = ""
        app_Version = Nothing
        app_VersionMajor = 0
    End Sub

    ''' <summary>
    ''' Starts the program's Main on an STA thread and waits for the sheet to show.
    ''' </summary>
    Public Function StartWizard() As IntPtr
        ResetSettings()
        WizardThread = New Thread(AddressOf ModuleWizard.Main)
        WizardThread.SetApartmentState(ApartmentState.STA)
        WizardThread.IsBackground = True
        WizardThread.Start()
        WaitFor(Function() FindMyWindow(0) <> IntPtr.Zero, "the wizard")
        Sheet = FindMyWindow(0)
        WaitFor(Function() Page() <> IntPtr.Zero, "the first page")
        Return Sheet
    End Function

    ''' <summary>
    ''' True once Main has returned.
    ''' </summary>
    Public Function WizardEnded(Optional ByVal seconds As Integer = 30) As Boolean
        Return WizardThread Is Nothing OrElse WizardThread.Join(seconds * 1000)
    End Function

    Public Sub CloseWizard()
        CloseMessageBoxes()
        If WizardThread IsNot Nothing AndAlso WizardThread.IsAlive AndAlso IsWindow(Sheet) Then
            PostMessage(Sheet, WM_CLOSE, 0, IntPtr.Zero)
            WizardEnded()
        End If
        WizardThread = Nothing
    End Sub

    ''' <summary>
    ''' A new empty folder under the temp folder.
    ''' </summary>
    Public Function NewFolder(ByVal name As String) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), name)
        If IO.Directory.Exists(path) Then IO.Directory.Delete(path, True)
        IO.Directory.CreateDirectory(path)
        Return path
    End Function

    ''' <summary>
    ''' Starts the wizard with the product installed and goes to the page with control id.
    ''' </summary>
    Public Sub StartAndGoTo(ByVal ParamArray steps() As Integer)
        Product.Install()
        StartWizard()
        For Each id As Integer In steps
            PressAndWaitFor(BTN_NEXT, id)
        Next
    End Sub

    Public Function Page() As IntPtr
        Return New IntPtr(SendMessage(Sheet, PSM_GETCURRENTPAGEHWND, 0, IntPtr.Zero))
    End Function

    Public Function ItemText(ByVal id As Integer) As String
        Return WindowText(GetDlgItem(Page(), id))
    End Function

    Public Function WindowText(ByVal hwnd As IntPtr) As String
        Dim buffer As New System.Text.StringBuilder(4096)
        GetWindowTextW(hwnd, buffer, buffer.Capacity)
        Return buffer.ToString()
    End Function

    Public Function ItemEnabled(ByVal id As Integer) As Boolean
        Return IsWindowEnabled(GetDlgItem(Page(), id))
    End Function

    Public Function ItemChecked(ByVal id As Integer) As Boolean
        Return SendMessage(GetDlgItem(Page(), id), BM_GETCHECK, 0, IntPtr.Zero) = BST_CHECKED
    End Function

    Public Sub SetItemText(ByVal id As Integer, ByVal text As String)
        SendMessage_String(GetDlgItem(Page(), id), WM_SETTEXT, 0, text)
    End Sub

    ''' <summary>
    ''' Clicks a control of the page. Posted, so a dialog it opens does not block the test.
    ''' </summary>
    Public Sub Click(ByVal id As Integer)
        PostMessage(GetDlgItem(Page(), id), BM_CLICK, 0, IntPtr.Zero)
    End Sub

    ''' <summary>
    ''' Presses Back, Next or Finish and waits until the sheet has handled it.
    ''' </summary>
    Public Sub Press(ByVal button As Integer)
        PostMessage(Sheet, PSM_PRESSBUTTON, button, IntPtr.Zero)
        SendMessage(Sheet, 0, 0, IntPtr.Zero)
    End Sub

    ''' <summary>
    ''' Presses a button and waits for the page whose control id shows it.
    ''' </summary>
    Public Sub PressAndWaitFor(ByVal button As Integer, ByVal controlId As Integer)
        Press(button)
        WaitFor(Function() GetDlgItem(Page(), controlId) <> IntPtr.Zero, "the page with control " & controlId)
    End Sub

    ''' <summary>
    ''' The open message box of this process: a top-level dialog with the message static, not the
    ''' wizard.
    ''' </summary>
    Public Function MessageBoxWindow() As IntPtr
        Return TopWindowWith(&HFFFF)
    End Function

    ''' <summary>
    ''' A visible top-level window of this process, not the wizard, that has a child with this id.
    ''' </summary>
    Public Function TopWindowWith(ByVal id As Integer) As IntPtr
        Dim found As IntPtr = IntPtr.Zero
        Dim pid As Integer = Environment.ProcessId
        EnumWindows(Function(h As IntPtr, l As Integer)
                        Dim owner As Integer
                        GetWindowThreadProcessId(h, owner)
                        If owner = pid AndAlso h <> Sheet AndAlso IsWindowVisible(h) AndAlso GetDlgItem(h, id) <> IntPtr.Zero Then
                            found = h
                            Return False
                        End If
                        Return True
                    End Function, 0)
        Return found
    End Function

    ''' <summary>
    ''' Waits for a message box, returns its text and closes it with OK.
    ''' </summary>
    Public Function TakeMessageBox() As String
        WaitFor(Function() MessageBoxWindow() <> IntPtr.Zero, "a message box")
        Dim box As IntPtr = MessageBoxWindow()
        Dim text As String = WindowText(GetDlgItem(box, &HFFFF))
        PostMessage(box, WM_COMMAND, 1, IntPtr.Zero)
        WaitFor(Function() Not IsWindow(box), "the message box to close")
        Return text
    End Function

    ''' <summary>
    ''' Answers the folder dialog the page opened: types a name into its file name edit and
    ''' presses OK.
    ''' </summary>
    Public Sub AnswerFolderDialog(ByVal typed As String)
        WaitFor(Function() TopWindowWith(1152) <> IntPtr.Zero, "the folder dialog")
        Dim dialog As IntPtr = TopWindowWith(1152)
        SendMessage_String(GetDlgItem(dialog, 1152), WM_SETTEXT, 0, typed)
        PostMessage(dialog, WM_COMMAND, 1, IntPtr.Zero)
        WaitFor(Function() Not IsWindow(dialog), "the folder dialog to close")
    End Sub

    Public Sub CloseMessageBoxes()
        Dim box As IntPtr = MessageBoxWindow()
        While box <> IntPtr.Zero
            PostMessage(box, WM_COMMAND, 1, IntPtr.Zero)
            Thread.Sleep(200)
            box = MessageBoxWindow()
        End While
    End Sub

    Private Declare Unicode Function GetWindowTextW Lib "user32" (ByVal hwnd As IntPtr, ByVal lpString As System.Text.StringBuilder, ByVal nMaxCount As Integer) As Integer
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hwnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer

End Module
