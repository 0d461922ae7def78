' Shows the shell's folder-picker dialog on Windows Vista or later and returns the chosen
' file-system path. Callers set InitialFolder, DefaultFolder and Title first, then call either
' ShowDialog overload. Each call creates a fresh dialog COM object, applies the options and
' folders, and shows it modally. On success the path is stored in Folder, which only ShowDialog
' can set. On an older Windows version, or when any step fails or is cancelled, ShowDialog returns
' Cancel and Folder keeps its previous value.
Imports System.Runtime.InteropServices
Imports BelraTix.m_IFileDialog

Public Class ISelectFolderDialog
    Implements IDisposable

    ''' <summary>
    ''' COM success HRESULT; every shell call below is compared against it, and any other value,
    ''' including a user cancel, counts as failure.
    ''' </summary>
    Private Const S_OK As UInteger = &H0

    ' http://msdn2.microsoft.com/en-us/library/bb762164(VS.85).aspx
    Private Declare Unicode Function SHCreateItemFromParsingName Lib "shell32.dll" ( _
        ByVal pszPath As String, _
        ByVal pbc As IntPtr, _
        ByRef riid As Guid, _
        ByRef ppv As IShellItem) As Integer

    ''' <summary>
    ''' Folder the dialog opens in; it is applied only when it is not Nothing and the shell can
    ''' parse it.
    ''' </summary>
    Private m_InitialFolder As String
    Public Property InitialFolder() As String
        Get
            Return (m_InitialFolder)
        End Get
        Set(ByVal value As String)
            m_InitialFolder = value
        End Set
    End Property

    ''' <summary>
    ''' Fallback folder that the dialog uses only when it has no folder of its own to restore; a
    ''' parsed InitialFolder takes precedence.
    ''' </summary>
    Private m_DefaultFolder As String
    Public Property DefaultFolder() As String
        Get
            Return (m_DefaultFolder)
        End Get
        Set(ByVal value As String)
            m_DefaultFolder = value
        End Set
    End Property

    ''' <summary>
    ''' Path from the last successful ShowDialog; a cancelled or failed call leaves it unchanged.
    ''' </summary>
    Private m_Folder As String
    Public Property Folder() As String
        Get
            Return (m_Folder)
        End Get
        Private Set(ByVal value As String)
            m_Folder = value
        End Set
    End Property

    Private m_Title As String
    Public Property Title() As String
        Get
            Return (m_Title)
        End Get
        Set(ByVal value As String)
            m_Title = value
        End Set
    End Property


    ''' <summary>
    ''' owner.Handle is read when the dialog is shown, so owner must not be Nothing; otherwise the
    ''' steps match the IntPtr overload.
    ''' </summary>
    Overloads Function ShowDialog(ByVal owner As System.Windows.Forms.IWin32Window) As System.Windows.Forms.DialogResult

        Dim dr As Windows.Forms.DialogResult
        ' Major version 6 and above is Vista or later, where this dialog exists; older systems get
        ' Cancel without any UI.
        If Environment.OSVersion.Version.Major >= 6 Then
            ' A new COM dialog is created per call, so no options, folders or title carry over
            ' from an earlier ShowDialog.
            Dim pfd As IFileDialog = New FileOpenDialogRCW
            Dim dwOptions As UInteger
            ' The current options are read and OR-ed into, which keeps the dialog's own defaults
            ' while adding folder picking and file-system-only results.
            pfd.GetOptions(dwOptions)
            ' Select only folder
            dwOptions = _
                dwOptions Or _
                FOS.FOS_PICKFOLDERS Or _
                FOS.FOS_FORCEFILESYSTEM Or _
                FOS.FOS_NOVALIDATE Or _
                FOS.FOS_NOTESTFILECREATE Or _
                FOS.FOS_DONTADDTORECENT Or _
                FOS.FOS_NOCHANGEDIR Or _
                FOS.FOS_PATHMUSTEXIST
            pfd.SetOptions(dwOptions)
            ' Initial folder
            If Not Me.InitialFolder Is Nothing Then
                Dim i As IShellItem = Nothing
                ' Interface identifier passed as riid, so the shell returns the parsed item
                ' through the IShellItem out parameter.
                Dim guid As Guid = New Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE")
                ' A path the shell cannot parse is skipped silently rather than raising an error.
                If SHCreateItemFromParsingName(Me.InitialFolder, IntPtr.Zero, guid, i) = S_OK Then
                    pfd.SetFolder(i)
                End If
            End If
            ' Default folder
            If Not Me.DefaultFolder Is Nothing Then
                Dim i As IShellItem = Nothing
                Dim guid As Guid = New Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE")
                If SHCreateItemFromParsingName(Me.DefaultFolder, IntPtr.Zero, guid, i) = S_OK Then
                    pfd.SetDefaultFolder(i)
                End If
            End If
            ' Title
            If Not (Me.Title Is Nothing) Then
                pfd.SetTitle(Me.Title)
            End If
            ' Blocks until the user closes the dialog; a cancel returns a non-S_OK HRESULT and
            ' falls through to Cancel.
            If pfd.Show(owner.Handle) = S_OK Then
                Dim ppsi As IShellItem = Nothing
                If pfd.GetResult(ppsi) = S_OK Then
                    Dim pszPath As IntPtr
                    ' SIGDN_FILESYSPATH asks for a plain file-system path for the picked item,
                    ' matching the FOS_FORCEFILESYSTEM option set above.
                    If ppsi.GetDisplayName(SIGDN.SIGDN_FILESYSPATH, pszPath) = S_OK Then
                        If pszPath <> IntPtr.Zero Then
                            Try
                                ' The shell allocated this string with the COM task allocator, so
                                ' Finally frees it even if the conversion throws; dr is returned
                                ' only after that.
                                Me.Folder = Marshal.PtrToStringAuto(pszPath)
                                dr = Windows.Forms.DialogResult.OK
                            Finally
                                Marshal.FreeCoTaskMem(pszPath)
                            End Try
                            Return dr
                        End If
                    End If
                End If
            End If
            Return Windows.Forms.DialogResult.Cancel
        End If

        Return Windows.Forms.DialogResult.Cancel

    End Function

    ''' <summary>
    ''' Same flow as the IWin32Window overload, for callers that only have a raw window handle, such
    ''' as IntPtr.Zero for no owner.
    ''' </summary>
    Overloads Function ShowDialog(ByVal hwndOwner As IntPtr) As System.Windows.Forms.DialogResult

        Dim dr As Windows.Forms.DialogResult
        If Environment.OSVersion.Version.Major >= 6 Then
            Dim pfd As IFileDialog = New FileOpenDialogRCW
            Dim dwOptions As UInteger
            pfd.GetOptions(dwOptions)
            ' Select only folder
            dwOptions = _
                dwOptions Or _
                FOS.FOS_PICKFOLDERS Or _
                FOS.FOS_FORCEFILESYSTEM Or _
                FOS.FOS_NOVALIDATE Or _
                FOS.FOS_NOTESTFILECREATE Or _
                FOS.FOS_DONTADDTORECENT Or _
                FOS.FOS_NOCHANGEDIR Or _
                FOS.FOS_PATHMUSTEXIST
            pfd.SetOptions(dwOptions)
            ' Initial folder
            If Not Me.InitialFolder Is Nothing Then
                Dim i As IShellItem = Nothing
                Dim guid As Guid = New Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE")
                If SHCreateItemFromParsingName(Me.InitialFolder, IntPtr.Zero, guid, i) = S_OK Then
                    pfd.SetFolder(i)
                End If
            End If
            ' Default folder
            If Not Me.DefaultFolder Is Nothing Then
                Dim i As IShellItem = Nothing
                Dim guid As Guid = New Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE")
                If SHCreateItemFromParsingName(Me.DefaultFolder, IntPtr.Zero, guid, i) = S_OK Then
                    pfd.SetDefaultFolder(i)
                End If
            End If
            ' Title
            If Not (Me.Title Is Nothing) Then
                pfd.SetTitle(Me.Title)
            End If
            If pfd.Show(hwndOwner) = S_OK Then
                Dim ppsi As IShellItem = Nothing
                If pfd.GetResult(ppsi) = S_OK Then
                    Dim pszPath As IntPtr
                    If ppsi.GetDisplayName(SIGDN.SIGDN_FILESYSPATH, pszPath) = S_OK Then
                        If pszPath <> IntPtr.Zero Then
                            Try
                                Me.Folder = Marshal.PtrToStringAuto(pszPath)
                                dr = Windows.Forms.DialogResult.OK
                            Finally
                                Marshal.FreeCoTaskMem(pszPath)
                            End Try
                            Return dr
                        End If
                    End If
                End If
            End If
            Return Windows.Forms.DialogResult.Cancel
        End If

        Return Windows.Forms.DialogResult.Cancel

    End Function

    ''' <summary>
    ''' Holds nothing to release, because each ShowDialog keeps its COM dialog in a local variable.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose

    End Sub
End Class
