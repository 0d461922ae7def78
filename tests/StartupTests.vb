Imports System.Threading

''' <summary>
''' What the program does as it starts: finding the product, its language, closing its components,
''' and a second start.
''' </summary>
Module StartupTests

    ''' <summary>
    ''' The LanguageID the tests write into settings.ini and language files. IDs the program
    ''' generates are checked to be 18 characters long.
    ''' </summary>
    Private Const DeutschId As String = "7D3E0F1A62B84C9027"

    ''' <summary>
    ''' Three searches in order: the Uninstall entry gives InstallLocation and version 9.1.1 with
    ''' major 9. A copy of the config program beside the test program then wins over the entry. With
    ''' no entry and no copy, no product is found.
    ''' </summary>
    Public Sub FindsProductBesideProgramElseByUninstallEntryElseNone()
        Product.Install()
        ResetSettings()
        LoadIniSettings()
        Same(InstallLocation, path_App, "product by Uninstall entry")
        Same("9.1.1", app_Version, "version")
        Same(9, app_VersionMajor, "major version")

        Dim beside As String = IO.Path.Combine(Windows.Forms.Application.StartupPath, "SolmeNexModemConfig.exe")
        IO.File.Copy(IO.Path.Combine(InstallLocation, "SolmeNexModemConfig.exe"), beside, True)
        Try
            ResetSettings()
            LoadIniSettings()
            Same(Windows.Forms.Application.StartupPath, path_App, "product beside the program")
        Finally
            ' Deletes the copy so later starts find the product by its Uninstall entry again.
            IO.File.Delete(beside)
        End Try

        Product.Remove()
        ResetSettings()
        LoadIniSettings()
        ' Concatenating with "" makes a Nothing path compare equal to "".
        Same("", path_App & "", "no product")
    End Sub

    Public Sub TranslatedLanguageFileGivesWizardTexts()
        Product.Install()
        ' Written before StartWizard, which resets settings, so the start reads this LanguageID.
        WritePrivateProfileString("General", "LanguageID", DeutschId, Data("settings.ini"))
        StartWizard()
        Same(Data("Language", "Deutsch"), path_LanguageFolder, "language folder")
        Same("SolmeNex T.38 Modem Sicherungs- und Wiederherstellungs-Assistent", WindowText(Sheet), "caption")
        Same("Mit diesem Assistenten sichern Sie die Einstellungen und Dateien von SolmeNex T.38 Modem oder stellen sie wieder her.", ItemText(1002), "translated text")
        ' A text missing from the translated file falls back to the English one.
        Same("To continue, click Next.", ItemText(1003), "text the file lacks")
    End Sub

    Public Sub LanguageIdsMadeUniqueAndStaleIdRemoved()
        Product.Install()
        Dim english As String = Data("Language", "English", "SolmeNexModemConfig.ini")
        Dim deutsch As String = Data("Language", "Deutsch", "SolmeNexModemConfig.ini")
        ' The English folder and settings.ini both carry the Deutsch ID, so two folders now share
        ' one ID. Exactly one may keep it, the other must get a new 18-character ID, and the
        ' folder keeping it is the one chosen.
        WritePrivateProfileString("Options_Language", "LanguageID", DeutschId, english)
        WritePrivateProfileString("General", "LanguageID", DeutschId, Data("settings.ini"))
        ResetSettings()
        LoadIniSettings()
        Dim ids() As String = {ReadIni("Options_Language", "LanguageID", "", english), ReadIni("Options_Language", "LanguageID", "", deutsch)}
        Check(ids.Count(Function(id) id = DeutschId) = 1, "one folder keeps the shared ID: " & String.Join(", ", ids))
        Check(ids.All(Function(id) Len(id) = 18), "the other gets a new ID: " & String.Join(", ", ids))
        Check(path_LanguageFolder.EndsWith(If(ids(0) = DeutschId, "English", "Deutsch")), "the folder keeping the ID is chosen: " & path_LanguageFolder)

        ' Passing Nothing as the value deletes the key. The English folder then has no ID, and
        ' "0000" in settings.ini matches no folder.
        WritePrivateProfileString("Options_Language", "LanguageID", Nothing, english)
        WritePrivateProfileString("General", "LanguageID", "0000", Data("settings.ini"))
        ResetSettings()
        LoadIniSettings()
        Same(18, Len(ReadIni("Options_Language", "LanguageID", "", english)), "length of the ID given to a folder without one")
        Check(Not IniKeyExists("General", "LanguageID", Data("settings.ini")), "a stale LanguageID is removed")
        Same("", path_LanguageFolder, "no folder for a stale ID")
    End Sub

    Public Sub UnloadClosesControlPanelsAndStopsManager()
        Product.Install()
        Dim panel As Process = Process.Start(IO.Path.Combine(InstallLocation, "SolmeNexModemConfig.exe"))
        WaitFor(Function() FindMyWindow(1) <> IntPtr.Zero, "the control panel")
        Dim managerSeen As Boolean = False
        ' Polls every 20 ms from before the unload, so a manager process that appears at any point
        ' during UnloadSolmeNexComponents is noticed.
        Dim watcher As New Thread(Sub()
                                      While Not managerSeen AndAlso Not panel Is Nothing
                                          managerSeen = Process.GetProcessesByName("SolmeNexModemManager").Length > 0
                                          Thread.Sleep(20)
                                      End While
                                  End Sub)
        watcher.IsBackground = True
        watcher.Start()
        ResetSettings()
        LoadIniSettings()
        UnloadSolmeNexComponents()
        ' The panel's window must be gone as soon as UnloadSolmeNexComponents returns, and its
        ' process must exit within 10 seconds.
        Check(FindMyWindow(1) = IntPtr.Zero, "the control panel is still open")
        Check(panel.WaitForExit(10000), "the control panel did not exit")
        WaitFor(Function() managerSeen, "the manager to run", 5)
    End Sub

    Public Sub SecondStartBringsOpenWizardBackAndEnds()
        Product.Remove()
        StartWizard()
        ' Minimized first, so that restoring the window is visible as IsIconic turning false.
        ShowWindow(Sheet, SW_MINIMIZE)
        Dim second As New Thread(AddressOf ModuleWizard.Main)
        ' A second Main on another thread must end within 10 seconds. It should restore the open
        ' sheet and leave FindMyWindow(0) pointing at that same sheet.
        second.Start()
        Check(second.Join(10000), "the second start did not end")
        Check(Not IsIconic(Sheet), "the open wizard was not restored")
        Same(Sheet, FindMyWindow(0), "the open wizard")
    End Sub

End Module
