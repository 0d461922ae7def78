Module ModuleFindWindow

    Const WINDOWTITLE_BACKUP_RESTORE_WIZARD As String = "Fax Voip T.38 Modem Backup or Restore Wizard"
    ''' <summary>
    ''' Windows are found by the exact text of a child window. This suffixed title must stay
    ''' identical wherever the marker child is created.
    ''' </summary>
    Public Const WINDOWTITLE_BACKUP_RESTORE_WIZARD_CHILD As String = WINDOWTITLE_BACKUP_RESTORE_WIZARD & " mnbvcxz"

    Const WINDOWTITLE_SETUP As String = "Fax Voip T.38 Modem Control Panel"
    Public Const WINDOWTITLE_SETUP_CHILD As String = WINDOWTITLE_SETUP & " zxcvbnm"


    ''' <summary>
    ''' Module-level result shared by every search. It holds the handle from the latest FindMyWindow
    ''' call.
    ''' </summary>
    Private hwndEnumTarget As IntPtr
    ' lParam = 0 -> FindBackupRestoreWizard
    ' lParam = 1 -> SetupCenter

    Function FindMyWindow(ByVal window_id As Integer) As IntPtr
        ' Search all of the top level windows for the one
        ' that has our ID from EnumProc.
        hwndEnumTarget = IntPtr.Zero
        ' EnumWindows calls EnumProc synchronously for each top-level window, with window_id
        ' passed as lParam. Any ID other than 0 or 1 never matches, so zero is returned.
        Call EnumWindows(AddressOf EnumProc, window_id)

        ' Return the result.
        Return hwndEnumTarget
    End Function

    ' See if this is the window we are looking for.
    Private Function EnumProc(ByVal app_hwnd As IntPtr, ByVal lParam As Integer) As Boolean
        Dim modemSetupFound, backupRestoreWizardFoundChild As IntPtr

        If lParam = 0 Then
            ' IntPtr.Zero as the start child and Nothing as the class search direct children of
            ' any class, by window text only.
            backupRestoreWizardFoundChild = FindWindowEx(app_hwnd, IntPtr.Zero, Nothing, WINDOWTITLE_BACKUP_RESTORE_WIZARD_CHILD)
            If backupRestoreWizardFoundChild <> IntPtr.Zero Then
                ' See if this window matches.
                hwndEnumTarget = app_hwnd
                ' Returning False stops the enumeration at the first match.
                Return False
            End If
        ElseIf lParam = 1 Then
            modemSetupFound = FindWindowEx(app_hwnd, IntPtr.Zero, Nothing, WINDOWTITLE_SETUP_CHILD)
            If modemSetupFound <> IntPtr.Zero Then
                ' See if this window matches.
                hwndEnumTarget = app_hwnd
                Return False
            End If
        End If

        ' Continue searching.
        Return True
    End Function
End Module
