Imports System.Runtime.InteropServices

Module ModuleASProtect

    Declare Unicode Function GetModuleHandle Lib "kernel32" Alias "GetModuleHandleW" (ByVal lpModuleName As String) As IntPtr
    Declare Unicode Function LoadLibrary Lib "kernel32" Alias "LoadLibraryW" (ByVal lpLibFileName As String) As IntPtr
    Declare Ansi Function GetProcAddress Lib "kernel32" (ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr

    ''' <summary>
    ''' Field order and sizes must match the native structure. Each flag is marshalled as a one-byte
    ''' I1 rather than the default four-byte BOOL, so the block is 8 bytes: ModeId plus seven flags.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> Structure MODE_STATUS
        Public ModeId As Byte

        <MarshalAsAttribute(UnmanagedType.I1)> Public IsRegistered As Boolean
        <MarshalAsAttribute(UnmanagedType.I1)> Public IsKeyPresent As Boolean
        <MarshalAsAttribute(UnmanagedType.I1)> Public IsWrongHardwareID As Boolean
        <MarshalAsAttribute(UnmanagedType.I1)> Public IsKeyExpired As Boolean
        <MarshalAsAttribute(UnmanagedType.I1)> Public IsModeExpired As Boolean
        <MarshalAsAttribute(UnmanagedType.I1)> Public IsBlackListedKey As Boolean
        <MarshalAsAttribute(UnmanagedType.I1)> Public IsModeActivated As Boolean
    End Structure

    ''' <summary>
    ''' Key and Name use VBByRefStr, so the native side may rewrite the text. The wrappers take them
    ''' ByVal, so any change stays local and never reaches their callers.
    ''' </summary>
    <DllImport("License.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Function CPP7_Check_Key(
         <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Key As String,
         <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Name As String, ByRef ModeStatus As MODE_STATUS) As Boolean
    End Function

    <DllImport("License.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Function CPP7_Check_KeyAndDecrypt(
             <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Key As String,
             <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Name As String,
             SaveKey As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Returns a pointer to an ANSI string owned by the library. It is read with PtrToStringAnsi
    ''' and never freed here.
    ''' </summary>
    <DllImport("License.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Function CPP7_Get_HardwareID() As IntPtr
    End Function

    <DllImport("License.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Function CPP7_Get_HardwareIDEx(ModeId As Byte) As IntPtr
    End Function

    <DllImport("License.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Function CPP7_Get_KeyDate(ModeId As Byte, ByRef Day As Integer, ByRef Month As Integer, ByRef Year As Integer) As Boolean
    End Function

    <DllImport("License.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Function CPP7_Get_KeyExpirationDate(ModeId As Byte, ByRef Day As Integer, ByRef Month As Integer, ByRef Year As Integer) As Boolean
    End Function


    <DllImport("License.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Function CPP7_Get_ModeInformation_Info(ModeId As Byte, ByRef ModeStatus As MODE_STATUS) As Boolean
    End Function

    <DllImport("License.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Function CPP7_Get_ModeInformation_ModeName(ModeId As Byte) As IntPtr
    End Function

    <DllImport("License.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Function CPP7_Get_RegistrationInformation_Name(ModeId As Byte) As IntPtr
    End Function

    <DllImport("License.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Function CPP7_Get_RegistrationInformation_Key(ModeId As Byte) As IntPtr
    End Function

    <DllImport("License.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Function CPP7_Get_RegistrationKeys() As IntPtr
    End Function

    <DllImport("License.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Function CPP7_Get_TrialDays(ModeId As Byte, ByRef Total As Integer, ByRef Left As Integer) As Boolean
    End Function

    <DllImport("License.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Function CPP7_Remove_Key(ModeId As Byte) As Boolean
    End Function

    <DllImport("License.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Function CPP_Get_SafeHardware_ID() As IntPtr
    End Function

    <DllImport("License.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Function CPP_Get_Hardware_ID() As IntPtr
    End Function

    ''' <summary>
    ''' These imports name License.dll, not PathToDll. Loading the file at PathToDll first lets the
    ''' import calls find that already loaded module when its file name matches.
    ''' </summary>
    Function My7_Get_HardwareID(PathToDll As String) As String
        Dim aDll As IntPtr
        Dim aMethod As IntPtr
        Dim hwid As String

        ' Inicijalizacija vrijednosti 
        hwid = ""

        ' Pronadji hanle od libraryja ako vec postoji, ako ne postoji onda load-saj library 
        aDll = GetModuleHandle(PathToDll)
        ' GetModuleHandle comes first so an already loaded copy is reused. The handle from
        ' LoadLibrary is kept, so the library stays loaded for the process.
        If aDll = IntPtr.Zero Then aDll = LoadLibrary(PathToDll)

        ' Ucitaj adresu metode 
        If aDll <> IntPtr.Zero Then
            ' The address is only tested for zero and the call still goes through the import. A
            ' missing export therefore yields an empty result instead of an
            ' EntryPointNotFoundException.
            aMethod = GetProcAddress(aDll, "CPP7_Get_HardwareID")

            ' Ako je odredjena adresa metode 
            If aMethod <> IntPtr.Zero Then
                ' Ona postoji 
                ' Punjenje varijable 
                hwid = Marshal.PtrToStringAnsi(CPP7_Get_HardwareID())
            End If
        End If

        ' Callers get "" both when the library cannot be loaded and when the export is missing. If
        ' the library returns a null pointer, PtrToStringAnsi gives Nothing instead.
        Return hwid
    End Function

    Function My7_Get_HardwareIDEx(PathToDll As String, ModeId As Byte) As String
        Dim aDll As IntPtr
        Dim aMethod As IntPtr
        Dim hwid As String

        ' Inicijalizacija vrijednosti 
        hwid = ""

        ' Pronadji hanle od libraryja ako vec postoji, ako ne postoji onda load-saj library 
        aDll = GetModuleHandle(PathToDll)
        If aDll = IntPtr.Zero Then aDll = LoadLibrary(PathToDll)

        ' Ucitaj adresu metode 
        If aDll <> IntPtr.Zero Then
            aMethod = GetProcAddress(aDll, "CPP7_Get_HardwareIDEx")

            ' Ako je odredjena adresa metode 
            If aMethod <> IntPtr.Zero Then
                ' Ona postoji 
                ' Punjenje varijable 
                hwid = Marshal.PtrToStringAnsi(CPP7_Get_HardwareIDEx(ModeId))
            End If
        End If

        Return hwid
    End Function


    Function My7_Check_Key(PathToDll As String, Key As String, Name As String) As Boolean
        Dim aDll As IntPtr
        Dim aMethod As IntPtr
        Dim ok As Boolean
        Dim status As New MODE_STATUS

        ' Inicijalizacija vrijednosti 
        ok = False

        ' Len treats Nothing as 0, so a missing key or name returns False without loading the
        ' library.
        If Len(Key) = 0 Or Len(Name) = 0 Then Exit Function

        ' Pronadji hanle od libraryja ako vec postoji, ako ne postoji onda load-saj library 
        aDll = GetModuleHandle(PathToDll)
        If aDll = IntPtr.Zero Then aDll = LoadLibrary(PathToDll)

        ' Ucitaj adresu metode 
        If aDll <> IntPtr.Zero Then
            ' The status block is filled by the call but is not returned. Callers see only the
            ' Boolean result.
            aMethod = GetProcAddress(aDll, "CPP7_Check_Key")

            ' Ako je odredjena adresa metode 
            If aMethod <> IntPtr.Zero Then
                ' Ona postoji 
                ' Punjenje varijable 
                ok = CPP7_Check_Key(Key, Name, status)
            End If
        End If

        Return ok
    End Function


    ''' <summary>
    ''' SaveKey defaults to True and is passed through unchanged.
    ''' </summary>
    Function My7_Check_KeyAndDecrypt(PathToDll As String, Key As String, Name As String, Optional SaveKey As Boolean = True) As Boolean
        Dim aDll As IntPtr
        Dim aMethod As IntPtr
        Dim ok As Boolean

        ' Inicijalizacija vrijednosti 
        ok = False

        ' An empty or Nothing key or name returns False before the library is touched.
        If Len(Key) = 0 Or Len(Name) = 0 Then Exit Function

        ' Pronadji hanle od libraryja ako vec postoji, ako ne postoji onda load-saj library 
        aDll = GetModuleHandle(PathToDll)
        If aDll = IntPtr.Zero Then aDll = LoadLibrary(PathToDll)

        ' Ucitaj adresu metode 
        If aDll <> IntPtr.Zero Then
            aMethod = GetProcAddress(aDll, "CPP7_Check_KeyAndDecrypt")

            ' Ako je odredjena adresa metode 
            If aMethod <> IntPtr.Zero Then
                ' Ona postoji 
                ' Punjenje varijable 
                ok = CPP7_Check_KeyAndDecrypt(Key, Name, SaveKey)
            End If
        End If

        Return ok
    End Function


    ''' <summary>
    ''' ModeId is a Byte, so only modes 0 to 255 can be addressed. Returns False when the library or
    ''' export cannot be found.
    ''' </summary>
    Function My7_Remove_Key(PathToDll As String, ModeId As Byte) As Boolean
        Dim aDll As IntPtr
        Dim aMethod As IntPtr
        Dim ok As Boolean

        ' Inicijalizacija vrijednosti 
        ok = False

        ' Pronadji hanle od libraryja ako vec postoji, ako ne postoji onda load-saj library 
        aDll = GetModuleHandle(PathToDll)
        If aDll = IntPtr.Zero Then aDll = LoadLibrary(PathToDll)

        ' Ucitaj adresu metode 
        If aDll <> IntPtr.Zero Then
            aMethod = GetProcAddress(aDll, "CPP7_Remove_Key")

            ' Ako je odredjena adresa metode 
            If aMethod <> IntPtr.Zero Then
                ' Ona postoji 
                ' Punjenje varijable 
                ok = CPP7_Remove_Key(ModeId)
            End If
        End If

        Return ok
    End Function


    ''' <summary>
    ''' Returns "" when the library or export is missing. It may return Nothing if the library hands
    ''' back a null pointer.
    ''' </summary>
    Function My7_Get_RegistrationInformation_Key(PathToDll As String, ModeId As Byte) As String
        Dim aDll As IntPtr
        Dim aMethod As IntPtr
        Dim k As String

        ' Inicijalizacija vrijednosti 
        k = ""

        ' Pronadji hanle od libraryja ako vec postoji, ako ne postoji onda load-saj library 
        aDll = GetModuleHandle(PathToDll)
        If aDll = IntPtr.Zero Then aDll = LoadLibrary(PathToDll)

        ' Ucitaj adresu metode 
        If aDll <> IntPtr.Zero Then
            aMethod = GetProcAddress(aDll, "CPP7_Get_RegistrationInformation_Key")

            ' Ako je odredjena adresa metode 
            If aMethod <> IntPtr.Zero Then
                ' Ona postoji 
                ' Punjenje varijable 
                k = Marshal.PtrToStringAnsi(CPP7_Get_RegistrationInformation_Key(ModeId))
            End If
        End If

        Return k
    End Function


    Function My7_Get_RegistrationInformation_Name(PathToDll As String, ModeId As Byte) As String
        Dim aDll As IntPtr
        Dim aMethod As IntPtr
        Dim n As String

        ' Inicijalizacija vrijednosti 
        n = ""

        ' Pronadji hanle od libraryja ako vec postoji, ako ne postoji onda load-saj library 
        aDll = GetModuleHandle(PathToDll)
        If aDll = IntPtr.Zero Then aDll = LoadLibrary(PathToDll)

        ' Ucitaj adresu metode 
        If aDll <> IntPtr.Zero Then
            aMethod = GetProcAddress(aDll, "CPP7_Get_RegistrationInformation_Name")

            ' Ako je odredjena adresa metode 
            If aMethod <> IntPtr.Zero Then
                ' Ona postoji 
                ' Punjenje varijable 
                n = Marshal.PtrToStringAnsi(CPP7_Get_RegistrationInformation_Name(ModeId))
            End If
        End If

        Return n
    End Function

    ''' <summary>
    ''' Same loading rules as the other wrappers, using the CPP_Get_SafeHardware_ID export.
    ''' </summary>
    Function My_Get_SafeHardware_ID(PathToDll As String) As String
        Dim aDll As IntPtr
        Dim aMethod As IntPtr
        Dim hwid As String

        ' Inicijalizacija vrijednosti 
        hwid = ""

        ' Pronadji hanle od libraryja ako vec postoji, ako ne postoji onda load-saj library 
        aDll = GetModuleHandle(PathToDll)
        If aDll = IntPtr.Zero Then aDll = LoadLibrary(PathToDll)

        ' Ucitaj adresu metode 
        If aDll <> IntPtr.Zero Then
            aMethod = GetProcAddress(aDll, "CPP_Get_SafeHardware_ID")

            ' Ako je odredjena adresa metode 
            If aMethod <> IntPtr.Zero Then
                ' Ona postoji 
                ' Punjenje varijable 
                hwid = Marshal.PtrToStringAnsi(CPP_Get_SafeHardware_ID())
            End If
        End If

        Return hwid
    End Function

    Function My_Get_Hardware_ID(PathToDll As String) As String
        Dim aDll As IntPtr
        Dim aMethod As IntPtr
        Dim hwid As String

        ' Inicijalizacija vrijednosti 
        hwid = ""

        ' Pronadji hanle od libraryja ako vec postoji, ako ne postoji onda load-saj library 
        aDll = GetModuleHandle(PathToDll)
        If aDll = IntPtr.Zero Then aDll = LoadLibrary(PathToDll)

        ' Ucitaj adresu metode 
        If aDll <> IntPtr.Zero Then
            aMethod = GetProcAddress(aDll, "CPP_Get_Hardware_ID")

            ' Ako je odredjena adresa metode 
            If aMethod <> IntPtr.Zero Then
                ' Ona postoji 
                ' Punjenje varijable 
                hwid = Marshal.PtrToStringAnsi(CPP_Get_Hardware_ID())
            End If
        End If

        Return hwid
    End Function
    ''' <summary>
    ''' Without an existing file path this returns "" and never loads anything. An empty path is the
    ''' default.
    ''' </summary>
    Function My_Get_Hardware_ID_UseAll(Optional PathToDll As String = "") As String
        Dim hwid As String
        If Len(PathToDll) > 0 AndAlso System.IO.File.Exists(PathToDll) = True Then
            hwid = My_Get_SafeHardware_ID(PathToDll)
            ' Len(Nothing) is 0, so a null result from the first call also falls back to the plain
            ' hardware ID.
            If Len(hwid) = 0 Then hwid = My_Get_Hardware_ID(PathToDll)
        Else
            hwid = ""
        End If
        Return hwid
    End Function


End Module
