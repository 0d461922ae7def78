' Wraps the shell's save-file dialog for Windows Vista or later, with custom controls and event
' notifications. The constructor creates a single dialog COM object and keeps it in pfd, with cstm
' as its customization view. Controls added through the Add and Set wrappers before ShowDialog
' therefore appear when the dialog is shown. ShowDialog applies options, filters, file name,
' extension, folders and title, and registers an event sink for the duration of Show. On success
' it stores the chosen path in File. Each DoOn method raises its matching event;
' DoOnFolderChanging also captures the dialog window handle the first time it runs per Show.
Imports System.Runtime.InteropServices
Imports BelraTix.m_IFileDialog

Public Class IVistaSaveFileDialog
    Implements IDisposable

    ''' <summary>
    ''' COM success HRESULT; the control wrappers compare against it or hand the raw HRESULT back to
    ''' the caller.
    ''' </summary>
    Private Const S_OK As UInteger = &H0

    ''' <summary>
    ''' These events are raised only from the DoOn methods below; dwIDCtl and dwIDItem are the ids
    ''' the caller chose when adding controls and items.
    ''' </summary>
    Public Event OnFileOk()
    Public Event OnFolderChanging()
    Public Event OnFolderChange()
    Public Event OnSelectionChange()
    Public Event OnShareViolation()
    Public Event OnTypeChange()
    Public Event OnOverwrite()
    Public Event OnItemSelected(ByVal dwIDCtl As Int32, ByVal dwIDItem As Int32)
    Public Event OnButtonClicked(ByVal dwIDCtl As Int32)
    Public Event OnCheckButtonToggled(ByVal dwIDCtl As Int32, ByVal bChecked As Boolean)
    Public Event OnControlActivating(ByVal dwIDCtl As Int32)

    ''' <summary>
    ''' Each DoOn method only raises its event, so every handler runs synchronously on the thread
    ''' that called the method.
    ''' </summary>
    Public Sub DoOnFileOk()
        RaiseEvent OnFileOk()
    End Sub

    ''' <summary>
    ''' hwnd is IntPtr.Zero until the first folder-changing notification. Each ShowDialog fetches
    ''' the handle of its own dialog window at that point and keeps it.
    ''' </summary>
    Public Sub DoOnFolderChanging()
        Dim ow As IOleWindow
        If Not m_InitDone Then
            m_InitDone = True
            ' The cast works because pfd is the same COM object and exposes IOleWindow; GetWindow
            ' writes the dialog's window handle into m_hwnd.
            ow = CType(pfd, IOleWindow)
            ow.GetWindow(m_hwnd)
        End If
        RaiseEvent OnFolderChanging()
    End Sub

    Public Sub DoOnFolderChange()
        RaiseEvent OnFolderChange()
    End Sub

    Public Sub DoOnSelectionChange()
        RaiseEvent OnSelectionChange()
    End Sub

    Public Sub DoOnShareViolation()
        RaiseEvent OnShareViolation()
    End Sub

    Public Sub DoOnTypeChange()
        RaiseEvent OnTypeChange()
    End Sub

    Public Sub DoOnOverwrite()
        RaiseEvent OnOverwrite()
    End Sub

    Public Sub DoOnItemSelected(ByVal dwIDCtl As Int32, ByVal dwIDItem As Int32)
        RaiseEvent OnItemSelected(dwIDCtl, dwIDItem)
    End Sub

    Public Sub DoOnButtonClicked(ByVal dwIDCtl As Int32)
        RaiseEvent OnButtonClicked(dwIDCtl)
    End Sub

    Public Sub DoOnCheckButtonToggled(ByVal dwIDCtl As Int32, ByVal bChecked As Boolean)
        RaiseEvent OnCheckButtonToggled(dwIDCtl, bChecked)
    End Sub

    Public Sub DoOnControlActivating(ByVal dwIDCtl As Int32)
        RaiseEvent OnControlActivating(dwIDCtl)
    End Sub

    ' http://msdn2.microsoft.com/en-us/library/bb762164(VS.85).aspx
    Private Declare Unicode Function SHCreateItemFromParsingName Lib "shell32.dll" ( _
        ByVal pszPath As String, _
        ByVal pbc As IntPtr, _
        ByRef riid As Guid, _
        ByRef ppv As IShellItem) As Integer

    ''' <summary>
    ''' Pipe-separated name and pattern pairs; ShowDialog splits them into filter entries.
    ''' </summary>
    Private m_Filter As String
    Public Property Filter() As String
        Get
            Return (m_Filter)
        End Get
        Set(ByVal value As String)
            m_Filter = value
        End Set
    End Property

    ''' <summary>
    ''' One-based index into the filter pairs; 0, a negative value or an index past the last pair
    ''' leaves the dialog's own choice.
    ''' </summary>
    Private m_FilterIndex As Integer
    Public Property FilterIndex() As Integer
        Get
            Return (m_FilterIndex)
        End Get
        Set(ByVal value As Integer)
            m_FilterIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Text placed in the file-name box; only Nothing skips it, so an empty string is still passed
    ''' to the dialog.
    ''' </summary>
    Private m_FileName As String
    Public Property FileName() As String
        Get
            Return (m_FileName)
        End Get
        Set(ByVal value As String)
            m_FileName = value
        End Set
    End Property

    ''' <summary>
    ''' Extension the dialog appends when the user types a name without one; it is skipped when
    ''' Nothing or empty.
    ''' </summary>
    Private m_DefaultExt As String
    Public Property DefaultExt() As String
        Get
            Return (m_DefaultExt)
        End Get
        Set(ByVal value As String)
            m_DefaultExt = value
        End Set
    End Property

    Private m_InitialFolder As String
    Public Property InitialFolder() As String
        Get
            Return (m_InitialFolder)
        End Get
        Set(ByVal value As String)
            m_InitialFolder = value
        End Set
    End Property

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
    ''' Chosen path from the last successful ShowDialog; a cancel or failure leaves it unchanged.
    ''' </summary>
    Private m_File As String
    Public Property File() As String
        Get
            Return (m_File)
        End Get
        Private Set(ByVal value As String)
            m_File = value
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
    ''' Defaults to True, so the dialog asks before replacing an existing file unless the caller
    ''' turns this off.
    ''' </summary>
    Private m_OverwritePrompt As Boolean = True
    Public Property OverwritePrompt() As Boolean
        Get
            Return (m_OverwritePrompt)
        End Get
        Set(ByVal value As Boolean)
            m_OverwritePrompt = value
        End Set
    End Property

    ''' <summary>
    ''' ShowDialog resets this before each Show, and the first DoOnFolderChanging sets it, so the
    ''' handle is fetched once per shown dialog.
    ''' </summary>
    Private m_InitDone As Boolean = False
    Private m_hwnd As IntPtr
    Public ReadOnly Property hwnd() As IntPtr
        Get
            Return m_hwnd
        End Get
    End Property

    ''' <summary>
    ''' Starts with one slot, index 0, and grows only when a value is written.
    ''' </summary>
    Private m_Tag(0) As Object
    Default Public Property Tag(ByVal index As Integer) As Object
        Get
            Return (m_Tag(index))
        End Get
        Set(ByVal Value As Object)
            ' Writing past the end grows the array with ReDim Preserve. On a new instance, Tag(3)
            ' = x makes four slots, keeps slot 0 and leaves slots 1 and 2 Nothing. Reads do not
            ' grow the array, so reading beyond the highest written index throws.
            If index > UBound(m_Tag) Then
                ReDim Preserve m_Tag(index)
            End If
            m_Tag(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Created once and reused by every ShowDialog, so options, custom controls and their state
    ''' persist between calls.
    ''' </summary>
    Private pfd As IFileDialog
    Private cstm As IFileDialogCustomize

    Public Sub New()
        ' pfd and cstm are the same COM object seen through two interfaces, so controls added
        ' through cstm appear in the dialog shown by ShowDialog.
        pfd = New FileSaveDialogRCW
        cstm = CType(pfd, IFileDialogCustomize)
    End Sub

    ''' <summary>
    ''' This and the wrappers that follow forward to cstm unchanged and return its HRESULT as
    ''' UInt32; the caller chooses the dwIDCtl values.
    ''' </summary>
    Public Function EnableOpenDropDown(ByVal dwIDCtl As Int32) As UInt32
        Return (cstm.EnableOpenDropDown(dwIDCtl))
    End Function

    Public Function AddMenu(ByVal dwIDCtl As Int32, ByVal pszLabel As String) As UInt32
        Return (cstm.AddMenu(dwIDCtl, pszLabel))
    End Function

    Public Function AddPushButton(ByVal dwIDCtl As Int32, ByVal pszLabel As String) As UInt32
        Return (cstm.AddPushButton(dwIDCtl, pszLabel))
    End Function

    Public Function AddComboBox(ByVal dwIDCtl As Int32) As UInt32
        Return (cstm.AddComboBox(dwIDCtl))
    End Function

    Public Function AddRadioButtonList(ByVal dwIDCtl As Int32) As UInt32
        Return (cstm.AddRadioButtonList(dwIDCtl))
    End Function

    Public Function AddCheckButton(ByVal dwIDCtl As Int32, ByVal pszLabel As String, ByVal bChecked As Boolean) As UInt32
        Return (cstm.AddCheckButton(dwIDCtl, pszLabel, bChecked))
    End Function

    Public Function AddEditBox(ByVal dwIDCtl As Int32, ByVal pszText As String) As UInt32
        Return (cstm.AddEditBox(dwIDCtl, pszText))
    End Function

    Public Function AddSeparator(ByVal dwIDCtl As Int32) As UInt32
        Return (cstm.AddSeparator(dwIDCtl))
    End Function

    Public Function AddText(ByVal dwIDCtl As Int32, ByVal pszText As String) As UInt32
        Return (cstm.AddText(dwIDCtl, pszText))
    End Function

    Public Function SetControlLabel(ByVal dwIDCtl As Int32, ByVal pszLabel As String) As UInt32
        Return (cstm.SetControlLabel(dwIDCtl, pszLabel))
    End Function

    Public Function GetControlState(ByVal dwIDCtl As Int32, ByRef pdwState As Int32) As UInt32
        ' pdwState is in and out: it is converted to CDCONTROLSTATE for the call and copied back,
        ' so the caller receives the state bits as an Int32.
        Dim CDCS As CDCONTROLSTATE = CType(pdwState, CDCONTROLSTATE)
        Dim rtn As UInt32 = cstm.GetControlState(dwIDCtl, CDCS)
        pdwState = CDCS
        Return (rtn)
    End Function

    Public Function SetControlState(ByVal dwIDCtl As Int32, ByVal dwState As Int32) As UInt32
        Return (cstm.SetControlState(dwIDCtl, CType(dwState, CDCONTROLSTATE)))
    End Function

    ''' <summary>
    ''' Reads, modifies and writes the state, so only the enabled bit changes and visibility stays
    ''' as it was; returns False if either the read or the write fails.
    ''' </summary>
    Public Function EnableControl(ByVal dwIDCtl As Int32, ByVal bEnable As Boolean) As Boolean
        Dim state As CDCONTROLSTATE
        If cstm.GetControlState(dwIDCtl, state) <> S_OK Then
            Return (False)
        Else
            If bEnable = True Then
                state = state Or CDCONTROLSTATE.CDCS_ENABLED
            Else
                state = state And Not CDCONTROLSTATE.CDCS_ENABLED
            End If
            If cstm.SetControlState(dwIDCtl, state) <> S_OK Then
                Return (False)
            Else
                Return (True)
            End If
        End If
    End Function

    ''' <summary>
    ''' Uses the same read, modify and write as EnableControl, changing only the visible bit.
    ''' </summary>
    Public Function ShowControl(ByVal dwIDCtl As Int32, ByVal bShow As Boolean) As Boolean
        Dim state As CDCONTROLSTATE
        If cstm.GetControlState(dwIDCtl, state) <> S_OK Then
            Return (False)
        Else
            If bShow = True Then
                state = state Or CDCONTROLSTATE.CDCS_VISIBLE
            Else
                state = state And Not CDCONTROLSTATE.CDCS_VISIBLE
            End If
            If cstm.SetControlState(dwIDCtl, state) <> S_OK Then
                Return (False)
            Else
                Return (True)
            End If
        End If
    End Function

    Public Function GetEditBoxText(ByVal dwIDCtl As Int32) As String
        Dim ptr As IntPtr
        ' The shell returns a COM-allocated buffer, which is freed right after copying; a failed
        ' call returns an empty string.
        If cstm.GetEditBoxText(dwIDCtl, ptr) = S_OK Then
            Dim tmp As String = Marshal.PtrToStringUni(ptr)
            Marshal.FreeCoTaskMem(ptr)
            Return (tmp)
        End If
        Return ("")
    End Function

    Public Function SetEditBoxText(ByVal dwIDCtl As Int32, ByVal pszText As String) As UInt32
        Return (cstm.SetEditBoxText(dwIDCtl, pszText))
    End Function

    Public Function GetCheckButtonState(ByVal dwIDCtl As Int32) As Boolean
        Dim bChecked As Boolean
        ' The HRESULT is discarded; the result is whatever the call wrote into bChecked, which
        ' starts as False.
        cstm.GetCheckButtonState(dwIDCtl, bChecked)
        Return (bChecked)
    End Function

    Public Function SetCheckButtonState(ByVal dwIDCtl As Int32, ByVal bChecked As Boolean) As UInt32
        Return (cstm.SetCheckButtonState(dwIDCtl, bChecked))
    End Function

    ''' <summary>
    ''' dwIDItem is a caller-chosen id for the new entry in a combo box, radio list or menu control.
    ''' </summary>
    Public Function AddControlItem(ByVal dwIDCtl As Int32, ByVal dwIDItem As Int32, ByVal pszLabel As String) As UInt32
        Return (cstm.AddControlItem(dwIDCtl, dwIDItem, pszLabel))
    End Function

    Public Function RemoveControlItem(ByVal dwIDCtl As Int32, ByVal dwIDItem As Int32) As UInt32
        Return (cstm.RemoveControlItem(dwIDCtl, dwIDItem))
    End Function

    Public Function RemoveAllControlItems(ByVal dwIDCtl As Int32) As UInt32
        Return (cstm.RemoveAllControlItems(dwIDCtl))
    End Function

    ''' <summary>
    ''' Same in-and-out conversion as GetControlState, applied to one item of a list control.
    ''' </summary>
    Public Function GetControlItemState(ByVal dwIDCtl As Int32, ByVal dwIDItem As Int32, ByRef pdwState As Int32) As UInt32
        Dim CDCS As CDCONTROLSTATE = CType(pdwState, CDCONTROLSTATE)
        Dim rtn As UInt32 = cstm.GetControlItemState(dwIDCtl, dwIDItem, CDCS)
        pdwState = CDCS
        Return (rtn)
    End Function

    Public Function SetControlItemState(ByVal dwIDCtl As Int32, ByVal dwIDItem As Int32, ByVal dwState As Int32) As UInt32
        Return (cstm.SetControlItemState(dwIDCtl, dwIDItem, CType(dwState, CDCONTROLSTATE)))
    End Function

    ''' <summary>
    ''' pdwIDItem receives the id given to AddControlItem, not a position in the list.
    ''' </summary>
    Public Function GetSelectedControlItem(ByVal dwIDCtl As Int32, ByRef pdwIDItem As Int32) As UInt32
        Return (cstm.GetSelectedControlItem(dwIDCtl, pdwIDItem))
    End Function

    Public Function SetSelectedControlItem(ByVal dwIDCtl As Int32, ByVal dwIDItem As Int32) As UInt32
        Return (cstm.SetSelectedControlItem(dwIDCtl, dwIDItem))
    End Function

    ''' <summary>
    ''' Controls added after this call and before EndVisualGroup are grouped under pszLabel.
    ''' </summary>
    Public Function StartVisualGroup(ByVal dwIDCtl As Int32, ByVal pszLabel As String) As UInt32
        Return (cstm.StartVisualGroup(dwIDCtl, pszLabel))
    End Function

    Public Function EndVisualGroup() As UInt32
        Return (cstm.EndVisualGroup())
    End Function

    Public Function MakeProminent(ByVal dwIDCtl As Int32) As UInt32
        Return (cstm.MakeProminent(dwIDCtl))
    End Function

    Overloads Function ShowDialog(ByVal owner As System.Windows.Forms.IWin32Window) As System.Windows.Forms.DialogResult

        Dim dr As Windows.Forms.DialogResult
        ' On older Windows versions the method returns Cancel without showing anything and without
        ' touching File.
        If Environment.OSVersion.Version.Major >= 6 Then
            Dim dwOptions As UInteger
            pfd.GetOptions(dwOptions)
            ' The options are read back from pfd, which lives across calls, so flags set by an
            ' earlier ShowDialog are still present here.
            dwOptions = _
                dwOptions Or _
                FOS.FOS_NOCHANGEDIR Or _
                FOS.FOS_FORCEFILESYSTEM Or _
                FOS.FOS_NOVALIDATE Or _
                FOS.FOS_NOTESTFILECREATE Or _
                FOS.FOS_DONTADDTORECENT
            If OverwritePrompt = True Then
                dwOptions = dwOptions Or FOS.FOS_OVERWRITEPROMPT
            Else
                ' The flag is cleared explicitly because it may be left over from an earlier call
                ' made with OverwritePrompt set to True.
                dwOptions = dwOptions And (Not FOS.FOS_OVERWRITEPROMPT)
            End If
            pfd.SetOptions(dwOptions)
            ' Filters
            If Not String.IsNullOrEmpty(Me.Filter) Then
                ' Splits into alternating names and patterns: "Text|*.txt|All|*.*" gives four
                ' parts and so two COMDLG_FILTERSPEC entries, (Text, *.txt) and (All, *.*).
                Dim arr() As String = Me.Filter.Split(New Char() {"|"c})
                Dim len As Integer = arr.Length
                ' An odd count drops the last unpaired part: "A|*.a|B" gives three parts, len
                ' becomes 2, and one entry (A, *.a) is built.
                If (len Mod 2) <> 0 Then
                    len -= 1
                End If
                If len > 0 Then
                    ' len is even here, so len / 2 - 1 is an exact upper bound; len 4 gives
                    ' indices 0 to 1.
                    Dim fileTypes(CInt(len / 2 - 1)) As COMDLG_FILTERSPEC
                    For i As Integer = 0 To len - 1 Step 2
                        fileTypes(CInt(i / 2)).pszName = arr(i)
                        fileTypes(CInt(i / 2)).pszSpec = arr(i + 1)
                    Next
                    pfd.SetFileTypes(CUInt(fileTypes.Length), fileTypes)
                    ' FilterIndex is one-based, so with two entries only 1 or 2 are applied.
                    If Me.FilterIndex > 0 AndAlso Me.FilterIndex <= fileTypes.Length Then
                        pfd.SetFileTypeIndex(CUInt(Me.FilterIndex))
                    End If
                End If
            End If
            ' File name
            If Not (Me.FileName Is Nothing) Then
                pfd.SetFileName(Me.FileName)
            End If
            ' Default extension
            If Not String.IsNullOrEmpty(Me.DefaultExt) Then
                pfd.SetDefaultExtension(Me.DefaultExt)
            End If
            ' Initial folder
            If Not String.IsNullOrEmpty(Me.InitialFolder) Then
                Dim i As IShellItem = Nothing
                ' Interface identifier passed as riid, so the shell fills the IShellItem out
                ' parameter; a path it cannot parse is skipped silently.
                Dim guid As Guid = New Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE")
                If SHCreateItemFromParsingName(Me.InitialFolder, IntPtr.Zero, guid, i) = S_OK Then
                    pfd.SetFolder(i)
                End If
            End If
            ' Default folder
            If Not String.IsNullOrEmpty(Me.DefaultFolder) Then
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
            ' Set event handler
            Dim cookie As UInteger
            ' Each Show makes a new dialog window, so its handle is fetched again.
            m_InitDone = False
            ' The sink is built around this instance, and cookie identifies this registration so
            ' that Unadvise can remove it on both the OK path and the Cancel path.
            pfd.Advise(New IVistaFileDialogEvents(Me), cookie)
            ' Blocks until the dialog closes; a cancel or error returns a non-S_OK HRESULT and
            ' falls through to Cancel.
            If pfd.Show(owner.Handle) = S_OK Then
                Dim ppsi As IShellItem = Nothing
                If pfd.GetResult(ppsi) = S_OK Then
                    Dim pszPath As IntPtr
                    If ppsi.GetDisplayName(SIGDN.SIGDN_FILESYSPATH, pszPath) = S_OK Then
                        If pszPath <> IntPtr.Zero Then
                            Try
                                ' The path is copied before Finally frees the COM-allocated
                                ' buffer, and the sink is removed before OK is returned.
                                Me.File = Marshal.PtrToStringAuto(pszPath)
                                pfd.Unadvise(cookie)
                                dr = Windows.Forms.DialogResult.OK
                            Finally
                                Marshal.FreeCoTaskMem(pszPath)
                            End Try
                            Return dr
                        End If
                    End If
                End If
            End If
            pfd.Unadvise(cookie)
            Return Windows.Forms.DialogResult.Cancel
        End If

        Return Windows.Forms.DialogResult.Cancel

    End Function

    ''' <summary>
    ''' Does nothing; pfd and cstm are not released here.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose

    End Sub

End Class
