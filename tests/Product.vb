Imports Microsoft.Win32

''' <summary>
''' Puts the product's stand-in on this machine, as stubs/SolmeNexModem/install left it, or takes
''' it away, for the tests.
''' </summary>
Module Product

    Private Const UninstallKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
    Public Const InstallLocation As String = "C:\Program Files\SolmeNex Modem"
    Public ReadOnly DataFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "SolmeNex Modem")
    Public ReadOnly StubFolder As String = IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "..\..\stubs\SolmeNexModem"))

    ''' <summary>
    ''' The Uninstall entry, fresh sample data and the product's registry keys.
    ''' </summary>
    Public Sub Install()
        Remove()
        Registry.LocalMachine.CreateSubKey(UninstallKey & "\SolmeNex T.38 Modem").SetValue("InstallLocation", InstallLocation)
        If IO.Directory.Exists(DataFolder) Then IO.Directory.Delete(DataFolder, True)
        FileIO.FileSystem.CopyDirectory(IO.Path.Combine(StubFolder, "ProgramData"), DataFolder)
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\SolmeNex", False)
        Process.Start("reg.exe", "import """ & IO.Path.Combine(StubFolder, "product.reg") & """ /reg:32").WaitForExit()
    End Sub

    ''' <summary>
    ''' Removes every Uninstall entry whose name starts with "SolmeNex", so no product is found.
    ''' </summary>
    Public Sub Remove()
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(UninstallKey, True)
            For Each name As String In key.GetSubKeyNames()
                If name.StartsWith("SolmeNex", StringComparison.OrdinalIgnoreCase) Then key.DeleteSubKeyTree(name)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A path under the product's data folder.
    ''' </summary>
    Public Function Data(ByVal ParamArray parts() As String) As String
        Return IO.Path.Combine({DataFolder}.Concat(parts).ToArray())
    End Function

End Module
