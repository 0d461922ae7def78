Imports Microsoft.Win32

''' <summary>
''' The restore job, through the running wizard and through Action_Restore alone.
''' </summary>
Module RestoreTests

    ''' <summary>
    ''' Installs the product and backs up the chosen parts with the backup job; returns the folder.
    ''' </summary>
    Private Function MakeBackup(ByVal name As String, ByVal parts As ModuleWizard.BackupOptions) As String
        ' Installs fresh product data, then resets and reloads settings so the paths point at that
        ' install. Action_Backup then runs directly with these options, writing into
        ' location\Backup inside a fresh temp folder.
        Product.Install()
        ResetSettings()
        LoadIniSettings()
        parts.m_location = NewFolder(name)
        parts.m_folder = "Backup"
        params.m_backup = parts
        Action_Backup()
        Return IO.Path.Combine(parts.m_location, "Backup")
    End Function

    Private Sub RestoreSettings(ByVal folder As String)
        ' Replaces params.m_restore on each call. It restores settings and incoming methods with
        ' Action_Restore alone, without the wizard.
        params.m_restore = New ModuleWizard.RestoreOptions With {.m_folder = folder, .m_restore_Settings = True, .m_restore_IncomingMethods = True}
        Action_Restore()
    End Sub

    Public Sub RestoreOfChosenItemsThroughWizard()
        Dim backup As String = MakeBackup("BelraTix restore", New ModuleWizard.BackupOptions With {.m_save_Settings = True, .m_save_IncomingMethods = True})
        ' Retries is changed after the backup was taken. Reading 3 once the wizard ends shows that
        ' the backup's value was written back.
        WritePrivateProfileString("Fax", "Retries", "9", Data("settings.ini"))
        StartWizard()
        PressAndWaitFor(BTN_NEXT, 1005)
        Click(1006)
        ' Clicks are posted, so the test waits for the radio button to report checked before
        ' pressing Next.
        WaitFor(Function() ItemChecked(1006), "Restore to be chosen")
        PressAndWaitFor(BTN_NEXT, 1041)
        ' Typed with a trailing backslash. The completion page is expected to show the folder
        ' without it.
        SetItemText(1041, backup & "\")
        PressAndWaitFor(BTN_NEXT, 1071)
        ' The backup holds only settings and incoming methods, so only 1072 and 1073 may be
        ' enabled. And, not AndAlso, evaluates every item.
        Check(Not ItemEnabled(1071) And ItemEnabled(1072) And ItemEnabled(1073) And Not ItemEnabled(1074) And Not ItemEnabled(1075), "only the parts the backup holds are enabled")
        Click(1072)
        Click(1073)
        ' Posted messages to one thread are handled in order, so once 1073 is unchecked, 1072 has
        ' been handled too.
        WaitFor(Function() Not ItemChecked(1073), "the items to be unchecked")
        ' With nothing chosen, Next must raise the message box and leave the page where it is.
        Press(BTN_NEXT)
        Same("At least one item should be selected.", TakeMessageBox(), "message")
        Click(1072)
        Click(1073)
        WaitFor(Function() ItemChecked(1073), "the items to be checked")
        Press(BTN_NEXT)
        WaitFor(Function() GetDlgItem(Page(), 1063) <> IntPtr.Zero, "the completion page")
        Same(backup, ItemText(1063), "folder shown")
        ' The chosen parts are listed one per line, settings first.
        Same("Settings" & vbCrLf & "Incoming Methods", ItemText(1065), "contents shown")
        Press(BTN_FINISH)
        ' The restore happens on Finish, so the INI is read only after Main has returned.
        Check(WizardEnded(), "the wizard did not close")
        Same("3", ReadIni("Fax", "Retries", "", Data("settings.ini")), "restored setting")
    End Sub

    ''' <summary>
    ''' The local port, the driver flag, a setting and a template are all changed, and the Deutsch
    ''' language folder is deleted. Expected: port COM9 and flag 0 are kept, Retries returns to the
    ''' backup's 3, the template is restored and the folder is copied back.
    ''' </summary>
    Public Sub RestoreKeepsThisMachinesPortAndDriver()
        Dim backup As String = MakeBackup("BelraTix restore port", New ModuleWizard.BackupOptions With {.m_save_Settings = True})
        WritePrivateProfileString("Options", "ptty", "COM9", Data("settings.ini"))
        WritePrivateProfileString("General", "UseSolmeNexDriver", "0", Data("settings.ini"))
        WritePrivateProfileString("Fax", "Retries", "9", Data("settings.ini"))
        WritePrivateProfileString("Sent", "Subject", "changed", Data("EmailTemplates.ini"))
        IO.Directory.Delete(Data("Language", "Deutsch"), True)
        RestoreSettings(backup)
        Same("COM9|0|3", ReadIni("Options", "ptty", "", Data("settings.ini")) & "|" & ReadIni("General", "UseSolmeNexDriver", "", Data("settings.ini")) & "|" & ReadIni("Fax", "Retries", "", Data("settings.ini")), "ptty|driver|restored setting")
        Same("Fax delivered to %recipient%", ReadIni("Sent", "Subject", "", Data("EmailTemplates.ini")), "restored template")
        Check(IO.File.Exists(Data("Language", "Deutsch", "BelraTix.ini")), "the language folder was not copied")

        ' Second round: with an empty local ptty, the key is expected to be absent after the
        ' restore.
        WritePrivateProfileString("Options", "ptty", "", Data("settings.ini"))
        RestoreSettings(backup)
        Check(Not IniKeyExists("Options", "ptty", Data("settings.ini")), "an empty local ptty is not removed")

        ' Third round: with no local settings.ini at all, the backup's own port COM7 and driver
        ' flag 1 are used.
        IO.File.Delete(Data("settings.ini"))
        RestoreSettings(backup)
        Same("COM7|1", ReadIni("Options", "ptty", "", Data("settings.ini")) & "|" & ReadIni("General", "UseSolmeNexDriver", "", Data("settings.ini")), "the backup's values without a local settings.ini")
    End Sub

    Public Sub RestoreConvertsBackupOf_8_3_1()
        ' The backup's INI files are overwritten with plain text written by WriteAllText, which is
        ' not UTF-16, to look like a backup from the older format.
        Dim backup As String = MakeBackup("BelraTix restore 8.3.1", New ModuleWizard.BackupOptions With {.m_save_Settings = True, .m_save_IncomingMethods = True})
        IO.File.WriteAllText(IO.Path.Combine(backup, "settings.ini"), "[Options]" & vbCrLf & "ptty=COM1" & vbCrLf & "[Fax]" & vbCrLf & "Retries=5" & vbCrLf)
        IO.File.WriteAllText(IO.Path.Combine(backup, "EmailTemplates.ini"), "[Sent]" & vbCrLf & "Subject=Old subject" & vbCrLf)
        IO.File.WriteAllText(IO.Path.Combine(backup, "Language\Deutsch\BelraTix.ini"), "[Form_Main]" & vbCrLf & "Caption=Alt" & vbCrLf)
        IO.Directory.Delete(Data("Language", "Deutsch"), True)
        ' SetValue with a string makes a string value. After the restore, the same value is
        ' expected as a DWord.
        Registry.LocalMachine.CreateSubKey("SOFTWARE\SolmeNex\T38Modem\IncomingMethods\Method1").SetValue("Retries", "4")
        RestoreSettings(backup)
        ' IsOldIni_8_3_1 must reject both restored files. Retries 5 must come from the converted
        ' backup while the local port COM7 stays, and the old Deutsch folder must not be copied.
        Check(Not IsOldIni_8_3_1(Data("settings.ini")) And Not IsOldIni_8_3_1(Data("EmailTemplates.ini")), "the restored files are not UTF-16")
        Same("COM7|5", ReadIni("Options", "ptty", "", Data("settings.ini")) & "|" & ReadIni("Fax", "Retries", "", Data("settings.ini")), "ptty|converted setting")
        Same("Old subject", ReadIni("Sent", "Subject", "", Data("EmailTemplates.ini")), "converted template")
        Check(Not IO.Directory.Exists(Data("Language", "Deutsch")), "an 8.3.1 language folder was copied")
        Same(RegistryValueKind.DWord, Registry.LocalMachine.OpenSubKey("SOFTWARE\SolmeNex\T38Modem\IncomingMethods\Method1").GetValueKind("Retries"), "kind of a number after restore")
    End Sub

    ''' <summary>
    ''' RegSaveKey must fail with 1314 without SeBackupPrivilege, both before and after a restore
    ''' into a key name over the registry's 255-character limit. This shows that the privilege is
    ''' off again after the failed restore.
    ''' </summary>
    Public Sub KeyThatCannotBeMadeIsNotRestoredAndPrivilegesGoOff()
        Dim backup As String = MakeBackup("BelraTix restore key", New ModuleWizard.BackupOptions With {.m_save_IncomingMethods = True})
        Dim hKey As IntPtr, saved As String = IO.Path.Combine(backup, "saved.dat")
        RegOpenKeyEx(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex", 0, &H20019, hKey)
        Try
            Same(1314, RegSaveKey(hKey, saved, IntPtr.Zero), "saving without SeBackupPrivilege")
            Check(Not RegistryRestoreKey(HKEY_LOCAL_MACHINE, "SOFTWARE\" & New String("k"c, 300), IO.Path.Combine(backup, "IncomingMethods_conf.dat"), False, True), "restored into a key name the registry refuses")
            Same(1314, RegSaveKey(hKey, saved, IntPtr.Zero), "saving after that restore")
        Finally
            RegCloseKey(hKey)
        End Try
    End Sub

    Public Sub SourcePageRefusesBadFoldersGoesBackAndBrowses()
        Dim empty As String = NewFolder("BelraTix restore source")
        StartAndGoTo(1005)
        Click(1006)
        WaitFor(Function() ItemChecked(1006), "Restore to be chosen")
        PressAndWaitFor(BTN_NEXT, 1041)
        ' Each bad entry is typed, Next is pressed, and the matching message must appear while
        ' page 1041 stays open. The cases are empty text, a missing subfolder, a name containing
        ' ';', and an existing folder with no backup files.
        For Each bad As String() In {({"", "The specified folder is empty."}),
                                     ({empty & "\missing", "The specified folder is invalid or does not exist."}),
                                     ({empty & ";", "The specified folder is invalid or does not exist."}),
                                     ({empty, "SolmeNex T.38 Modem backup files not detected in the specified folder."})}
            SetItemText(1041, bad(0))
            Press(BTN_NEXT)
            Same(bad(1), TakeMessageBox(), "message for [" & bad(0) & "]")
            Check(GetDlgItem(Page(), 1041) <> IntPtr.Zero, "the page went on for [" & bad(0) & "]")
        Next
        IO.Directory.CreateDirectory(empty & "\Picked")
        Click(1042)
        ' The text box still holds the empty folder from the last loop round. Typing the relative
        ' name Picked into the dialog is expected to give that folder plus \Picked.
        AnswerFolderDialog("Picked")
        Same(empty & "\Picked", ItemText(1041), "browsed folder")
        ' Back from the source page must return to the page with the backup/restore choice.
        PressAndWaitFor(BTN_BACK, 1005)
    End Sub

End Module
