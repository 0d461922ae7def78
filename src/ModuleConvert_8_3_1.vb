Imports Microsoft.Win32

''' <summary>
''' Brings files and keys saved by version 8.3.1 into the 9.1.1 form. 8.3.1 wrote its INI files as
''' ANSI text and its numbers in the registry as REG_SZ; 9.1.1 keeps INI files in UTF-16 (the W
''' profile calls read both) and numbers as REG_DWORD.
''' </summary>
Module ModuleConvert_8_3_1

    ''' <summary>
    ''' True when the file exists and does not begin with the UTF-16LE byte-order mark.
    ''' </summary>
    Public Function IsOldIni_8_3_1(ByVal strFile As String) As Boolean
        If Not IO.File.Exists(strFile) Then Return False
        Dim bom(1) As Byte
        Using fs As New IO.FileStream(strFile, IO.FileMode.Open, IO.FileAccess.Read)
            Return fs.Read(bom, 0, 2) < 2 OrElse bom(0) <> &HFF OrElse bom(1) <> &HFE
        End Using
    End Function

    Public Function IsOldEmailTemplatesIni_8_3_1(ByVal strFile As String) As Boolean
        Return IsOldIni_8_3_1(strFile)
    End Function

    ''' <summary>
    ''' True when any .ini file under the folder is an 8.3.1 ANSI file.
    ''' </summary>
    Public Function IsOldLanguageFiles_8_3_1(ByVal strFolder As String) As Boolean
        For Each strFile As String In IO.Directory.GetFiles(strFolder, "*.ini", IO.SearchOption.AllDirectories)
            If IsOldIni_8_3_1(strFile) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Writes every section and key of strSource into strDestination as a UTF-16LE INI file.
    ''' strDestination's old content goes unless bKeepDestination; strSource is deleted only with
    ''' bDeleteSource.
    ''' </summary>
    Public Sub ConvertSettingsIni_8_3_1_To_9_1_1(ByVal strSource As String, ByVal strDestination As String, ByVal bKeepDestination As Boolean, ByVal bDeleteSource As Boolean)
        If bKeepDestination AndAlso IsOldIni_8_3_1(strDestination) Then
            ' A kept ANSI destination would stay ANSI: its own keys are converted first.
            Dim strOld As String = IO.Path.GetTempFileName()
            IO.File.Move(strDestination, strOld, True)
            ConvertSettingsIni_8_3_1_To_9_1_1(strOld, strDestination, False, True)
        End If
        If Not bKeepDestination OrElse Not IO.File.Exists(strDestination) Then
            ' An empty file holding only the byte-order mark makes the profile calls write UTF-16.
            IO.File.WriteAllBytes(strDestination, New Byte() {&HFF, &HFE})
        End If
        For Each strSection As String In GetIniNames(vbNullString, strSource)
            For Each strKey As String In GetIniNames(strSection, strSource)
                WritePrivateProfileString(strSection, strKey, ReadIni(strSection, strKey, "", strSource), strDestination)
            Next
        Next
        If bDeleteSource Then IO.File.Delete(strSource)
    End Sub

    Public Sub ConvertEmailTemplatesIni_8_3_1_To_9_1_1(ByVal strSource As String, ByVal strDestination As String)
        ConvertSettingsIni_8_3_1_To_9_1_1(strSource, strDestination, False, False)
    End Sub

    ''' <summary>
    ''' The section names of the file, or with a section the key names in it.
    ''' </summary>
    Private Function GetIniNames(ByVal strSection As String, ByVal strFile As String) As String()
        Dim i As Integer, Length As Integer, Sp As String
        Do
            i += 260
            Sp = Space(i)
            Length = GetPrivateProfileString(strSection, vbNullString, "", Sp, i, strFile)
        Loop While Length >= (i - 2)
        Return Left(Sp, Length).Split(New Char() {vbNullChar}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Public Sub ConvertIncomingMethods_8_3_1_To_9_1_1()
        ConvertRegistryNumbers("SOFTWARE\SolmeNex\T38Modem\IncomingMethods")
    End Sub

    Public Sub ConvertOutgoingMethods_8_3_1_To_9_1_1()
        ConvertRegistryNumbers("SOFTWARE\SolmeNex\T38Modem\OutgoingMethods")
    End Sub

    Public Sub ConvertMail2FaxRules_8_3_1_To_9_1_1()
        ConvertRegistryNumbers("SOFTWARE\SolmeNex\T38Modem\Mail2Fax")
    End Sub

    ''' <summary>
    ''' In HKLM\strSubKey (32-bit view) and its subkeys, each REG_SZ value whose text is a whole
    ''' number that fits a DWORD becomes a REG_DWORD of that number.
    ''' </summary>
    Private Sub ConvertRegistryNumbers(ByVal strSubKey As String)
        Using key As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey(strSubKey, True)
            If key Is Nothing Then Exit Sub
            For Each strName As String In key.GetValueNames()
                Dim dwValue As UInteger
                Dim strValue As String = CStr(key.GetValue(strName))
                If key.GetValueKind(strName) = RegistryValueKind.String AndAlso IsItNumber(strValue) AndAlso UInteger.TryParse(strValue, dwValue) Then
                    key.SetValue(strName, BitConverter.ToInt32(BitConverter.GetBytes(dwValue), 0), RegistryValueKind.DWord)
                End If
            Next
            For Each strChild As String In key.GetSubKeyNames()
                ConvertRegistryNumbers(strSubKey & "\" & strChild)
            Next
        End Using
    End Sub

End Module
