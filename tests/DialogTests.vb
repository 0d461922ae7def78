''' <summary>
''' The code's folder and file dialogs, each shown for real on an STA thread and answered from the
''' test's thread as a user would. Control ids are those of Wine's dialogs.
''' </summary>
Module DialogTests

    Private Const IDOK As Integer = 1, IDCANCEL As Integer = 2
    Private Const ID_FILENAME As Integer = 1152, ID_FILETYPE As Integer = 1136, ID_BROWSETITLE As Integer = 14146

    Private Declare Function EnumChildWindows Lib "user32" (ByVal hwnd As IntPtr, ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As Integer) As Boolean

    Public Sub SelectFolderOpensOnInitialFolderReturnsChosenFolderCancelKeepsIt()
        Dim start As String = FolderWithPicked()
        Dim d As New ISelectFolderDialog With {.InitialFolder = start, .Title = "Pick a folder"}
        ' A name typed without a path is taken from the folder the dialog shows.
        Same(DialogResult.OK, Answer(Function() d.ShowDialog(New NativeWindow), "Pick a folder", "Picked", IDOK), "OK")
        Same(start & "\Picked", d.Folder, "Folder")
        Same(DialogResult.Cancel, Answer(Function() d.ShowDialog(IntPtr.Zero), "Pick a folder", start, IDCANCEL), "Cancel")
        Same(start & "\Picked", d.Folder, "Folder after Cancel")
    End Sub

    Public Sub BrowseForFolderOpensOnStartFolderWithTitleCancelGivesEmpty()
        Dim start As String = FolderWithPicked()
        Dim title As Action(Of IntPtr) = Sub(dialog) Same("Choose a folder", WindowText(GetDlgItem(dialog, ID_BROWSETITLE)), "title")
        Same(start, Answer(Function() GetBrowseForFolder(IntPtr.Zero, start, "Choose a folder"), "Browse for Folder", Nothing, IDOK, title), "OK")
        Same("", Answer(Function() GetBrowseForFolder(IntPtr.Zero, start, "Choose a folder"), "Browse for Folder", Nothing, IDCANCEL, title), "Cancel")
    End Sub

    Public Sub VistaSaveFileAppliesSettingsShowsCustomControlAndRaisesFileOk()
        Dim start As String = FolderWithPicked()
        Dim d As IVistaSaveFileDialog = Nothing, fileOk As Boolean = False
        Dim shown As Action(Of IntPtr) = Sub(dialog)
                                             Same("notes", WindowText(GetDlgItem(dialog, ID_FILENAME)), "file name")
                                             Same("Settings (*.ini)", WindowText(GetDlgItem(dialog, ID_FILETYPE)), "file type")
                                             Check(ChildWithText(dialog, "Keep a copy") <> IntPtr.Zero, "no custom check button")
                                         End Sub
        Same(DialogResult.OK, Answer(Function()
                                         ' The dialog object is made in New, so on the thread that shows it.
                                         d = New IVistaSaveFileDialog With {.Filter = "Text (*.txt)|*.txt|Settings (*.ini)|*.ini", .FilterIndex = 2,
                                             .FileName = "notes", .InitialFolder = start, .Title = "Save the notes"}
                                         AddHandler d.OnFileOk, Sub() fileOk = True
                                         d.AddCheckButton(10, "Keep a copy", True)
                                         Return d.ShowDialog(New NativeWindow)
                                     End Function, "Save the notes", Nothing, IDOK, shown), "OK")
        Same(start & "\notes.ini", d.File, "File")
        Check(fileOk, "OnFileOk was not raised")
        ' With file types Wine takes the extension from the chosen type, so DefaultExt shows only without them.
        Same(DialogResult.OK, Answer(Function()
                                         d = New IVistaSaveFileDialog With {.DefaultExt = "ini", .InitialFolder = start, .Title = "Save the notes"}
                                         Return d.ShowDialog(New NativeWindow)
                                     End Function, "Save the notes", "typed", IDOK), "OK without file types")
        Same(start & "\typed.ini", d.File, "File with DefaultExt")
        ' Shown again, the same object gives the window of the dialog now open, not of the closed one.
        Dim first As IntPtr
        Same(DialogResult.OK, Answer(Function()
                                         d = New IVistaSaveFileDialog With {.InitialFolder = start, .Title = "Save the notes"}
                                         AddHandler d.OnFolderChanging, Sub()
                                                                            If first <> IntPtr.Zero Then Return
                                                                            first = d.hwnd
                                                                            PostMessage(first, WM_COMMAND, IDCANCEL, IntPtr.Zero)
                                                                        End Sub
                                         Same(DialogResult.Cancel, d.ShowDialog(New NativeWindow), "first show")
                                         ' A title of its own, so the test answers this dialog and not the closing first one.
                                         d.Title = "Save them again"
                                         Return d.ShowDialog(New NativeWindow)
                                     End Function, "Save them again", "again", IDOK, Sub(dialog) Check(dialog = d.hwnd, "hwnd is not the open dialog's")), "OK shown again")
    End Sub

    ''' <summary>
    ''' A folder with a subfolder Picked. Made once and kept: the shell's folder browser drops its
    ''' tree item for a folder when news of that folder's removal reaches it late.
    ''' </summary>
    Private Function FolderWithPicked() As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "BelraTix dialogs")
        IO.Directory.CreateDirectory(path & "\Picked")
        Return path
    End Function

    ''' <summary>
    ''' Runs show on an STA thread, waits for its dialog with this caption, lets look check it,
    ''' types into the file name edit, presses the button and returns what show returned. On any
    ''' failure the open dialog is cancelled.
    ''' </summary>
    Private Function Answer(Of T)(ByVal show As Func(Of T), ByVal caption As String, ByVal typed As String, ByVal button As Integer, Optional ByVal look As Action(Of IntPtr) = Nothing) As T
        Dim result As T = Nothing, failure As Exception = Nothing, dialog As IntPtr
        Dim thread As New Threading.Thread(Sub()
                                               Try
                                                   result = show()
                                               Catch ex As Exception
                                                   failure = ex
                                               End Try
                                           End Sub)
        thread.SetApartmentState(Threading.ApartmentState.STA)
        thread.IsBackground = True
        thread.Start()
        Try
            WaitFor(Function()
                        dialog = TopWindowWith(IDCANCEL)
                        Return Not thread.IsAlive OrElse WindowText(dialog) = caption
                    End Function, "the dialog titled " & caption, 30)
            Check(dialog <> IntPtr.Zero, "no dialog shown")
            If look IsNot Nothing Then look(dialog)
            If typed IsNot Nothing Then SendMessage_String(GetDlgItem(dialog, ID_FILENAME), WM_SETTEXT, 0, typed)
            PostMessage(dialog, WM_COMMAND, button, IntPtr.Zero)
            Check(thread.Join(30000), "the dialog did not return")
        Catch ex As Exception
            PostMessage(TopWindowWith(IDCANCEL), WM_COMMAND, IDCANCEL, IntPtr.Zero)
            thread.Join(30000)
            Throw If(failure, ex)
        End Try
        If failure IsNot Nothing Then Throw failure
        Return result
    End Function

    Private Function ChildWithText(ByVal parent As IntPtr, ByVal text As String) As IntPtr
        Dim found As IntPtr = IntPtr.Zero
        EnumChildWindows(parent, Function(h As IntPtr, l As Integer)
                                     If WindowText(h) = text Then found = h
                                     Return found = IntPtr.Zero
                                 End Function, 0)
        Return found
    End Function

End Module
