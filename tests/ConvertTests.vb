Imports System.IO
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' ModuleConvert_8_3_1: the 8.3.1 ANSI INI files and REG_SZ numbers brought into the 9.1.1 form.
''' </summary>
Module ConvertTests

    ''' <summary>
    ''' Code page 1252 writes "é" as one byte and adds no byte-order mark, so IsOldIni_8_3_1 treats
    ''' the file as old. On .NET Core, GetEncoding(1252) works only after the code-pages provider is
    ''' registered.
    ''' </summary>
    Private Sub WriteAnsi(ByVal file As String, ByVal text As String)
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        IO.File.WriteAllBytes(file, Encoding.GetEncoding(1252).GetBytes(text))
    End Sub

    Public Sub DetectsAnsiIniAndLanguageFiles()
        Dim folder As String = NewFolder("BelraTix convert")
        Try
            WriteAnsi(Path.Combine(folder, "old.ini"), "[General]" & vbCrLf & "Name=Café" & vbCrLf)
            ' Encoding.Unicode makes WriteAllText start the file with FF FE, the mark that
            ' IsOldIni_8_3_1 looks for.
            File.WriteAllText(Path.Combine(folder, "new.ini"), "[General]" & vbCrLf & "Name=Café" & vbCrLf, Encoding.Unicode)
            Check(IsOldIni_8_3_1(Path.Combine(folder, "old.ini")), "ANSI file not old")
            Check(IsOldEmailTemplatesIni_8_3_1(Path.Combine(folder, "old.ini")), "ANSI templates not old")
            Check(Not IsOldIni_8_3_1(Path.Combine(folder, "new.ini")), "UTF-16LE file old")
            ' A missing file counts as not old, rather than raising an error.
            Check(Not IsOldIni_8_3_1(Path.Combine(folder, "missing.ini")), "missing file old")

            Directory.CreateDirectory(Path.Combine(folder, "Old\English"))
            Directory.CreateDirectory(Path.Combine(folder, "New\English"))
            File.Copy(Path.Combine(folder, "old.ini"), Path.Combine(folder, "Old\English\English.ini"))
            File.Copy(Path.Combine(folder, "new.ini"), Path.Combine(folder, "New\English\English.ini"))
            ' The New folder has UTF-16 files at two depths, so the whole tree is searched and
            ' none of them is old.
            File.Copy(Path.Combine(folder, "new.ini"), Path.Combine(folder, "New\Languages.ini"))
            Check(IsOldLanguageFiles_8_3_1(Path.Combine(folder, "Old")), "ANSI language folder not old")
            Check(Not IsOldLanguageFiles_8_3_1(Path.Combine(folder, "New")), "UTF-16LE language folder old")
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    Public Sub ConvertsAnsiSettingsToUtf16ReplacingOrKeepingDestination()
        Dim folder As String = NewFolder("BelraTix convert")
        Dim src As String = Path.Combine(folder, "src.ini"), dst As String = Path.Combine(folder, "dst.ini")
        Try
            ' Two sections and accented text, so a lost section or a mangled character would show
            ' up.
            WriteAnsi(src, "[General]" & vbCrLf & "Name=Café" & vbCrLf & "Port=3" & vbCrLf & "[Options]" & vbCrLf & "Text=déjà vu" & vbCrLf)
            For Each bKeep As Boolean In {False, True}
                ' The destination is rewritten as ANSI on each pass, so each pass starts from the
                ' same file.
                WriteAnsi(dst, "[Old]" & vbCrLf & "Stay=là" & vbCrLf & "[General]" & vbCrLf & "Port=9" & vbCrLf)
                ConvertSettingsIni_8_3_1_To_9_1_1(src, dst, bKeep, False)
                Dim bytes() As Byte = File.ReadAllBytes(dst)
                ' The length must be more than 2, so a file holding only the mark, with no keys
                ' copied, fails.
                Check(bytes.Length > 2 AndAlso bytes(0) = &HFF AndAlso bytes(1) = &HFE, "dst does not start with FF FE (keep " & bKeep & ")")
                Same("Café", ReadIni("General", "Name", "?", dst), "General/Name (keep " & bKeep & ")")
                ' Port comes out as 3 in both passes: source keys are written after any kept
                ' destination keys, so they replace them.
                Same("3", ReadIni("General", "Port", "?", dst), "General/Port (keep " & bKeep & ")")
                Same("déjà vu", ReadIni("Options", "Text", "?", dst), "Options/Text (keep " & bKeep & ")")
                ' The [Old] key survives only when the destination is kept; it is first converted
                ' through a temp file, so "là" keeps its accent. Otherwise the destination is
                ' reset and the default "?" comes back.
                Same(If(bKeep, "là", "?"), ReadIni("Old", "Stay", "?", dst), "Old/Stay (keep " & bKeep & ")")
                ' The source remains because bDeleteSource is False; on the keep pass only the
                ' temp copy is deleted.
                Check(File.Exists(src), "src deleted without bDeleteSource")
            Next
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    Public Sub ConvertsNumericRegistryStringsToDword()
        Const Parent As String = "SOFTWARE\SolmeNex\T38Modem"
        ' Records whether SOFTWARE\SolmeNex existed before the test, so the cleanup removes only
        ' what the test created.
        Dim hadSolmeNex As Boolean
        Using k As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\SolmeNex")
            hadSolmeNex = k IsNot Nothing
        End Using
        Try
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(Parent & "\IncomingMethods")
                ' The values cover each case: a numeric string, a non-numeric string, a value that
                ' is already a DWORD, and a numeric string one subkey down.
                key.SetValue("Port", "5", RegistryValueKind.String)
                key.SetValue("Name", "Line 1", RegistryValueKind.String)
                key.SetValue("Count", 7, RegistryValueKind.DWord)
                Using child As RegistryKey = key.CreateSubKey("Method1")
                    child.SetValue("Timeout", "30", RegistryValueKind.String)
                End Using
            End Using
            ConvertIncomingMethods_8_3_1_To_9_1_1()
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(Parent & "\IncomingMethods")
                Same(RegistryValueKind.DWord, key.GetValueKind("Port"), "Port kind")
                ' A DWORD value reads back as Integer 5, not the string "5".
                Same(5, key.GetValue("Port"), "Port")
                Same(RegistryValueKind.String, key.GetValueKind("Name"), "Name kind")
                Same("Line 1", key.GetValue("Name"), "Name")
                Same(RegistryValueKind.DWord, key.GetValueKind("Count"), "Count kind")
                ' A value that was already a DWORD is left as it was.
                Same(7, key.GetValue("Count"), "Count")
                Using child As RegistryKey = key.OpenSubKey("Method1")
                    ' The subkey's value is converted too, through the recursion into child keys.
                    Same(RegistryValueKind.DWord, child.GetValueKind("Timeout"), "Method1/Timeout kind")
                    Same(30, child.GetValue("Timeout"), "Method1/Timeout")
                End Using
            End Using
        Finally
            ' When SolmeNex already existed, only the test's own key tree is removed; otherwise
            ' the whole SolmeNex key goes, and the missing-key flag False keeps a later absence
            ' from raising an error.
            If hadSolmeNex Then
                Registry.LocalMachine.DeleteSubKeyTree(Parent & "\IncomingMethods", False)
            Else
                Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\SolmeNex", False)
            End If
        End Try
    End Sub

End Module
