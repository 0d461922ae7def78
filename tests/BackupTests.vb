Imports System.Text.RegularExpressions

''' <summary>
''' The backup job, through the running wizard and through Action_Backup alone.
''' </summary>
Module BackupTests

    ''' <summary>
    ''' WM_USER + 7. With wParam 0 it returns the upper limit of the bar's range.
    ''' </summary>
    Private Const PBM_GETRANGE As Integer = &H400 + 7

    Public Sub BackupOfChosenItemsThroughWizard()
        ' The long name makes the location long enough for the completion page to shorten it, as
        ' checked further down.
        Dim location As String = NewFolder("BelraTix backups of the modem settings, made weekly")
        StartAndGoTo(1005)
        Check(ItemChecked(1005), "Back up starts checked")
        PressAndWaitFor(BTN_NEXT, 1008)
        Check(ItemChecked(1008) And Not ItemEnabled(1012), "All starts selected with the items disabled")
        Click(1010)
        WaitFor(Function() ItemEnabled(1012), "the items to be enabled")
        ' The license item is only available when a key is present; here there is none.
        Check(Not ItemEnabled(1011) And Not ItemChecked(1011), "License stays disabled and unchecked without a key")
        ' Under "All" the four items start checked, so one click each leaves them all unchecked.
        ' The wait is on 1015, the last one clicked.
        For Each id As Integer In {1012, 1013, 1014, 1015}
            Click(id)
        Next
        WaitFor(Function() Not ItemChecked(1015), "the items to be unchecked")
        Press(BTN_NEXT)
        ' With nothing chosen, Next gives this message and the page stays, which the next line
        ' confirms.
        Same("At least one item should be selected.", TakeMessageBox(), "message")
        Check(GetDlgItem(Page(), 1008) <> IntPtr.Zero, "the page changed")
        ' From the contents shown later, 1012 is Settings and 1014 is Outgoing Methods.
        Click(1012)
        Click(1014)
        WaitFor(Function() ItemChecked(1014), "the items to be checked")
        PressAndWaitFor(BTN_NEXT, 1023)
        Same(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), ItemText(1023), "location")
        ' The default name ends in five two-digit parts, date then hour and minute.
        Check(Regex.IsMatch(ItemText(1026), "^T38Modem_Backup_9_1_1_\d\d-\d\d-\d\d_\d\d-\d\d$"), "name " & ItemText(1026))
        SetItemText(1023, location)
        Click(1024)
        ' The Browse button's folder dialog is answered with the subfolder Picked, so the location
        ' becomes location\Picked.
        AnswerFolderDialog("Picked")
        Same(location & "\Picked", ItemText(1023), "browsed location")
        SetItemText(1023, location)
        SetItemText(1026, "Weekly")
        Press(BTN_NEXT)
        WaitFor(Function() GetDlgItem(Page(), 1033) <> IntPtr.Zero, "the completion page")
        ' The first three characters, the drive root, then "... " and the last 51 characters: a
        ' 70-character path shows as 3 + 4 + 51 characters.
        Same(Left(location, 3) & "... " & Right(location, 51), ItemText(1033), "long location shortened")
        Same("Weekly", ItemText(1035), "folder shown")
        Same("Settings" & vbCrLf & "Outgoing Methods", ItemText(1037), "contents shown")
        Press(BTN_FINISH)
        Check(WizardEnded(), "the wizard did not close")
        Dim backup As String = IO.Path.Combine(location, "Weekly")
        ' Settings brings settings.ini, EmailTemplates.ini and the Language folder; Outgoing
        ' Methods brings OutgoingMethods_conf.dat. Entries are sorted so the order does not depend
        ' on the file system.
        Same("EmailTemplates.ini,Language,OutgoingMethods_conf.dat,settings.ini", String.Join(",", IO.Directory.GetFileSystemEntries(backup).Select(Function(p) IO.Path.GetFileName(p)).OrderBy(Function(n) n)), "backup files")
        Check(IO.File.Exists(IO.Path.Combine(backup, "Language\Deutsch\BelraTix.ini")), "the language files were not copied")
        WaitFor(Function() Process.GetProcessesByName("explorer").Any(Function(p) p.MainWindowTitle.Contains("Weekly")), "Explorer on the backup folder")
    End Sub

    Public Sub ActionBackupWritesOnlyChosenItemsAndFillsBar()
        Product.Install()
        ResetSettings()
        LoadIniSettings()
        Dim location As String = NewFolder("BelraTix action backup")
        ' The options are set directly, so Action_Backup runs without the pages; three items are
        ' chosen and Outgoing Methods is left out.
        params.m_backup = New ModuleWizard.BackupOptions With {.m_location = location, .m_folder = "Set", .m_save_Settings = True, .m_save_IncomingMethods = True, .m_save_Mail2FaxRules = True}
        Using page As New Form
            Dim bar As IntPtr = CreateWindowEx(0, "msctls_progress32", "", &H50000000, 0, 0, 100, 10, page.Handle, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
            Action_Backup(page.Handle)
            ' Both the upper limit and the position are 5, so the backup left the bar full.
            Same(5, SendMessage(bar, PBM_GETRANGE, 0, IntPtr.Zero), "the bar's range")
            Same(5, SendMessage(bar, PBM_GETPOS, 0, IntPtr.Zero), "the bar's position")
            SetProgressRange(bar, 0, 40000)
            ' 40000 is above 32767, the largest value a 16-bit range can hold, so it reads back
            ' whole only if SetProgressRange keeps the full value.
            Same(40000, SendMessage(bar, PBM_GETRANGE, 0, IntPtr.Zero), "a range above 32767")
        End Using
        ' Only the three chosen items appear; OutgoingMethods_conf.dat is absent.
        Same("EmailTemplates.ini,IncomingMethods_conf.dat,Language,Mail2Fax_conf.dat,settings.ini", String.Join(",", IO.Directory.GetFileSystemEntries(IO.Path.Combine(location, "Set")).Select(Function(p) IO.Path.GetFileName(p)).OrderBy(Function(n) n)), "backup files")
    End Sub

    Public Sub DestinationPageRefusesBadLocationsAndNames()
        Dim location As String = NewFolder("BelraTix destination")
        StartAndGoTo(1005, 1008, 1023)
        ' Each row holds a location, a name and the message expected for them. The Browse button
        ' still being enabled shows the page did not move on.
        For Each bad As String() In {({"", "x", "The specified folder is empty."}),
                                     ({location & "\missing", "x", "The specified folder is invalid or does not exist."}),
                                     ({location & ";", "x", "The specified folder is invalid or does not exist."}),
                                     ({location, "", "The specified folder name is empty."}),
                                     ({location, "a\b", "The folder name you entered is not valid."}),
                                     ({location, "a/b", "The folder name you entered is not valid."})}
            SetItemText(1023, bad(0))
            SetItemText(1026, bad(1))
            Press(BTN_NEXT)
            Same(bad(2), TakeMessageBox(), "message for [" & bad(0) & "] [" & bad(1) & "]")
            Check(ItemEnabled(1024), "the page went on for [" & bad(0) & "] [" & bad(1) & "]")
        Next
        ' A name no folder can have stops the backup with the error and gives the page back.
        SetItemText(1023, location)
        ' "a*b" gets past the page's own name checks, which reject only \ and /, but no folder can
        ' have that name, so the failure comes from the backup itself.
        SetItemText(1026, "a*b")
        Press(BTN_NEXT)
        Check(TakeMessageBox().Contains(location & "\a*b"), "the error does not name the folder")
        WaitFor(Function() ItemEnabled(1026), "the page's inputs")
        Check(GetDlgItem(Page(), 1026) <> IntPtr.Zero, "the page went on")
        SetItemText(1026, "ab")
        PressAndWaitFor(BTN_NEXT, 1033)
        ' After the error the same page accepts a corrected name and the backup is made.
        Check(IO.Directory.Exists(location & "\ab"), "no backup with the mended name")
    End Sub

End Module
