Imports Microsoft.Win32

''' <summary>
''' Puts the product on this machine or takes it away, for the tests.
''' </summary>
Module Product

    Private Const UninstallKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"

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

End Module
