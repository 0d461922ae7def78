' Declares the COM interfaces, enums, flag constants and class stubs needed to drive the Windows
' shell's common item dialog for opening or saving files and picking folders. A caller creates
' FileOpenDialogRCW or FileSaveDialogRCW, casts it to IFileDialog, sets options, filters and
' folders, then calls Show. On success, GetResult yields an IShellItem, and GetDisplayName with
' SIGDN_FILESYSPATH turns it into a path string. An IFileDialogEvents sink registered through
' Advise gets callbacks while the dialog is open. Extra controls added through
' IFileDialogCustomize report their events through IFileDialogControlEvents on that same sink.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

Friend Module m_IFileDialog

    ''' <summary>
    ''' These interfaces derive straight from IUnknown, so the runtime maps each method to a vtable
    ''' slot by its position in the declaration. Methods must stay in native order: inserting,
    ''' removing or reordering one sends later calls to the wrong native method.
    ''' </summary>
    <ComImport(), Guid("42F85136-DB7E-439C-85F1-E4075D135FC8"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IFileDialog
        ''' <summary>
        ''' PreserveSig makes Show return the raw HRESULT instead of raising an exception. A
        ''' cancelled dialog therefore shows up as a nonzero return the caller has to test, and zero
        ''' means the user confirmed a choice.
        ''' </summary>
        <PreserveSig()>
        Function Show(
            <[In], [Optional]> ByVal hwndOwner As IntPtr) As UInt32

        ''' <summary>
        ''' cFileTypes must equal the number of entries in rgFilterSpec, which is marshalled as a
        ''' contiguous native array of COMDLG_FILTERSPEC. For example, the two specs ("Text",
        ''' "*.txt") and ("All", "*.*") go with cFileTypes = 2.
        ''' </summary>
        Function SetFileTypes(
            <[In]> ByVal cFileTypes As UInt32,
            <[In], MarshalAs(UnmanagedType.LPArray)> ByVal rgFilterSpec() As COMDLG_FILTERSPEC) As UInt32

        ''' <summary>
        ''' The index refers to the array given to SetFileTypes and counts from 1, so 2 selects the
        ''' second filter.
        ''' </summary>
        Function SetFileTypeIndex(
            <[In]> ByVal iFileType As UInt32) As UInt32

        Function GetFileTypeIndex(
            ByRef piFileType As UInt32) As UInt32

        ''' <summary>
        ''' The cookie returned here is the only handle for removing the sink, so it must be kept
        ''' and passed to Unadvise.
        ''' </summary>
        Function Advise(
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal pfde As IFileDialogEvents,
            <Out()> ByRef pdwCookie As UInt32) As UInt32

        Function Unadvise(
            <[In]> ByVal dwCookie As UInt32) As UInt32

        ''' <summary>
        ''' fos is an Or-combination of FOS constants; reading GetOptions first and Or-ing in new
        ''' bits keeps the dialog's default flags.
        ''' </summary>
        Function SetOptions(
            <[In]> ByVal fos As UInt32) As UInt32

        Function GetOptions(
            ByRef fos As UInt32) As UInt32

        Sub SetDefaultFolder(
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal psi As IShellItem)

        Function SetFolder(
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal psi As IShellItem) As UInt32

        Function GetFolder(
            <MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem) As UInt32

        Function GetCurrentSelection(
            <MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem) As UInt32

        Function SetFileName(
            <[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszName As String) As UInt32

        Function GetFileName(
            <MarshalAs(UnmanagedType.LPWStr)> ByRef pszName As String) As UInt32

        Function SetTitle(
            <[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszTitle As String) As UInt32

        Function SetOkButtonLabel(
            <[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszText As String) As UInt32

        Function SetFileNameLabel(
            <[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszLabel As String) As UInt32

        ''' <summary>
        ''' Only meaningful after Show has returned zero.
        ''' </summary>
        Function GetResult(
            <MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem) As UInt32

        Function AddPlace(
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal psi As IShellItem,
            ByVal fdap As UInt32) As UInt32

        Function SetDefaultExtension(
            <[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszDefaultExtension As String) As UInt32

        ''' <summary>
        ''' Ends an open dialog from inside a callback; the hr given here becomes the value Show
        ''' returns.
        ''' </summary>
        Function Close(
            <MarshalAs(UnmanagedType.Error)> ByVal hr As UInt32) As UInt32

        ''' <summary>
        ''' ByRef passes a pointer to the Guid, matching the native GUID reference. The dialog
        ''' remembers folder and settings per client Guid, and ClearClientData erases them.
        ''' </summary>
        Function SetClientGuid(
            <[In]> ByRef guid As Guid) As UInt32

        Function ClearClientData() As UInt32

        Function SetFilter(
            <MarshalAs(UnmanagedType.Interface)> ByVal pFilter As IntPtr) As UInt32

    End Interface

    <ComImport, Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IShellItem
        Function BindToHandler(
            <[In]> ByVal pbc As IntPtr,
            <[In]> ByRef rbhid As Guid,
            <[In]> ByRef riid As Guid,
            <Out(), MarshalAs(UnmanagedType.Interface)> ByRef ppvOut As IntPtr) As UInt32

        Function GetParent(
            <MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem) As UInt32

        ''' <summary>
        ''' ppszName receives a shell-allocated Unicode string. The caller reads it with
        ''' Marshal.PtrToStringUni and must free it with Marshal.FreeCoTaskMem, or the memory leaks.
        ''' </summary>
        Function GetDisplayName(
            <[In]> ByVal sigdnName As UInt32,
            ByRef ppszName As IntPtr) As UInt32

        Function GetAttributes(
            <[In]> ByVal sfgaoMask As UInt32,
            ByRef psfgaoAttribs As UInt32) As UInt32

        Function Compare(
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal psi As IShellItem,
            <[In]> ByVal hint As UInt32,
            ByRef piOrder As Int32) As UInt32

    End Interface

    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("00000114-0000-0000-C000-000000000046")>
    Friend Interface IOleWindow
        ''' <summary>
        ''' The dialog object also exposes this interface, so casting the dialog to IOleWindow and
        ''' calling GetWindow returns the dialog's window handle.
        ''' </summary>
        Sub GetWindow(
            <Out()> ByRef phwnd As IntPtr)

        Sub ContextSensitiveHelp(
            <[In], MarshalAs(UnmanagedType.Bool)> ByVal fEnterMode As Boolean)

    End Interface

    ''' <summary>
    ''' The dialog looks for this interface on the sink passed to Advise, so control events arrive
    ''' only when the same object implements both this and IFileDialogEvents.
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("36116642-D713-4b97-9B83-7484A9D00433")>
    Friend Interface IFileDialogControlEvents

        Sub OnItemSelected(
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal pfdc As IFileDialogCustomize,
            <[In]> ByVal dwIDCtl As Int32,
            <[In]> ByVal dwIDItem As Int32)

        Sub OnButtonClicked(
                <[In], MarshalAs(UnmanagedType.Interface)> ByVal pfdc As IFileDialogCustomize,
                <[In]> ByVal dwIDCtl As Int32)

        Sub OnCheckButtonToggled(
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal pfdc As IFileDialogCustomize,
            <[In]> ByVal dwIDCtl As Int32,
            <[In]> ByVal bChecked As Boolean)

        Sub OnControlActivating(
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal pfdc As IFileDialogCustomize,
            <[In]> ByVal dwIDCtl As Int32)

    End Interface

    ''' <summary>
    ''' Values are bit flags: 3 (CDCS_ENABLED Or CDCS_VISIBLE) shows a usable control, 2 shows it
    ''' disabled, and 0 hides it.
    ''' </summary>
    Public Enum CDCONTROLSTATE
        CDCS_INACTIVE = 0
        CDCS_ENABLED = 1
        CDCS_VISIBLE = 2
    End Enum

    ''' <summary>
    ''' Controls are added before Show under caller-chosen integer IDs. The same dwIDCtl identifies
    ''' the control in later getter and setter calls and in the control event callbacks.
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("e6fdd21a-163f-4975-9c8c-a69f1ba37034")>
    Friend Interface IFileDialogCustomize

        Function EnableOpenDropDown(
            <[In]> ByVal dwIDCtl As Int32) As UInt32

        Function AddMenu(
            <[In]> ByVal dwIDCtl As Int32,
            <[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszLabel As String) As UInt32

        Function AddPushButton(
            <[In]> ByVal dwIDCtl As Int32,
            <[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszLabel As String) As UInt32

        Function AddComboBox(
            <[In]> ByVal dwIDCtl As Int32) As UInt32

        Function AddRadioButtonList(
            <[In]> ByVal dwIDCtl As Int32) As UInt32

        Function AddCheckButton(
            <[In]> ByVal dwIDCtl As Int32,
            <[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszLabel As String,
            <[In]> ByVal bChecked As Boolean) As UInt32

        Function AddEditBox(
            <[In]> ByVal dwIDCtl As Int32,
            <[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszText As String) As UInt32

        Function AddSeparator(
            <[In]> ByVal dwIDCtl As Int32) As UInt32

        Function AddText(
            <[In]> ByVal dwIDCtl As Int32,
            <[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszText As String) As UInt32

        Function SetControlLabel(
            <[In]> ByVal dwIDCtl As Int32,
            <[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszLabel As String) As UInt32

        Function GetControlState(
            <[In]> ByVal dwIDCtl As Int32,
            <Out()> ByRef pdwState As CDCONTROLSTATE) As UInt32

        Function SetControlState(
            <[In]> ByVal dwIDCtl As Int32,
            <[In]> ByVal dwState As CDCONTROLSTATE) As UInt32

        ''' <summary>
        ''' Like IShellItem.GetDisplayName, ppszText points to a COM-allocated string that the
        ''' caller converts and then frees with Marshal.FreeCoTaskMem.
        ''' </summary>
        Function GetEditBoxText(
            <[In]> ByVal dwIDCtl As Int32,
            <Out()> ByRef ppszText As IntPtr) As UInt32

        Function SetEditBoxText(
            <[In]> ByVal dwIDCtl As Int32,
            <[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszText As String) As UInt32

        Function GetCheckButtonState(
            <[In]> ByVal dwIDCtl As Int32,
            <Out()> ByRef pbChecked As Boolean) As UInt32

        Function SetCheckButtonState(
            <[In]> ByVal dwIDCtl As Int32,
            <[In]> ByVal bChecked As Boolean) As UInt32

        ''' <summary>
        ''' dwIDCtl must name a combo box, radio list, menu or drop-down added earlier. dwIDItem is
        ''' the caller's own item ID, reported back by OnItemSelected and GetSelectedControlItem.
        ''' </summary>
        Function AddControlItem(
            <[In]> ByVal dwIDCtl As Int32,
            <[In]> ByVal dwIDItem As Int32,
            <[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszLabel As String) As UInt32

        Function RemoveControlItem(
            <[In]> ByVal dwIDCtl As Int32,
            <[In]> ByVal dwIDItem As Int32) As UInt32

        Function RemoveAllControlItems(
            <[In]> ByVal dwIDCtl As Int32) As UInt32

        Function GetControlItemState(
            <[In]> ByVal dwIDCtl As Int32,
            <[In]> ByVal dwIDItem As Int32,
            <Out()> ByRef pdwState As CDCONTROLSTATE) As UInt32

        Function SetControlItemState(
            <[In]> ByVal dwIDCtl As Int32,
            <[In]> ByVal dwIDItem As Int32,
            <[In]> ByVal dwState As CDCONTROLSTATE) As UInt32

        Function GetSelectedControlItem(
            <[In]> ByVal dwIDCtl As Int32,
            <Out()> ByRef pdwIDItem As Int32) As UInt32

        Function SetSelectedControlItem(
            <[In]> ByVal dwIDCtl As Int32,
            <[In]> ByVal dwIDItem As Int32) As UInt32

        ''' <summary>
        ''' Controls added between StartVisualGroup and EndVisualGroup are laid out together under
        ''' pszLabel.
        ''' </summary>
        Function StartVisualGroup(
            <[In]> ByVal dwIDCtl As Int32,
            <[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszLabel As String) As UInt32

        Function EndVisualGroup() As UInt32

        Function MakeProminent(
            <[In]> ByVal dwIDCtl As Int32) As UInt32

    End Interface

    ''' <summary>
    ''' The sink writes one of these into pResponse in OnShareViolation: DEFAULT leaves the decision
    ''' to the dialog, ACCEPT takes the item anyway, and REFUSE rejects it.
    ''' </summary>
    Public Enum FDE_SHAREVIOLATION_RESPONSE
        FDESVR_DEFAULT = &H0
        FDESVR_ACCEPT = &H1
        FDESVR_REFUSE = &H2
    End Enum

    ''' <summary>
    ''' Same three choices, returned through OnOverwrite when the chosen file already exists.
    ''' </summary>
    Public Enum FDE_OVERWRITE_RESPONSE
        FDEOR_DEFAULT = &H0
        FDEOR_ACCEPT = &H1
        FDEOR_REFUSE = &H2
    End Enum

    <ComImport(), Guid("973510DB-7D7F-452B-8975-74A85828D354"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IFileDialogEvents

        ''' <summary>
        ''' Returning 0 lets the dialog close with the current selection, while a failure code keeps
        ''' it open to reject the choice. PreserveSig makes the returned value reach the dialog
        ''' unchanged.
        ''' </summary>
        <PreserveSig()>
        Function OnFileOk(
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal pfd As IFileDialog) As UInt32

        ''' <summary>
        ''' A nonzero return stops the dialog from navigating into psiFolder.
        ''' </summary>
        <PreserveSig()>
        Function OnFolderChanging(
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal pfd As IFileDialog,
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal psiFolder As IShellItem) As UInt32

        Sub OnFolderChange(
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal pfd As IFileDialog)

        Sub OnSelectionChange(
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal pfd As IFileDialog)

        Sub OnShareViolation(
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal pfd As IFileDialog,
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal psi As IShellItem,
            <Out()> ByRef pResponse As m_IFileDialog.FDE_SHAREVIOLATION_RESPONSE)

        Sub OnTypeChange(
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal pfd As IFileDialog)

        Sub OnOverwrite(
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal pfd As IFileDialog,
            <[In], MarshalAs(UnmanagedType.Interface)> ByVal psi As IShellItem,
            <Out()> ByRef pResponse As m_IFileDialog.FDE_OVERWRITE_RESPONSE)

    End Interface

    ''' <summary>
    ''' Mirrors the native pair of string pointers; Sequential keeps pszName before pszSpec, and
    ''' each String is marshalled as its own UTF-16 pointer. pszSpec may hold several patterns
    ''' separated by semicolons, e.g. "*.jpg;*.png".
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode, Pack:=4)>
    Public Structure COMDLG_FILTERSPEC
        <MarshalAs(UnmanagedType.LPWStr)> Dim pszName As String
        <MarshalAs(UnmanagedType.LPWStr)> Dim pszSpec As String
    End Structure

    ''' <summary>
    ''' Bit flags for SetOptions, combined with Or: FOS_PICKFOLDERS Or FOS_FORCEFILESYSTEM gives
    ''' &amp;H20 Or &amp;H40 = &amp;H60.
    ''' </summary>
    Friend NotInheritable Class FOS
    Public Const FOS_OVERWRITEPROMPT As UInt32 = &H2
    Public Const FOS_STRICTFILETYPES As UInt32 = &H4
    Public Const FOS_NOCHANGEDIR As UInt32 = &H8
    Public Const FOS_PICKFOLDERS As UInt32 = &H20
    Public Const FOS_FORCEFILESYSTEM As UInt32 = &H40
    Public Const FOS_ALLNONSTORAGEITEMS As UInt32 = &H80
    Public Const FOS_NOVALIDATE As UInt32 = &H100
    Public Const FOS_ALLOWMULTISELECT As UInt32 = &H200
    Public Const FOS_PATHMUSTEXIST As UInt32 = &H800
    Public Const FOS_FILEMUSTEXIST As UInt32 = &H1000
    Public Const FOS_CREATEPROMPT As UInt32 = &H2000
    Public Const FOS_SHAREAWARE As UInt32 = &H4000
    Public Const FOS_NOREADONLYRETURN As UInt32 = &H8000
    Public Const FOS_NOTESTFILECREATE As UInt32 = &H10000
    Public Const FOS_HIDEMRUPLACES As UInt32 = &H20000
    Public Const FOS_HIDEPINNEDPLACES As UInt32 = &H40000
    Public Const FOS_NODEREFERENCELINKS As UInt32 = &H100000
    Public Const FOS_DONTADDTORECENT As UInt32 = &H2000000
    Public Const FOS_FORCESHOWHIDDEN As UInt32 = &H10000000
    Public Const FOS_DEFAULTNOMINIMODE As UInt32 = &H20000000
    Public Const FOS_FORCEPREVIEWPANEON As UInt32 = &H40000000
    Public Const FOS_SUPPORTSTREAMABLEITEMS As Int32 = &H80000000
    End Class

    Friend NotInheritable Class SIGDN
    ''' <summary>
    ''' The UI suffix keeps the literal unsigned; without it, &amp;H80058000 is a negative Integer
    ''' that Option Strict rejects as a UInt32 constant. The value is passed as sigdnName to
    ''' IShellItem.GetDisplayName.
    ''' </summary>
    Public Const SIGDN_FILESYSPATH As UInt32 = &H80058000UI
    End Class

    ''' <summary>
    ''' The shell's common item dialog objects, created through their class IDs.
    ''' </summary>
    <ComImport(), Guid("DC1C5A9C-E88A-4DDE-A5A1-60F82A20AEF7")>
    Friend Class FileOpenDialogRCW
    End Class

    ''' <summary>
    ''' Casting an instance of either class to IFileDialog, IFileDialogCustomize or IOleWindow makes
    ''' the runtime call QueryInterface with that interface's Guid. A cast to an interface the
    ''' object does not support throws InvalidCastException.
    ''' </summary>
    <ComImport(), Guid("C0B4E2F3-BA21-4773-8DBA-335EC946EB8B")>
    Friend Class FileSaveDialogRCW
    End Class

End Module
