Imports System.Runtime.InteropServices
Imports BelraTix.m_IFileDialog

''' <summary>
''' The event sink IVistaSaveFileDialog advises on its dialog. Each notification is handed to the
''' owner's matching DoOn... method, which raises the owner's event.
''' </summary>
<ComVisible(True)>
Friend Class IVistaFileDialogEvents
    Implements IFileDialogEvents, IFileDialogControlEvents

    ''' <summary>
    ''' Zero is the success code handed back from OnFileOk and OnFolderChanging, which lets the
    ''' dialog go on: it accepts the chosen file or enters the new folder.
    ''' </summary>
    Private Const S_OK As UInteger = &H0

    ''' <summary>
    ''' Set once in New; every notification below ends in a call on this owner.
    ''' </summary>
    Private ReadOnly m_Owner As IVistaSaveFileDialog

    Public Sub New(ByVal owner As IVistaSaveFileDialog)
        m_Owner = owner
    End Sub

    ''' <summary>
    ''' The owner's handlers run first, but the result is fixed at S_OK, so the dialog accepts the
    ''' file whatever they do.
    ''' </summary>
    Public Function OnFileOk(ByVal pfd As IFileDialog) As UInteger Implements IFileDialogEvents.OnFileOk
        m_Owner.DoOnFileOk()
        Return S_OK
    End Function

    ''' <summary>
    ''' As with OnFileOk, the folder change always goes ahead, whatever the owner's handler does.
    ''' </summary>
    Public Function OnFolderChanging(ByVal pfd As IFileDialog, ByVal psiFolder As IShellItem) As UInteger Implements IFileDialogEvents.OnFolderChanging
        m_Owner.DoOnFolderChanging()
        Return S_OK
    End Function

    Public Sub OnFolderChange(ByVal pfd As IFileDialog) Implements IFileDialogEvents.OnFolderChange
        m_Owner.DoOnFolderChange()
    End Sub

    Public Sub OnSelectionChange(ByVal pfd As IFileDialog) Implements IFileDialogEvents.OnSelectionChange
        m_Owner.DoOnSelectionChange()
    End Sub

    ''' <summary>
    ''' The response is set before the owner is told, and the owner gets no way to change it, so the
    ''' dialog handles the share violation in its default way.
    ''' </summary>
    Public Sub OnShareViolation(ByVal pfd As IFileDialog, ByVal psi As IShellItem, ByRef pResponse As FDE_SHAREVIOLATION_RESPONSE) Implements IFileDialogEvents.OnShareViolation
        pResponse = FDE_SHAREVIOLATION_RESPONSE.FDESVR_DEFAULT
        m_Owner.DoOnShareViolation()
    End Sub

    Public Sub OnTypeChange(ByVal pfd As IFileDialog) Implements IFileDialogEvents.OnTypeChange
        m_Owner.DoOnTypeChange()
    End Sub

    ''' <summary>
    ''' The default response leaves the overwrite decision to the dialog's own handling; the owner
    ''' is only told.
    ''' </summary>
    Public Sub OnOverwrite(ByVal pfd As IFileDialog, ByVal psi As IShellItem, ByRef pResponse As FDE_OVERWRITE_RESPONSE) Implements IFileDialogEvents.OnOverwrite
        pResponse = FDE_OVERWRITE_RESPONSE.FDEOR_DEFAULT
        m_Owner.DoOnOverwrite()
    End Sub

    ''' <summary>
    ''' Only the control id and item id reach the owner; the customize interface is dropped.
    ''' </summary>
    Public Sub OnItemSelected(ByVal pfdc As IFileDialogCustomize, ByVal dwIDCtl As Integer, ByVal dwIDItem As Integer) Implements IFileDialogControlEvents.OnItemSelected
        m_Owner.DoOnItemSelected(dwIDCtl, dwIDItem)
    End Sub

    Public Sub OnButtonClicked(ByVal pfdc As IFileDialogCustomize, ByVal dwIDCtl As Integer) Implements IFileDialogControlEvents.OnButtonClicked
        m_Owner.DoOnButtonClicked(dwIDCtl)
    End Sub

    ''' <summary>
    ''' The new check state goes to the owner along with the control id.
    ''' </summary>
    Public Sub OnCheckButtonToggled(ByVal pfdc As IFileDialogCustomize, ByVal dwIDCtl As Integer, ByVal bChecked As Boolean) Implements IFileDialogControlEvents.OnCheckButtonToggled
        m_Owner.DoOnCheckButtonToggled(dwIDCtl, bChecked)
    End Sub

    Public Sub OnControlActivating(ByVal pfdc As IFileDialogCustomize, ByVal dwIDCtl As Integer) Implements IFileDialogControlEvents.OnControlActivating
        m_Owner.DoOnControlActivating(dwIDCtl)
    End Sub

End Class
