' Runs a Win32 property-sheet wizard that backs up or restores the application's license
' registration, settings files, language folder and three registry keys. The wizard uses the Aero
' style or the Wizard97 style depending on sys_WinVista. Main checks for a running instance and
' for elevation, stops running components, loads the page texts and calls CreateMyWizard.
' CreateMyWizard builds nine pages from templates 201-209 (101-109 before Vista) and blocks in
' PropertySheet until the wizard closes. The page procedures share the module-level params: pages
' 2 and 3 fill params.m_backup, pages 5 and 6 fill params.m_restore, pages 4 and 7 display them,
' and jumps between the two branches are made by returning template IDs through DWL_MSGRESULT.
' Pages 3 and 6 lock themselves and start Action_Backup or Action_Restore from a one-shot timer;
' when the work is done, the action presses Next, and because the page's controls are still
' disabled its handler lets the sheet advance.
Imports System.Runtime.InteropServices
Module ModuleWizard
#Region "Declaration - Constants"

    ''' <summary>
    ''' Bundles both option sets into the single public params field that every page procedure and
    ''' both Action routines read and write. Nothing resets it between passes, so values from an
    ''' earlier visit to a page stay until that page's Next handler writes them again.
    ''' </summary>
    Public Structure WizardOptions
        Dim m_backup As BackupOptions
        Dim m_restore As RestoreOptions
    End Structure

    ''' <summary>
    ''' Filled by pages 2 and 3 on Next. m_location is an existing parent folder and m_folder is the
    ''' name of the backup folder under it; Action_Backup and the Finish handler join them with
    ''' IO.Path.Combine, so both must be set before the backup runs.
    ''' </summary>
    Public Structure BackupOptions
        Dim m_location As String
        Dim m_folder As String
        ''' <summary>
        ''' When True, Action_Backup ORs it into every item test and GetNumberOfSteps_Backup returns
        ''' a fixed 7. The per-item flags, which still hold the greyed checkbox states, then have no
        ''' effect.
        ''' </summary>
        Dim m_save_All As Boolean
        Dim m_save_License As Boolean
        Dim m_save_Settings As Boolean
        Dim m_save_IncomingMethods As Boolean
        Dim m_save_OutgoingMethods As Boolean
        Dim m_save_Mail2FaxRules As Boolean
    End Structure

    ''' <summary>
    ''' m_folder and the m_have_ flags are set by page 5 when it inspects the chosen folder. The
    ''' m_restore_ flags come from page 6's checkboxes, which can only be checked for items whose
    ''' m_have_ flag is True.
    ''' </summary>
    Public Structure RestoreOptions
        Dim m_folder As String
        Dim m_restore_License As Boolean
        Dim m_restore_Settings As Boolean
        Dim m_restore_IncomingMethods As Boolean
        Dim m_restore_OutgoingMethods As Boolean
        Dim m_restore_Mail2FaxRules As Boolean
        ''' <summary>
        ''' m_have_License is True only when License.ini in the backup names the running major
        ''' version, has non-blank Key and RegInfo entries, and My7_Check_Key accepts them. The
        ''' other m_have_ flags only test whether a file or folder exists.
        ''' </summary>
        Dim m_have_License As Boolean
        Dim m_have_Settings As Boolean
        Dim m_have_IncomingMethods As Boolean
        Dim m_have_OutgoingMethods As Boolean
        Dim m_have_Mail2FaxRules As Boolean
    End Structure

    ''' <summary>
    ''' The one shared state through which pages pass choices forward. The page procedures run
    ''' inside PropertySheet's modal loop and the action routines run from a Forms timer on that
    ''' same thread, so reads and writes never interleave.
    ''' </summary>
    Public params As WizardOptions

    '----
    Private strL_Caption As String = "SolmeNex T.38 Modem Backup or Restore Wizard"
    '----
    Private strL_Page_Welcome_HeaderTitle As String = "Welcome to the SolmeNex T.38 Modem Backup or Restore Wizard"
    ''' <summary>
    ''' Each strL_ field holds the English text shown when no language folder is configured.
    ''' ApplyLanguageSettings overwrites it from the language INI and repeats the same English text
    ''' as its default, so a wording change has to be made in both places.
    ''' </summary>
    Private strL_Page_Welcome_Text_Main As String = "This wizard helps you back up or restore SolmeNex T.38 Modem settings and files on your computer."
    Private strL_Page_Welcome_Text_ToContinueClickNext As String = "To continue, click Next."
    '----
    Private strL_Page_BackupOrRestore_HeaderTitle As String = "Backup or Restore SolmeNex T.38 Modem"
    Private strL_Page_BackupOrRestore_HeaderSubTitle As String = "You can back up settings and files, or restore them from a previous backup."
    Private strL_Page_BackupOrRestore_Text_Main As String = "What do you want to do?"
    ''' <summary>
    ''' An ampersand in a control text marks the next letter as the keyboard mnemonic, so
    ''' "B&amp;ack" answers to Alt+A. A translation should keep exactly one ampersand per control
    ''' and avoid repeating a letter on the same page.
    ''' </summary>
    Private strL_Page_BackupOrRestore_Option_Backup As String = "B&ack up SolmeNex T.38 Modem settings and files"
    Private strL_Page_BackupOrRestore_Option_Restore As String = "&Restore SolmeNex T.38 Modem settings and files"
    '----
    Private strL_Page_BackupOptions_HeaderTitle As String = "What to Back Up"
    Private strL_Page_BackupOptions_HeaderSubTitle As String = "You can specify SolmeNex T.38 Modem items you want to back up"
    Private strL_Page_BackupOptions_Text_Main As String = "What do you want to back up?"
    Private strL_Page_BackupOptions_Option_All As String = "&All SolmeNex T.38 Modem Settings and files created in program operations"
    Private strL_Page_BackupOptions_Option_All_Text As String = "Includes all settings (SIP, H.323, CAPI 2.0, Fax, E-mail), Incoming and Outgoing Methods (E-mail, Store in a folder, Print), Mail to Fax (Microsoft Fax) rules and License Key."
    Private strL_Page_BackupOptions_Option_Choose As String = "&Let me choose what to back up"
    Private strL_Page_BackupOptions_Option_Choose_LicenseKey As String = "License Key"
    Private strL_Page_BackupOptions_Option_Choose_Settings As String = "Settings (SIP, H.323, CAPI 2.0, Call Routing, Fax, E-mail etc... )"
    Private strL_Page_BackupOptions_Option_Choose_IncomingMethods As String = "Incoming Methods (Route through e-mail, Store in a folder, Print)"
    Private strL_Page_BackupOptions_Option_Choose_OutgoingMethods As String = "Outgoing Methods (E-mail Delivery Receipts, Store in a folder, Print)"
    Private strL_Page_BackupOptions_Option_Choose_Mail2FaxRules As String = "Mail to Fax (Microsoft Fax) Customization Rules"
    ''' <summary>
    ''' Msg_Caption strings are MsgBox titles and Msg_Text strings are the message bodies. Each
    ''' validation failure on a page shows one pair and keeps the wizard on that page.
    ''' </summary>
    Private strL_Page_BackupOptions_Msg_Caption_SelectItem As String = "Select item"
    Private strL_Page_BackupOptions_Msg_Text_SelectItem As String = "At least one item should be selected."
    '----
    Private strL_Page_BackupPathAndName_HeaderTitle As String = "Backup Type, Destination, and Name"
    Private strL_Page_BackupPathAndName_HeaderSubTitle As String = "Your settings and files are stored in the destination you specify"
    Private strL_Page_BackupPathAndName_Text_SelectBackupType As String = "&Select the backup type:"
    Private strL_Page_BackupPathAndName_BackupType_Folder As String = "Folder"
    Private strL_Page_BackupPathAndName_Text_ChoosePlace As String = "Choose a &place to save your backup:"
    Private strL_Page_BackupPathAndName_ButtonBrowse As String = "Bro&wse..."
    Private strL_Page_BackupPathAndName_Text_TypeFolderName As String = "T&ype a folder name for this backup:"
    Private strL_Page_BackupPathAndName_Text_BackupProgress As String = "Backup progress..."
    Private strL_Page_BackupPathAndName_dlg_SelectFolder As String = "Choose a &place to save your backup:"
    Private strL_Page_BackupPathAndName_Msg_Caption_SelectFolder As String = "Enter or select folder"
    Private strL_Page_BackupPathAndName_Msg_Text_SelectFolder As String = "The specified folder is empty."
    Private strL_Page_BackupPathAndName_Msg_Caption_InvalidFolder As String = "Invalid folder"
    Private strL_Page_BackupPathAndName_Msg_Text_InvalidFolder As String = "The specified folder is invalid or does not exist."
    Private strL_Page_BackupPathAndName_Msg_Caption_EnterFolderName As String = "Enter folder name"
    Private strL_Page_BackupPathAndName_Msg_Text_EnterFolderName As String = "The specified folder name is empty."
    Private strL_Page_BackupPathAndName_Msg_Caption_InvalidFolderName As String = "Invalid folder name"
    Private strL_Page_BackupPathAndName_Msg_Text_InvalidFolderName As String = "The folder name you entered is not valid."
    '----
    Private strL_Page_BackupCompleted_HeaderTitle As String = "Completing the SolmeNex T.38 Modem Backup or Restore Wizard"
    Private strL_Page_BackupCompleted_Text_Main As String = "SolmeNex T.38 Modem backup has been successfully created. The following settings were used:"
    Private strL_Page_BackupCompleted_Text_Location As String = "Location:"
    Private strL_Page_BackupCompleted_Text_Folder As String = "Folder:"
    Private strL_Page_BackupCompleted_Text_Contents As String = "Contents:"
    Private strL_Page_BackupCompleted_Contents_LicenseKey As String = "License Key"
    Private strL_Page_BackupCompleted_Contents_Settings As String = "Settings"
    Private strL_Page_BackupCompleted_Contents_IncomingMethods As String = "Incoming Methods"
    Private strL_Page_BackupCompleted_Contents_OutgoingMethods As String = "Outgoing Methods"
    Private strL_Page_BackupCompleted_Contents_Mail2FaxRules As String = "Mail to Fax Rules"
    Private strL_Page_BackupCompleted_Text_ToSeeBackupFiles As String = "To see your backup files, check the box below:"
    Private strL_Page_BackupCompleted_Option_ShowBackupFiles As String = "Show backup files"
    Private strL_Page_BackupCompleted_Text_ToCloseWizardClickFinish As String = "To close this wizard, click Finish."
    '----
    Private strL_Page_RestorePath_HeaderTitle As String = "Restore"
    Private strL_Page_RestorePath_HeaderSubTitle As String = "You should specify the folder where your SolmeNex T.38 Modem backup is stored"
    Private strL_Page_RestorePath_Text_SelectBackupFolder As String = "&Select a folder where your SolmeNex T.38 Modem settings and data are stored:"
    Private strL_Page_RestorePath_ButtonBrowse As String = "Bro&wse..."
    Private strL_Page_RestorePath_dlg_SelectFolder As String = "Choose the folder where backup data is stored:"
    Private strL_Page_RestorePath_Msg_Caption_SelectFolder As String = "Enter or select folder"
    Private strL_Page_RestorePath_Msg_Text_SelectFolder As String = "The specified folder is empty."
    Private strL_Page_RestorePath_Msg_Caption_InvalidFolder As String = "Invalid folder"
    Private strL_Page_RestorePath_Msg_Text_InvalidFolder As String = "The specified folder is invalid or does not exist."
    Private strL_Page_RestorePath_Msg_Caption_BackupNotDetected As String = "Backup not detected"
    Private strL_Page_RestorePath_Msg_Text_BackupNotDetected As String = "SolmeNex T.38 Modem backup files not detected in the specified folder."
    '----
    Private strL_Page_RestoreOptions_HeaderTitle As String = "What to Restore"
    Private strL_Page_RestoreOptions_HeaderSubTitle As String = "You can restore any combination of SolmeNex T.38 Modem settings and files."
    Private strL_Page_RestoreOptions_Text_Main As String = "Select the options you want to use:"
    Private strL_Page_RestoreOptions_Option_LicenseKey As String = "Restore &License key"
    Private strL_Page_RestoreOptions_Option_Settings As String = "Restore &Settings (SIP, H.323, CAPI 2.0, Call Routing, Fax, E-mail etc... )"
    Private strL_Page_RestoreOptions_Option_IncomingMethods As String = "Restore &Incoming Methods (Route through e-mail, Store in a folder, Print)"
    Private strL_Page_RestoreOptions_Option_OutgoingMethods As String = "Restore &Outgoing Methods (E-mail Delivery Receipts, Store in a folder, Print)"
    Private strL_Page_RestoreOptions_Option_Mail2FaxRules As String = "Restore &Mail to Fax (Microsoft Fax) Customization Rules"
    Private strL_Page_RestoreOptions_Text_RestoreProgress As String = "Restore progress..."
    Private strL_Page_RestoreOptions_Msg_Caption_SelectItem As String = "Select item"
    Private strL_Page_RestoreOptions_Msg_Text_SelectItem As String = "At least one item should be selected."
    '----
    Private strL_Page_RestoreCompleted_HeaderTitle As String = "Completing the SolmeNex T.38 Modem Backup or Restore Wizard"
    Private strL_Page_RestoreCompleted_Text_Main As String = "SolmeNex T.38 Modem has been successfully restored. The following settings were used:"
    Private strL_Page_RestoreCompleted_Text_RestoreFrom As String = "Restore from:"
    Private strL_Page_RestoreCompleted_Text_Contents As String = "Contents:"
    Private strL_Page_RestoreCompleted_Contents_LicenseKey As String = "License Key"
    Private strL_Page_RestoreCompleted_Contents_Settings As String = "Settings"
    Private strL_Page_RestoreCompleted_Contents_IncomingMethods As String = "Incoming Methods"
    Private strL_Page_RestoreCompleted_Contents_OutgoingMethods As String = "Outgoing Methods"
    Private strL_Page_RestoreCompleted_Contents_Mail2FaxRules As String = "Mail to Fax Rules"
    Private strL_Page_RestoreCompleted_Text_ToCloseWizardClickFinish As String = "To close this wizard, click Finish."
    '----
    Private strL_Page_CannotContinue_HeaderTitle As String = "Cannot Continue the SolmeNex T.38 Modem Backup or Restore Wizard"
    Private strL_Page_CannotContinue_Text_Main As String = "SolmeNex T.38 Modem is not installed or not detected on your computer."
    Private strL_Page_CannotContinue_Text_ToCloseWizardClickFinish As String = "To close this wizard, click Finish."
    '----

    Private ptr_Caption, ptr_Page_Welcome_HeaderTitle, ptr_Page_BackupOrRestore_HeaderTitle, ptr_Page_BackupOrRestore_HeaderSubTitle, ptr_Page_BackupOptions_HeaderTitle, ptr_Page_BackupOptions_HeaderSubTitle, ptr_Page_BackupPathAndName_HeaderTitle, ptr_Page_BackupPathAndName_HeaderSubTitle, ptr_Page_BackupCompleted_HeaderTitle, ptr_Page_RestorePath_HeaderTitle, ptr_Page_RestorePath_HeaderSubTitle, ptr_Page_RestoreOptions_HeaderTitle, ptr_Page_RestoreOptions_HeaderSubTitle, ptr_Page_RestoreCompleted_HeaderTitle, ptr_Page_CannotContinue_HeaderTitle As IntPtr

    ''' <summary>
    ''' Holds the nine page handles returned by CreatePropertySheetPage, indexed by page number. The
    ''' upper bound 8 is why psh.nPages is 9, and the array is pinned while PropertySheet reads it.
    ''' </summary>
    Public ahpsp(8) As IntPtr
    ''' <summary>
    ''' The nine delegates live in module fields rather than in locals so they stay referenced for
    ''' the whole life of the sheet. Native code calls them through pointers, and a collected
    ''' delegate would leave those pointers dangling. Page N uses DlgProcN.
    ''' </summary>
    Public DlgProc0 As m_CommonDialog.DialogProc
    Public DlgProc1 As m_CommonDialog.DialogProc
    Public DlgProc2 As m_CommonDialog.DialogProc
    Public DlgProc3 As m_CommonDialog.DialogProc
    Public DlgProc4 As m_CommonDialog.DialogProc
    Public DlgProc5 As m_CommonDialog.DialogProc
    Public DlgProc6 As m_CommonDialog.DialogProc
    Public DlgProc7 As m_CommonDialog.DialogProc
    Public DlgProc8 As m_CommonDialog.DialogProc

#End Region

#Region "MainFunctions"


    ''' <summary>
    ''' Entry point: single-instance check, then the elevation gate, then preparation and the wizard
    ''' run, which blocks until the sheet closes.
    ''' </summary>
    Public Sub Main()
        ' A non-zero handle from FindMyWindow(0) means an existing window to reuse. It is brought
        ' forward, restored first if minimised, and this process ends without creating a second
        ' wizard.
        Dim hWnd As IntPtr = FindMyWindow(0)
        If hWnd <> IntPtr.Zero Then
            ' SetForegroundWindow does not un-minimise a window, hence the IsIconic test and
            ' SW_RESTORE first.
            If (IsIconic(hWnd)) Then
                ShowWindow(hWnd, SW_RESTORE)
            End If
            SetForegroundWindow(hWnd)
        Else
            ' The actions write under HKEY_LOCAL_MACHINE and the application folders, so the
            ' wizard runs only when IsAdministrator is True. Otherwise the executable is started
            ' again through ExecuteProcessAndExit and this instance returns without showing
            ' anything.
            If IsAdministrator() = True Then
                ' EnableVisualStyles must run before any window is created, so the wizard's common
                ' controls get the themed look.
                System.Windows.Forms.Application.EnableVisualStyles()
                LoadIniSettings()
                ' An empty path_App skips the unload step. Page 0 later sends Next straight to the
                ' Cannot Continue page in that case.
                If path_App <> "" Then UnloadSolmeNexComponents()
                ' Must come before CreateMyWizard because it allocates the unmanaged caption and
                ' header strings; until it runs, every ptr_ field is IntPtr.Zero.
                ApplyLanguageSettings()
                CreateMyWizard()
            Else
                ExecuteProcessAndExit(System.Windows.Forms.Application.ExecutablePath, ProcessWindowStyle.Normal, Nothing, True)
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' Welcome page. Like every page procedure here, it returns True only after writing a
    ''' DWL_MSGRESULT value that the sheet must honour; returning False leaves the notification to
    ''' the sheet's default handling.
    ''' </summary>
    Private Function IntPage0DlgProc(ByVal hwndDlg As System.IntPtr, ByVal uMsg As Integer, ByVal wParam As System.IntPtr, ByVal lParam As System.IntPtr) As Boolean

        ' The static locals keep the font handle from WM_INITDIALOG until WM_DESTROY deletes it.
        ' Only one of the two handles is created, chosen by sys_WinVista.
        Static ptr_Font_LabelBold As IntPtr
        Static ptr_Font_Label As IntPtr
        Dim bResult As Boolean = False

        Select Case uMsg

            Case WM_INITDIALOG
                ' Before Vista this page hides the sheet header (PSP_HIDEHEADER in
                ' CreateMyWizard), so the title goes on the page's own label 1001 in 12-point bold
                ' Verdana. On Vista the header shows the title and the body labels get 9-point
                ' Segoe UI.
                If sys_WinVista = False Then
                    Dim myFont As New System.Drawing.Font("Verdana", 12, System.Drawing.FontStyle.Bold)
                    ptr_Font_LabelBold = myFont.ToHfont()
                    SendMessage(GetDlgItem(hwndDlg, 1001), WM_SETFONT, ptr_Font_LabelBold, IntPtr.Zero)
                    SendMessage_String(GetDlgItem(hwndDlg, 1001), WM_SETTEXT, 0, strL_Page_Welcome_HeaderTitle)
                Else
                    Dim myFont As New System.Drawing.Font("Segoe UI", 9)
                    ptr_Font_Label = myFont.ToHfont()
                    SendMessage(GetDlgItem(hwndDlg, 1002), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1003), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                End If
                SendMessage_String(GetDlgItem(hwndDlg, 1002), WM_SETTEXT, 0, strL_Page_Welcome_Text_Main)
                SendMessage_String(GetDlgItem(hwndDlg, 1003), WM_SETTEXT, 0, strL_Page_Welcome_Text_ToContinueClickNext)

            Case WM_NOTIFY
                ' lParam of WM_NOTIFY points to an NMHDR; only its code field is read, to tell the
                ' sheet's notifications apart.
                Dim hdr As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)

                Select Case hdr.code

                    Case PSN_SETACTIVE
                        ' Only Next is offered because the first page has nothing to go back to.
                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, PSWIZB_NEXT)

                    Case PSN_WIZNEXT
                        ' With no detected installation, Next skips every working page: 209 is
                        ' template 201 + 8, the Cannot Continue page, and 109 is its pre-Vista
                        ' twin. With an installation, bResult stays False and the sheet moves to
                        ' page 1 as usual.
                        If Len(path_App) = 0 Then
                            If sys_WinVista = True Then
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, 209)
                            Else
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, 109)
                            End If
                            bResult = True
                        End If

                End Select

            ' The same sys_WinVista test as in WM_INITDIALOG picks the handle that was actually
            ' created, so the font is released once, together with the page.
            Case WM_DESTROY
                If sys_WinVista = False Then
                    DeleteObject(ptr_Font_LabelBold)
                Else
                    DeleteObject(ptr_Font_Label)
                End If

        End Select

        Return bResult

    End Function

    ''' <summary>
    ''' Lets the user choose between backing up and restoring. It writes nothing into params; the
    ''' choice only decides which page the sheet jumps to.
    ''' </summary>
    Private Function IntPage1DlgProc(ByVal hwndDlg As System.IntPtr, ByVal uMsg As Integer, ByVal wParam As System.IntPtr, ByVal lParam As System.IntPtr) As Boolean

        Static ptr_Font_Label As IntPtr
        Dim bResult As Boolean = False

        Select Case uMsg

            Case WM_INITDIALOG
                If sys_WinVista = True Then
                    Dim myFont As New System.Drawing.Font("Segoe UI", 9)
                    ptr_Font_Label = myFont.ToHfont()
                    SendMessage(GetDlgItem(hwndDlg, 1004), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1005), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1006), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                End If
                ' Backup is the default: radio 1005 starts checked, so pressing Next without a
                ' click leads to the backup options.
                SendMessage(GetDlgItem(hwndDlg, 1005), BM_SETCHECK, 1, IntPtr.Zero)
                SendMessage_String(GetDlgItem(hwndDlg, 1004), WM_SETTEXT, 0, strL_Page_BackupOrRestore_Text_Main)
                SendMessage_String(GetDlgItem(hwndDlg, 1005), WM_SETTEXT, 0, strL_Page_BackupOrRestore_Option_Backup)
                SendMessage_String(GetDlgItem(hwndDlg, 1006), WM_SETTEXT, 0, strL_Page_BackupOrRestore_Option_Restore)

            Case WM_DESTROY
                If sys_WinVista = True Then DeleteObject(ptr_Font_Label)

            Case WM_NOTIFY
                Dim hdr As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)
                Select Case hdr.code
                    Case PSN_SETACTIVE
                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, PSWIZB_BACK Or PSWIZB_NEXT)
                    Case PSN_WIZNEXT
                        ' Next jumps by template ID: 203 (103 before Vista) for backup and 206 (106)
                        ' for restore. Returning True makes the sheet honour DWL_MSGRESULT.
                        If (SendMessage(GetDlgItem(hwndDlg, 1005), BM_GETCHECK, 0, IntPtr.Zero) And BST_CHECKED) <> 0 Then
                            ' Under the 201 + N rule, 203 is page 2 (what to back up) and 206 is
                            ' page 5 (restore folder). Because the sheet jumps straight to page 5,
                            ' page 5's Back must jump here explicitly instead of landing on page
                            ' 4, its neighbour in sheet order.
                            SetWindowLong(hwndDlg, DWL_MSGRESULT, IIf(sys_WinVista = True, 203, 103))
                        Else
                            SetWindowLong(hwndDlg, DWL_MSGRESULT, IIf(sys_WinVista = True, 206, 106))
                        End If
                        bResult = True
                End Select

        End Select

        Return bResult

    End Function

    ''' <summary>
    ''' Gathers what to back up. Radio 1008 selects everything and radio 1010 selects a pick list of
    ''' checkboxes 1011-1015 (license, settings, incoming, outgoing, mail-to-fax rules), which are
    ''' enabled only in pick mode.
    ''' </summary>
    Private Function IntPage2DlgProc(ByVal hwndDlg As System.IntPtr, ByVal uMsg As Integer, ByVal wParam As System.IntPtr, ByVal lParam As System.IntPtr) As Boolean

        Static ptr_Font_Label As IntPtr
        Dim bResult As Boolean = False

        Select Case uMsg

            Case WM_INITDIALOG
                If sys_WinVista = True Then
                    Dim myFont As New System.Drawing.Font("Segoe UI", 9)
                    ptr_Font_Label = myFont.ToHfont()
                    SendMessage(GetDlgItem(hwndDlg, 1007), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1008), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1009), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1010), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1011), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1012), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1013), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1014), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1015), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                End If
                ' Initial state is "all" mode, with every item except the license checked but
                ' greyed. The license box starts unchecked because, in pick mode, it is only
                ' enabled when the installation reports a registration key.
                SendMessage(GetDlgItem(hwndDlg, 1008), BM_SETCHECK, 1, IntPtr.Zero)
                SendMessage(GetDlgItem(hwndDlg, 1011), BM_SETCHECK, 0, IntPtr.Zero)
                SendMessage(GetDlgItem(hwndDlg, 1012), BM_SETCHECK, 1, IntPtr.Zero)
                SendMessage(GetDlgItem(hwndDlg, 1013), BM_SETCHECK, 1, IntPtr.Zero)
                SendMessage(GetDlgItem(hwndDlg, 1014), BM_SETCHECK, 1, IntPtr.Zero)
                SendMessage(GetDlgItem(hwndDlg, 1015), BM_SETCHECK, 1, IntPtr.Zero)
                EnableWindow(GetDlgItem(hwndDlg, 1011), False)
                EnableWindow(GetDlgItem(hwndDlg, 1012), False)
                EnableWindow(GetDlgItem(hwndDlg, 1013), False)
                EnableWindow(GetDlgItem(hwndDlg, 1014), False)
                EnableWindow(GetDlgItem(hwndDlg, 1015), False)
                SendMessage_String(GetDlgItem(hwndDlg, 1007), WM_SETTEXT, 0, strL_Page_BackupOptions_Text_Main)
                SendMessage_String(GetDlgItem(hwndDlg, 1008), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_All)
                SendMessage_String(GetDlgItem(hwndDlg, 1009), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_All_Text)
                SendMessage_String(GetDlgItem(hwndDlg, 1010), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_Choose)
                SendMessage_String(GetDlgItem(hwndDlg, 1011), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_Choose_LicenseKey)
                SendMessage_String(GetDlgItem(hwndDlg, 1012), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_Choose_Settings)
                SendMessage_String(GetDlgItem(hwndDlg, 1013), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_Choose_IncomingMethods)
                SendMessage_String(GetDlgItem(hwndDlg, 1014), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_Choose_OutgoingMethods)
                SendMessage_String(GetDlgItem(hwndDlg, 1015), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_Choose_Mail2FaxRules)

            Case WM_DESTROY
                If sys_WinVista = True Then DeleteObject(ptr_Font_Label)

            Case WM_COMMAND
                ' LOWORD(wParam) is the control ID and HIWORD is the notification code; only
                ' clicks on the two radios are handled. Choosing "all" greys the checkboxes but
                ' keeps their check states, which Next still reads.
                If LOWORD(wParam) = 1008 And (HIWORD(wParam) = BN_CLICKED) Then
                    EnableWindow(GetDlgItem(hwndDlg, 1011), False)
                    EnableWindow(GetDlgItem(hwndDlg, 1012), False)
                    EnableWindow(GetDlgItem(hwndDlg, 1013), False)
                    EnableWindow(GetDlgItem(hwndDlg, 1014), False)
                    EnableWindow(GetDlgItem(hwndDlg, 1015), False)
                ElseIf LOWORD(wParam) = 1010 And (HIWORD(wParam) = BN_CLICKED) Then
                    ' On switching to pick mode, the license box is enabled only if License.dll
                    ' returns a non-blank registration key. Otherwise it is disabled and
                    ' unchecked, so a backup cannot ask for a license that isn't there. The other
                    ' four boxes are always enabled.
                    Dim strTMP As String = ""
                    strTMP = My7_Get_RegistrationInformation_Key(IO.Path.Combine(path_App, "License.dll"), 0)
                    If Len(Trim(strTMP)) > 0 Then
                        EnableWindow(GetDlgItem(hwndDlg, 1011), True)
                    Else
                        EnableWindow(GetDlgItem(hwndDlg, 1011), False)
                        SendMessage(GetDlgItem(hwndDlg, 1011), BM_SETCHECK, 0, IntPtr.Zero)
                    End If
                    EnableWindow(GetDlgItem(hwndDlg, 1012), True)
                    EnableWindow(GetDlgItem(hwndDlg, 1013), True)
                    EnableWindow(GetDlgItem(hwndDlg, 1014), True)
                    EnableWindow(GetDlgItem(hwndDlg, 1015), True)
                End If

            Case WM_NOTIFY
                Dim hdr As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)
                Select Case hdr.code
                    Case PSN_SETACTIVE
                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, PSWIZB_BACK Or PSWIZB_NEXT)
                    Case PSN_WIZNEXT
                        ' Every checkbox is read, even in "all" mode. Masking BM_GETCHECK with
                        ' BST_CHECKED counts only a real check. Action_Backup and
                        ' GetNumberOfSteps_Backup give m_save_All priority, so the greyed states
                        ' don't matter then.
                        params.m_backup.m_save_All = (SendMessage(GetDlgItem(hwndDlg, 1008), BM_GETCHECK, 0, IntPtr.Zero) And BST_CHECKED) <> 0
                        params.m_backup.m_save_License = (SendMessage(GetDlgItem(hwndDlg, 1011), BM_GETCHECK, 0, IntPtr.Zero) And BST_CHECKED) <> 0
                        params.m_backup.m_save_Settings = (SendMessage(GetDlgItem(hwndDlg, 1012), BM_GETCHECK, 0, IntPtr.Zero) And BST_CHECKED) <> 0
                        params.m_backup.m_save_IncomingMethods = (SendMessage(GetDlgItem(hwndDlg, 1013), BM_GETCHECK, 0, IntPtr.Zero) And BST_CHECKED) <> 0
                        params.m_backup.m_save_OutgoingMethods = (SendMessage(GetDlgItem(hwndDlg, 1014), BM_GETCHECK, 0, IntPtr.Zero) And BST_CHECKED) <> 0
                        params.m_backup.m_save_Mail2FaxRules = (SendMessage(GetDlgItem(hwndDlg, 1015), BM_GETCHECK, 0, IntPtr.Zero) And BST_CHECKED) <> 0
                        ' This guard can only fire in pick mode, since m_save_All is True in "all"
                        ' mode. Example: pick mode with all five boxes cleared shows the message,
                        ' and DWL_MSGRESULT -1 keeps the sheet on this page.
                        If params.m_backup.m_save_All = False And params.m_backup.m_save_License = False And params.m_backup.m_save_Settings = False And params.m_backup.m_save_IncomingMethods = False And params.m_backup.m_save_OutgoingMethods = False And params.m_backup.m_save_Mail2FaxRules = False Then
                            MsgBox(strL_Page_BackupOptions_Msg_Text_SelectItem, MsgBoxStyle.Exclamation, strL_Page_BackupOptions_Msg_Caption_SelectItem)
                            SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                            bResult = True
                        End If
                End Select
        End Select

        Return bResult

    End Function

    ''' <summary>
    ''' Takes the destination and folder name, validates them, then starts the backup and stays on
    ''' the page while it runs. The later automatic Next from Action_Backup passes straight through,
    ''' because Browse is still disabled by then.
    ''' </summary>
    Private Function IntPage3DlgProc(ByVal hwndDlg As System.IntPtr, ByVal uMsg As Integer, ByVal wParam As System.IntPtr, ByVal lParam As System.IntPtr) As Boolean

        Static ptr_Font_Label As IntPtr
        Dim bResult As Boolean = False
        Dim intResultEdit As Integer
        ' Reused for the location and then, once the location is stored, for the folder name.
        Dim dlgPage3_BackupPath As String = ""

        Select Case uMsg

            Case WM_INITDIALOG

                If sys_WinVista = True Then
                    Dim myFont As New System.Drawing.Font("Segoe UI", 9)
                    ptr_Font_Label = myFont.ToHfont()
                    SendMessage(GetDlgItem(hwndDlg, 1020), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1021), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1022), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1023), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1024), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1025), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1026), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1027), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1028), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                End If

                ' Only a "Folder" backup type exists, so the type label and combo box are shown
                ' but disabled.
                EnableWindow(GetDlgItem(hwndDlg, 1020), False)
                EnableWindow(GetDlgItem(hwndDlg, 1021), False)
                SendMessage_String(GetDlgItem(hwndDlg, 1021), CB_ADDSTRING, 0, strL_Page_BackupPathAndName_BackupType_Folder)
                ' CB_SELECTSTRING with wParam -1 searches the whole list, which selects the single
                ' item just added.
                SendMessage_String(GetDlgItem(hwndDlg, 1021), CB_SELECTSTRING, -1, strL_Page_BackupPathAndName_BackupType_Folder)
                ' The default location is the user's desktop folder.
                SendMessage_String(GetDlgItem(hwndDlg, 1023), WM_SETTEXT, 0, Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
                ' The suggested name joins a fixed prefix, app_Version with dots turned into
                ' underscores, and the current time as MM-dd-yy_HH-mm. Dashes and underscores keep
                ' it free of slashes and colons, which a folder name cannot hold, and the minutes
                ' keep repeated backups on one day apart.
                SendMessage_String(GetDlgItem(hwndDlg, 1026), WM_SETTEXT, 0, "T38Modem_Backup_" & Replace(app_Version, ".", "_") & "_" & Format(Now(), "MM-dd-yy_HH-mm"))

                SendMessage_String(GetDlgItem(hwndDlg, 1020), WM_SETTEXT, 0, strL_Page_BackupPathAndName_Text_SelectBackupType)
                SendMessage_String(GetDlgItem(hwndDlg, 1022), WM_SETTEXT, 0, strL_Page_BackupPathAndName_Text_ChoosePlace)
                SendMessage_String(GetDlgItem(hwndDlg, 1024), WM_SETTEXT, 0, strL_Page_BackupPathAndName_ButtonBrowse)
                SendMessage_String(GetDlgItem(hwndDlg, 1025), WM_SETTEXT, 0, strL_Page_BackupPathAndName_Text_TypeFolderName)
                SendMessage_String(GetDlgItem(hwndDlg, 1027), WM_SETTEXT, 0, strL_Page_BackupPathAndName_Text_BackupProgress)

            Case WM_DESTROY
                If sys_WinVista = True Then DeleteObject(ptr_Font_Label)

            Case WM_NOTIFY
                Dim hdr As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)
                Select Case hdr.code
                    Case PSN_SETACTIVE
                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, PSWIZB_BACK Or PSWIZB_NEXT)
                    Case PSN_WIZNEXT
                        ' Browse (1024) doubles as the running flag: it is enabled while the page
                        ' is editable and disabled once the backup starts, and only a failed run
                        ' enables it again. When Action_Backup presses Next after success, this
                        ' test is False, bResult stays False and the sheet moves on to page 4.
                        If IsWindowEnabled(GetDlgItem(hwndDlg, 1024)) = True Then
                            ' WM_GETTEXTLENGTH gives the length without the terminating null, so
                            ' the buffer is one longer for WM_GETTEXT and the result is cut back
                            ' with Left. Example: "D:\Backups" has length 10; an 11-character
                            ' buffer is filled, 10 characters are kept, then spaces are trimmed.
                            intResultEdit = SendMessage(GetDlgItem(hwndDlg, 1023), WM_GETTEXTLENGTH, 0, IntPtr.Zero)
                            If intResultEdit > 0 Then
                                dlgPage3_BackupPath = StrDup(intResultEdit + 1, ChrW(0))
                                SendMessage_String(GetDlgItem(hwndDlg, 1023), WM_GETTEXT, intResultEdit + 1, dlgPage3_BackupPath)
                                dlgPage3_BackupPath = Trim(Left(dlgPage3_BackupPath, intResultEdit))
                            End If
                            If Len(dlgPage3_BackupPath) = 0 Then
                                MsgBox(strL_Page_BackupPathAndName_Msg_Text_SelectFolder, MsgBoxStyle.Exclamation, strL_Page_BackupPathAndName_Msg_Caption_SelectFolder)
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                                bResult = True
                            ElseIf (InStr(dlgPage3_BackupPath, ";") > 0) Or Not (IO.Directory.Exists(dlgPage3_BackupPath)) Then
                                ' A semicolon, or a path that is not an existing directory, is
                                ' rejected. The backup never creates the parent location itself,
                                ' only the named folder under it.
                                MsgBox(strL_Page_BackupPathAndName_Msg_Text_InvalidFolder, MsgBoxStyle.Exclamation, strL_Page_BackupPathAndName_Msg_Caption_InvalidFolder)
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                                bResult = True
                            Else
                                ' DlgPage3_BackupPath - OK
                                params.m_backup.m_location = dlgPage3_BackupPath
                                ' Cleared so that an empty name box cannot pass the length test
                                ' with the location still in the variable.
                                dlgPage3_BackupPath = ""
                                intResultEdit = SendMessage(GetDlgItem(hwndDlg, 1026), WM_GETTEXTLENGTH, 0, IntPtr.Zero)
                                If intResultEdit > 0 Then
                                    dlgPage3_BackupPath = StrDup(intResultEdit + 1, ChrW(0))
                                    SendMessage_String(GetDlgItem(hwndDlg, 1026), WM_GETTEXT, intResultEdit + 1, dlgPage3_BackupPath)
                                    ' Unlike the location, the folder name is not trimmed, so
                                    ' leading or trailing spaces stay in m_folder.
                                    dlgPage3_BackupPath = Left(dlgPage3_BackupPath, intResultEdit)
                                End If
                                If Len(dlgPage3_BackupPath) = 0 Then
                                    MsgBox(strL_Page_BackupPathAndName_Msg_Text_EnterFolderName, MsgBoxStyle.Exclamation, strL_Page_BackupPathAndName_Msg_Caption_EnterFolderName)
                                    SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                                    bResult = True
                                ElseIf (InStr(dlgPage3_BackupPath, "\") > 0) Or (InStr(dlgPage3_BackupPath, "/") > 0) Then
                                    ' Only backslash and forward slash are refused here, which
                                    ' keeps the name one folder level below m_location. Other
                                    ' characters Windows rejects in names pass this check and make
                                    ' CreateDirectory fail in Action_Backup, which then hands the
                                    ' page back for editing.
                                    MsgBox(strL_Page_BackupPathAndName_Msg_Text_InvalidFolderName, MsgBoxStyle.Exclamation, strL_Page_BackupPathAndName_Msg_Caption_InvalidFolderName)
                                    SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                                    bResult = True
                                Else
                                    ' DlgPage3_BackupPath - OK
                                    params.m_backup.m_folder = dlgPage3_BackupPath
                                    ' The location and name controls, Browse included, are
                                    ' disabled so the values now in params cannot change during
                                    ' the run. Disabling 1024 is also what later lets the
                                    ' completion Next through, as described at the top of this
                                    ' handler.
                                    EnableWindow(GetDlgItem(hwndDlg, 1022), False)
                                    EnableWindow(GetDlgItem(hwndDlg, 1023), False)
                                    EnableWindow(GetDlgItem(hwndDlg, 1024), False)
                                    EnableWindow(GetDlgItem(hwndDlg, 1025), False)
                                    EnableWindow(GetDlgItem(hwndDlg, 1026), False)
                                    ' No wizard buttons are usable while the backup runs. On
                                    ' Vista, Cancel is hidden with a zero state; older systems
                                    ' disable the Cancel control instead.
                                    SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, 0)
                                    If sys_WinVista = True Then SendMessage(GetParent(hwndDlg), PSM_SHOWWIZBUTTONS, 0, PSWIZB_CANCEL) Else EnableWindow(GetDlgItem(GetParent(hwndDlg), IDCANCEL), False)
                                    ' -1 keeps the sheet on this page for now; moving to page 4
                                    ' happens only after Action_Backup has finished.
                                    SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                                    bResult = True
                                    ' The work is handed to a new timer instead of running inline.
                                    ' That way this notification returns and the page repaints
                                    ' with its locked controls and progress bar before the long
                                    ' copy starts. Assigning the new instance to the WithEvents
                                    ' field hooks it to TimerBackup_Tick.
                                    TimerBackup = New Timer
                                    ' The page handle travels in Tag because the tick handler has
                                    ' no other link to the page. Action_Backup uses it to find the
                                    ' progress bar and to give the buttons back.
                                    TimerBackup.Tag = hwndDlg
                                    TimerBackup.Enabled = True
                                End If
                            End If
                        End If
                End Select

            Case WM_COMMAND
                ' Browse seeds the picker with the current text when that text names an existing
                ' folder. On Vista it uses ISelectFolderDialog; before Vista it uses
                ' m_BrowseForFolder.GetBrowseForFolder, whose empty return leaves the box
                ' unchanged.
                If LOWORD(wParam) = 1024 And (HIWORD(wParam) = BN_CLICKED) Then
                    ' BrowseFolder
                    intResultEdit = SendMessage(GetDlgItem(hwndDlg, 1023), WM_GETTEXTLENGTH, 0, IntPtr.Zero)
                    If intResultEdit > 0 Then
                        dlgPage3_BackupPath = StrDup(intResultEdit + 1, ChrW(0))
                        SendMessage_String(GetDlgItem(hwndDlg, 1023), WM_GETTEXT, intResultEdit + 1, dlgPage3_BackupPath)
                        dlgPage3_BackupPath = Trim(Left(dlgPage3_BackupPath, intResultEdit))
                    End If
                    If sys_WinVista = True Then
                        Using dlg As New ISelectFolderDialog()
                            If Len(dlgPage3_BackupPath) > 0 Then
                                If IO.Directory.Exists(dlgPage3_BackupPath) Then
                                    dlg.InitialFolder = dlgPage3_BackupPath
                                End If
                            End If
                            ' Only an OK result replaces the box's text; Using disposes the dialog
                            ' in either case.
                            If dlg.ShowDialog(GetParent(hwndDlg)) = System.Windows.Forms.DialogResult.OK Then
                                SendMessage_String(GetDlgItem(hwndDlg, 1023), WM_SETTEXT, 0, (dlg.Folder))
                            End If
                        End Using
                    Else
                        dlgPage3_BackupPath = m_BrowseForFolder.GetBrowseForFolder(GetParent(hwndDlg), dlgPage3_BackupPath, strL_Page_BackupPathAndName_dlg_SelectFolder)
                        If dlgPage3_BackupPath <> "" Then
                            SendMessage_String(GetDlgItem(hwndDlg, 1023), WM_SETTEXT, 0, dlgPage3_BackupPath)
                        End If
                    End If
                End If
        End Select

        Return bResult

    End Function

    ''' <summary>
    ''' Backup completion page. It builds its summary from params.m_backup each time it becomes
    ''' active, which happens only after Action_Backup has finished.
    ''' </summary>
    Private Function IntPage4DlgProc(ByVal hwndDlg As System.IntPtr, ByVal uMsg As Integer, ByVal wParam As System.IntPtr, ByVal lParam As System.IntPtr) As Boolean

        Static ptr_Font_LabelBold As IntPtr
        Static ptr_Font_Label As IntPtr
        Dim bResult As Boolean = False
        Dim strTMP As String
        Dim intTMP As Integer
        Dim strPath As String

        Select Case uMsg

            Case WM_INITDIALOG
                ' As on page 0, before Vista the hidden header is replaced by a bold title on the
                ' page's label 1030.
                If sys_WinVista = False Then
                    Dim myFont As New System.Drawing.Font("Verdana", 12, System.Drawing.FontStyle.Bold)
                    ptr_Font_LabelBold = myFont.ToHfont()
                    SendMessage(GetDlgItem(hwndDlg, 1030), WM_SETFONT, ptr_Font_LabelBold, IntPtr.Zero)
                    SendMessage_String(GetDlgItem(hwndDlg, 1030), WM_SETTEXT, 0, strL_Page_BackupCompleted_HeaderTitle)
                Else
                    Dim myFont As New System.Drawing.Font("Segoe UI", 9)
                    ptr_Font_Label = myFont.ToHfont()
                    SendMessage(GetDlgItem(hwndDlg, 1031), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1032), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1033), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1034), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1035), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1036), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1037), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1038), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1039), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 65535), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                End If
                ' "Show backup files" starts checked, so Finish opens the backup folder unless the
                ' user clears the box.
                SendMessage(GetDlgItem(hwndDlg, 1039), BM_SETCHECK, 1, IntPtr.Zero)
                SendMessage_String(GetDlgItem(hwndDlg, 1031), WM_SETTEXT, 0, strL_Page_BackupCompleted_Text_Main)
                SendMessage_String(GetDlgItem(hwndDlg, 1032), WM_SETTEXT, 0, strL_Page_BackupCompleted_Text_Location)
                SendMessage_String(GetDlgItem(hwndDlg, 1034), WM_SETTEXT, 0, strL_Page_BackupCompleted_Text_Folder)
                SendMessage_String(GetDlgItem(hwndDlg, 1036), WM_SETTEXT, 0, strL_Page_BackupCompleted_Text_Contents)
                SendMessage_String(GetDlgItem(hwndDlg, 1038), WM_SETTEXT, 0, strL_Page_BackupCompleted_Text_ToSeeBackupFiles)
                SendMessage_String(GetDlgItem(hwndDlg, 1039), WM_SETTEXT, 0, strL_Page_BackupCompleted_Option_ShowBackupFiles)
                SendMessage_String(GetDlgItem(hwndDlg, 65535), WM_SETTEXT, 0, strL_Page_BackupCompleted_Text_ToCloseWizardClickFinish)

            Case WM_DESTROY
                If sys_WinVista = False Then
                    DeleteObject(ptr_Font_LabelBold)
                Else
                    DeleteObject(ptr_Font_Label)
                End If

            Case WM_NOTIFY
                Dim hdr As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)
                Select Case hdr.code
                    Case PSN_SETACTIVE
                        ' Finish is the only button, so the pages that would rerun the backup
                        ' cannot be reached again.
                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, PSWIZB_FINISH)
                        ' Long locations are shortened to fit the label: the limit is 55
                        ' characters on Vista and 35 before.
                        intTMP = IIf(sys_WinVista = True, 55, 35)
                        If Len(params.m_backup.m_location) > intTMP Then
                            ' The shortened form is the first 3 characters, then "... ", then the
                            ' last limit - 4 characters. Example: before Vista, a 50-character
                            ' location becomes 3 + 4 + 31 = 38 characters, keeping the drive
                            ' prefix and the tail.
                            strPath = Left(params.m_backup.m_location, 3) & "... " & Right(params.m_backup.m_location, intTMP - 4)
                            SendMessage_String(GetDlgItem(hwndDlg, 1033), WM_SETTEXT, 0, strPath)
                        Else
                            SendMessage_String(GetDlgItem(hwndDlg, 1033), WM_SETTEXT, 0, params.m_backup.m_location)
                        End If
                        SendMessage_String(GetDlgItem(hwndDlg, 1035), WM_SETTEXT, 0, params.m_backup.m_folder)
                        strTMP = ""
                        ' In "all" mode the five content names are listed directly. Otherwise each
                        ' selected item is appended with AddUsingDelimiter and vbCrLf, in the same
                        ' fixed order as the checkboxes.
                        If params.m_backup.m_save_All = True Then
                            strTMP = strL_Page_BackupCompleted_Contents_LicenseKey & vbCrLf & _
                                     strL_Page_BackupCompleted_Contents_Settings & vbCrLf & _
                                     strL_Page_BackupCompleted_Contents_IncomingMethods & vbCrLf & _
                                     strL_Page_BackupCompleted_Contents_OutgoingMethods & vbCrLf & _
                                     strL_Page_BackupCompleted_Contents_Mail2FaxRules
                        Else
                            If params.m_backup.m_save_License = True Then
                                strTMP = AddUsingDelimiter(strL_Page_BackupCompleted_Contents_LicenseKey, strTMP, vbCrLf)
                            End If
                            If params.m_backup.m_save_Settings = True Then
                                strTMP = AddUsingDelimiter(strL_Page_BackupCompleted_Contents_Settings, strTMP, vbCrLf)
                            End If
                            If params.m_backup.m_save_IncomingMethods = True Then
                                strTMP = AddUsingDelimiter(strL_Page_BackupCompleted_Contents_IncomingMethods, strTMP, vbCrLf)
                            End If
                            If params.m_backup.m_save_OutgoingMethods = True Then
                                strTMP = AddUsingDelimiter(strL_Page_BackupCompleted_Contents_OutgoingMethods, strTMP, vbCrLf)
                            End If
                            If params.m_backup.m_save_Mail2FaxRules = True Then
                                strTMP = AddUsingDelimiter(strL_Page_BackupCompleted_Contents_Mail2FaxRules, strTMP, vbCrLf)
                            End If
                        End If
                        SendMessage_String(GetDlgItem(hwndDlg, 1037), WM_SETTEXT, 0, strTMP)
                    Case PSN_WIZFINISH
                        ' On Finish, Explorer opens location\folder if "Show backup files" is
                        ' still checked.
                        If (SendMessage(GetDlgItem(hwndDlg, 1039), BM_GETCHECK, 0, IntPtr.Zero) And BST_CHECKED) <> 0 Then
                            ' Opens the same Combine of location and folder name that
                            ' Action_Backup wrote to.
                            ShellExplorerFolder(IO.Path.Combine(params.m_backup.m_location, params.m_backup.m_folder))
                        End If
                End Select

        End Select

        Return bResult

    End Function

#End Region

#Region "Restore"


    ''' <summary>
    ''' Takes the backup folder to restore from, checks what it contains and records the findings in
    ''' params.m_restore for page 6.
    ''' </summary>
    Private Function IntPage5DlgProc(ByVal hwndDlg As System.IntPtr, ByVal uMsg As Integer, ByVal wParam As System.IntPtr, ByVal lParam As System.IntPtr) As Boolean

        Static ptr_Font_Label As IntPtr
        Dim bResult As Boolean = False
        Dim strTMP As String = ""
        Dim intResultEdit As Integer

        Select Case uMsg

            Case WM_INITDIALOG
                If sys_WinVista = True Then
                    Dim myFont As New System.Drawing.Font("Segoe UI", 9)
                    ptr_Font_Label = myFont.ToHfont()
                    SendMessage(GetDlgItem(hwndDlg, 1040), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1041), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1042), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                End If
                SendMessage_String(GetDlgItem(hwndDlg, 1040), WM_SETTEXT, 0, strL_Page_RestorePath_Text_SelectBackupFolder)
                SendMessage_String(GetDlgItem(hwndDlg, 1042), WM_SETTEXT, 0, strL_Page_RestorePath_ButtonBrowse)

            Case WM_DESTROY
                If sys_WinVista = True Then DeleteObject(ptr_Font_Label)

            Case WM_NOTIFY
                Dim hdr As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)
                Select Case hdr.code
                    Case PSN_SETACTIVE
                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, PSWIZB_BACK Or PSWIZB_NEXT)
                    ' Back jumps to template 202 (102 before Vista) instead of the previous page in
                    ' sheet order. True makes the sheet use that ID.
                    Case PSN_WIZBACK
                        SetWindowLong(hwndDlg, DWL_MSGRESULT, IIf(sys_WinVista = True, 202, 102))
                        bResult = True
                    Case PSN_WIZNEXT
                        ' Same read-length, fill-buffer, cut-and-trim sequence as the location box
                        ' on page 3.
                        intResultEdit = SendMessage(GetDlgItem(hwndDlg, 1041), WM_GETTEXTLENGTH, 0, IntPtr.Zero)
                        If intResultEdit > 0 Then
                            strTMP = StrDup(intResultEdit + 1, ChrW(0))
                            SendMessage_String(GetDlgItem(hwndDlg, 1041), WM_GETTEXT, intResultEdit + 1, strTMP)
                            strTMP = Trim(Left(strTMP, intResultEdit))
                        End If
                        If Len(strTMP) = 0 Then
                            MsgBox(strL_Page_RestorePath_Msg_Text_SelectFolder, MsgBoxStyle.Exclamation, strL_Page_RestorePath_Msg_Caption_SelectFolder)
                            SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                            bResult = True
                        ElseIf (InStr(strTMP, ";") > 0) Or Not (IO.Directory.Exists(strTMP)) Then
                            MsgBox(strL_Page_RestorePath_Msg_Text_InvalidFolder, MsgBoxStyle.Exclamation, strL_Page_RestorePath_Msg_Caption_InvalidFolder)
                            SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                            bResult = True
                        Else
                            ' The folder is stored after InCorrectDir. Every later lookup,
                            ' including those in Action_Restore and the display on page 7, uses
                            ' this stored form.
                            params.m_restore.m_folder = InCorrectDir(strTMP)

                            ' The license counts as present only if every test passes in turn:
                            ' License.ini exists, its Version equals app_VersionMajor, Key and
                            ' RegInfo are non-blank, and My7_Check_Key accepts them through this
                            ' installation's License.dll. Example: a License.ini written under a
                            ' different major version sets m_have_License False, so the license
                            ' box on page 6 stays disabled.
                            If IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "License.ini")) = True Then
                                ' GetPrivateProfileInt returns the default 0 when the entry is
                                ' missing, and 0 then fails the comparison with app_VersionMajor
                                ' unless that is also 0.
                                Dim intTemp As Integer = GetPrivateProfileInt("License", "Version", 0, IO.Path.Combine(params.m_restore.m_folder, "License.ini"))
                                If intTemp <> app_VersionMajor Then
                                    params.m_restore.m_have_License = False
                                Else
                                    Dim strKey As String = ReadIni("License", "Key", "", IO.Path.Combine(params.m_restore.m_folder, "License.ini"))
                                    Dim strRegInfo As String = ReadIni("License", "RegInfo", "", IO.Path.Combine(params.m_restore.m_folder, "License.ini"))
                                    If Len(Trim(strKey)) > 0 AndAlso Len(Trim(strRegInfo)) > 0 Then
                                        params.m_restore.m_have_License = My7_Check_Key(IO.Path.Combine(path_App, "License.dll"), strKey, strRegInfo)
                                    Else
                                        params.m_restore.m_have_License = False
                                    End If
                                End If
                            Else
                                params.m_restore.m_have_License = False
                            End If

                            ' Settings count as present if any one of settings.ini,
                            ' EmailTemplates.ini or a Language subfolder exists, matching the
                            ' three parts Action_Backup writes for settings. The three .dat files
                            ' match the three saved registry keys.
                            params.m_restore.m_have_Settings = IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "settings.ini")) Or _
                                                               IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "EmailTemplates.ini")) Or _
                                                               IO.Directory.Exists(IO.Path.Combine(params.m_restore.m_folder, "Language"))

                            params.m_restore.m_have_IncomingMethods = IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "IncomingMethods_conf.dat"))
                            params.m_restore.m_have_OutgoingMethods = IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "OutgoingMethods_conf.dat"))
                            params.m_restore.m_have_Mail2FaxRules = IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "Mail2Fax_conf.dat"))

                            ' If nothing is recognised there is nothing to restore, so the message
                            ' is shown and -1 keeps the wizard here. If anything is found, bResult
                            ' stays False and the sheet goes on to page 6 in order.
                            If params.m_restore.m_have_License = False And _
                               params.m_restore.m_have_Settings = False And _
                               params.m_restore.m_have_IncomingMethods = False And _
                               params.m_restore.m_have_OutgoingMethods = False And _
                               params.m_restore.m_have_Mail2FaxRules = False Then
                                MsgBox(strL_Page_RestorePath_Msg_Text_BackupNotDetected, MsgBoxStyle.Exclamation, strL_Page_RestorePath_Msg_Caption_BackupNotDetected)
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                                bResult = True
                            End If

                        End If
                End Select

            Case WM_COMMAND
                ' Browse works as on page 3, writing the picked folder into box 1041.
                If LOWORD(wParam) = 1042 And (HIWORD(wParam) = BN_CLICKED) Then
                    ' BrowseFolder
                    intResultEdit = SendMessage(GetDlgItem(hwndDlg, 1041), WM_GETTEXTLENGTH, 0, IntPtr.Zero)
                    If intResultEdit > 0 Then
                        strTMP = StrDup(intResultEdit + 1, ChrW(0))
                        SendMessage_String(GetDlgItem(hwndDlg, 1041), WM_GETTEXT, intResultEdit + 1, strTMP)
                        strTMP = Trim(Left(strTMP, intResultEdit))
                    End If
                    If sys_WinVista = True Then
                        Using dlg As New ISelectFolderDialog()
                            If Len(strTMP) > 0 Then
                                If IO.Directory.Exists(strTMP) Then
                                    dlg.InitialFolder = strTMP
                                End If
                            End If
                            If dlg.ShowDialog(GetParent(hwndDlg)) = System.Windows.Forms.DialogResult.OK Then
                                SendMessage_String(GetDlgItem(hwndDlg, 1041), WM_SETTEXT, 0, (dlg.Folder))
                            End If
                        End Using
                    Else
                        strTMP = m_BrowseForFolder.GetBrowseForFolder(GetParent(hwndDlg), strTMP, strL_Page_RestorePath_dlg_SelectFolder)
                        If strTMP <> "" Then
                            SendMessage_String(GetDlgItem(hwndDlg, 1041), WM_SETTEXT, 0, strTMP)
                        End If
                    End If

                End If
        End Select

        Return bResult

    End Function
#End Region

#Region "Restore"

    ''' <summary>
    ''' Offers a checkbox for each item found on page 5. On Next it starts the restore from a timer,
    ''' the same way page 3 starts the backup.
    ''' </summary>
    Private Function IntPage6DlgProc(ByVal hwndDlg As System.IntPtr, ByVal uMsg As Integer, ByVal wParam As System.IntPtr, ByVal lParam As System.IntPtr) As Boolean

        Static ptr_Font_Label As IntPtr
        Dim bResult As Boolean = False

        Select Case uMsg

            Case WM_INITDIALOG
                If sys_WinVista = True Then
                    Dim myFont As New System.Drawing.Font("Segoe UI", 9)
                    ptr_Font_Label = myFont.ToHfont()
                    SendMessage(GetDlgItem(hwndDlg, 1070), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1071), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1072), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1073), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1074), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1075), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1077), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1078), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                End If
                ' Initial checks are license off and everything else on; PSN_SETACTIVE then
                ' adjusts them to what the chosen folder holds.
                SendMessage(GetDlgItem(hwndDlg, 1071), BM_SETCHECK, 0, IntPtr.Zero)
                SendMessage(GetDlgItem(hwndDlg, 1072), BM_SETCHECK, 1, IntPtr.Zero)
                SendMessage(GetDlgItem(hwndDlg, 1073), BM_SETCHECK, 1, IntPtr.Zero)
                SendMessage(GetDlgItem(hwndDlg, 1074), BM_SETCHECK, 1, IntPtr.Zero)
                SendMessage(GetDlgItem(hwndDlg, 1075), BM_SETCHECK, 1, IntPtr.Zero)
                SendMessage_String(GetDlgItem(hwndDlg, 1070), WM_SETTEXT, 0, strL_Page_RestoreOptions_Text_Main)
                SendMessage_String(GetDlgItem(hwndDlg, 1071), WM_SETTEXT, 0, strL_Page_RestoreOptions_Option_LicenseKey)
                SendMessage_String(GetDlgItem(hwndDlg, 1072), WM_SETTEXT, 0, strL_Page_RestoreOptions_Option_Settings)
                SendMessage_String(GetDlgItem(hwndDlg, 1073), WM_SETTEXT, 0, strL_Page_RestoreOptions_Option_IncomingMethods)
                SendMessage_String(GetDlgItem(hwndDlg, 1074), WM_SETTEXT, 0, strL_Page_RestoreOptions_Option_OutgoingMethods)
                SendMessage_String(GetDlgItem(hwndDlg, 1075), WM_SETTEXT, 0, strL_Page_RestoreOptions_Option_Mail2FaxRules)
                SendMessage_String(GetDlgItem(hwndDlg, 1077), WM_SETTEXT, 0, strL_Page_RestoreOptions_Text_RestoreProgress)

            Case WM_DESTROY
                If sys_WinVista = True Then DeleteObject(ptr_Font_Label)

            Case WM_NOTIFY
                Dim hdr As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)
                Select Case hdr.code
                    Case PSN_SETACTIVE
                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, PSWIZB_BACK Or PSWIZB_NEXT)
                        ' Runs on every activation because the user can go back to page 5 and pick
                        ' another folder. Each box is enabled only if page 5 found its item, and a
                        ' missing item is also unchecked so it cannot be restored.
                        If params.m_restore.m_have_License = True Then
                            EnableWindow(GetDlgItem(hwndDlg, 1071), True)
                        Else
                            EnableWindow(GetDlgItem(hwndDlg, 1071), False)
                        End If
                        ' The license box is cleared on every activation, whether or not a license
                        ' is available, so restoring it is always a deliberate choice made on this
                        ' visit. The other boxes keep their state when their item is available.
                        SendMessage(GetDlgItem(hwndDlg, 1071), BM_SETCHECK, 0, IntPtr.Zero)
                        If params.m_restore.m_have_Settings = True Then
                            EnableWindow(GetDlgItem(hwndDlg, 1072), True)
                        Else
                            EnableWindow(GetDlgItem(hwndDlg, 1072), False)
                            SendMessage(GetDlgItem(hwndDlg, 1072), BM_SETCHECK, 0, IntPtr.Zero)
                        End If
                        If params.m_restore.m_have_IncomingMethods = True Then
                            EnableWindow(GetDlgItem(hwndDlg, 1073), True)
                        Else
                            EnableWindow(GetDlgItem(hwndDlg, 1073), False)
                            SendMessage(GetDlgItem(hwndDlg, 1073), BM_SETCHECK, 0, IntPtr.Zero)
                        End If
                        If params.m_restore.m_have_OutgoingMethods = True Then
                            EnableWindow(GetDlgItem(hwndDlg, 1074), True)
                        Else
                            EnableWindow(GetDlgItem(hwndDlg, 1074), False)
                            SendMessage(GetDlgItem(hwndDlg, 1074), BM_SETCHECK, 0, IntPtr.Zero)
                        End If
                        If params.m_restore.m_have_Mail2FaxRules = True Then
                            EnableWindow(GetDlgItem(hwndDlg, 1075), True)
                        Else
                            EnableWindow(GetDlgItem(hwndDlg, 1075), False)
                            SendMessage(GetDlgItem(hwndDlg, 1075), BM_SETCHECK, 0, IntPtr.Zero)
                        End If
                    Case PSN_WIZNEXT
                        ' Label 1070 plays the role Browse plays on page 3: it is disabled when
                        ' the restore starts. The Next pressed by Action_Restore therefore skips
                        ' this block, and the sheet moves to page 7.
                        If IsWindowEnabled(GetDlgItem(hwndDlg, 1070)) = True Then
                            ' PSN_SETACTIVE unchecks disabled boxes, so only items that exist in
                            ' the backup can end up True here.
                            params.m_restore.m_restore_License = (SendMessage(GetDlgItem(hwndDlg, 1071), BM_GETCHECK, 0, IntPtr.Zero) And BST_CHECKED) <> 0
                            params.m_restore.m_restore_Settings = (SendMessage(GetDlgItem(hwndDlg, 1072), BM_GETCHECK, 0, IntPtr.Zero) And BST_CHECKED) <> 0
                            params.m_restore.m_restore_IncomingMethods = (SendMessage(GetDlgItem(hwndDlg, 1073), BM_GETCHECK, 0, IntPtr.Zero) And BST_CHECKED) <> 0
                            params.m_restore.m_restore_OutgoingMethods = (SendMessage(GetDlgItem(hwndDlg, 1074), BM_GETCHECK, 0, IntPtr.Zero) And BST_CHECKED) <> 0
                            params.m_restore.m_restore_Mail2FaxRules = (SendMessage(GetDlgItem(hwndDlg, 1075), BM_GETCHECK, 0, IntPtr.Zero) And BST_CHECKED) <> 0
                            If params.m_restore.m_restore_License = False And _
                               params.m_restore.m_restore_Settings = False And _
                               params.m_restore.m_restore_IncomingMethods = False And _
                               params.m_restore.m_restore_OutgoingMethods = False And _
                               params.m_restore.m_restore_Mail2FaxRules = False Then
                                MsgBox(strL_Page_RestoreOptions_Msg_Text_SelectItem, MsgBoxStyle.Exclamation, strL_Page_RestoreOptions_Msg_Caption_SelectItem)
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                                bResult = True
                            Else
                                ' Locks the page as page 3 does: controls off, no wizard buttons,
                                ' Cancel hidden on Vista or disabled before. Returning -1 then
                                ' holds the page until the timer-driven restore presses Next.
                                EnableWindow(GetDlgItem(hwndDlg, 1070), False)
                                EnableWindow(GetDlgItem(hwndDlg, 1071), False)
                                EnableWindow(GetDlgItem(hwndDlg, 1072), False)
                                EnableWindow(GetDlgItem(hwndDlg, 1073), False)
                                EnableWindow(GetDlgItem(hwndDlg, 1074), False)
                                EnableWindow(GetDlgItem(hwndDlg, 1075), False)
                                SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, 0)
                                If sys_WinVista = True Then SendMessage(GetParent(hwndDlg), PSM_SHOWWIZBUTTONS, 0, PSWIZB_CANCEL) Else EnableWindow(GetDlgItem(GetParent(hwndDlg), IDCANCEL), False)
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                                bResult = True
                                ' A new timer for each run, hooked to TimerRestore_Tick through
                                ' the WithEvents field, carrying the page handle in Tag.
                                TimerRestore = New Timer
                                TimerRestore.Tag = hwndDlg
                                TimerRestore.Enabled = True
                            End If
                        End If
                End Select

        End Select

        Return bResult

    End Function

    ''' <summary>
    ''' Restore completion page. On each activation it shows the source folder and the list of
    ''' restored items from params.m_restore.
    ''' </summary>
    Private Function IntPage7DlgProc(ByVal hwndDlg As System.IntPtr, ByVal uMsg As Integer, ByVal wParam As System.IntPtr, ByVal lParam As System.IntPtr) As Boolean

        Static ptr_Font_LabelBold As IntPtr
        Static ptr_Font_Label As IntPtr
        Dim bResult As Boolean = False
        Dim strTMP As String
        Dim intTMP As Integer
        Dim strPath As String

        Select Case uMsg

            Case WM_INITDIALOG
                If sys_WinVista = False Then
                    Dim myFont As New System.Drawing.Font("Verdana", 12, System.Drawing.FontStyle.Bold)
                    ptr_Font_LabelBold = myFont.ToHfont()
                    SendMessage(GetDlgItem(hwndDlg, 1060), WM_SETFONT, ptr_Font_LabelBold, IntPtr.Zero)
                    SendMessage_String(GetDlgItem(hwndDlg, 1060), WM_SETTEXT, 0, strL_Page_RestoreCompleted_HeaderTitle)
                Else
                    Dim myFont As New System.Drawing.Font("Segoe UI", 9)
                    ptr_Font_Label = myFont.ToHfont()
                    SendMessage(GetDlgItem(hwndDlg, 1061), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1062), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1063), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1064), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1065), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1066), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                End If
                SendMessage_String(GetDlgItem(hwndDlg, 1061), WM_SETTEXT, 0, strL_Page_RestoreCompleted_Text_Main)
                SendMessage_String(GetDlgItem(hwndDlg, 1062), WM_SETTEXT, 0, strL_Page_RestoreCompleted_Text_RestoreFrom)
                SendMessage_String(GetDlgItem(hwndDlg, 1064), WM_SETTEXT, 0, strL_Page_RestoreCompleted_Text_Contents)
                SendMessage_String(GetDlgItem(hwndDlg, 1066), WM_SETTEXT, 0, strL_Page_RestoreCompleted_Text_ToCloseWizardClickFinish)

            Case WM_DESTROY
                If sys_WinVista = False Then
                    DeleteObject(ptr_Font_LabelBold)
                Else
                    DeleteObject(ptr_Font_Label)
                End If

            Case WM_NOTIFY
                Dim hdr As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)
                Select Case hdr.code
                    Case PSN_SETACTIVE
                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, PSWIZB_FINISH)
                        ' Same shortening as page 4: a limit of 55 on Vista and 35 before, keeping
                        ' 3 leading characters, "... " and limit - 4 trailing ones. Example: on
                        ' Vista a 70-character folder shows as 3 + 4 + 51 = 58 characters.
                        intTMP = IIf(sys_WinVista = True, 55, 35)
                        If Len(params.m_restore.m_folder) > intTMP Then
                            strPath = Left(params.m_restore.m_folder, 3) & "... " & Right(params.m_restore.m_folder, intTMP - 4)
                            SendMessage_String(GetDlgItem(hwndDlg, 1063), WM_SETTEXT, 0, strPath)
                        Else
                            SendMessage_String(GetDlgItem(hwndDlg, 1063), WM_SETTEXT, 0, params.m_restore.m_folder)
                        End If
                        strTMP = ""
                        ' Unlike page 4 there is no "all" case; the list holds exactly the items
                        ' whose m_restore_ flag is True.
                        If params.m_restore.m_restore_License = True Then
                            strTMP = AddUsingDelimiter(strL_Page_RestoreCompleted_Contents_LicenseKey, strTMP, vbCrLf)
                        End If
                        If params.m_restore.m_restore_Settings = True Then
                            strTMP = AddUsingDelimiter(strL_Page_RestoreCompleted_Contents_Settings, strTMP, vbCrLf)
                        End If
                        If params.m_restore.m_restore_IncomingMethods = True Then
                            strTMP = AddUsingDelimiter(strL_Page_RestoreCompleted_Contents_IncomingMethods, strTMP, vbCrLf)
                        End If
                        If params.m_restore.m_restore_OutgoingMethods = True Then
                            strTMP = AddUsingDelimiter(strL_Page_RestoreCompleted_Contents_OutgoingMethods, strTMP, vbCrLf)
                        End If
                        If params.m_restore.m_restore_Mail2FaxRules = True Then
                            strTMP = AddUsingDelimiter(strL_Page_RestoreCompleted_Contents_Mail2FaxRules, strTMP, vbCrLf)
                        End If
                        SendMessage_String(GetDlgItem(hwndDlg, 1065), WM_SETTEXT, 0, strTMP)
                End Select
        End Select

        Return bResult

    End Function
#End Region

#Region "Cannot Continue"

    ''' <summary>
    ''' Dead-end page reached from the Welcome page when path_App is empty; it offers only Back and
    ''' Finish.
    ''' </summary>
    Private Function IntPage8DlgProc(ByVal hwndDlg As System.IntPtr, ByVal uMsg As Integer, ByVal wParam As System.IntPtr, ByVal lParam As System.IntPtr) As Boolean

        Static ptr_Font_LabelBold As IntPtr
        Static ptr_Font_Label As IntPtr
        Dim bResult As Boolean = False

        Select Case uMsg

            Case WM_INITDIALOG
                If sys_WinVista = False Then
                    Dim myFont As New System.Drawing.Font("Verdana", 12, System.Drawing.FontStyle.Bold)
                    ptr_Font_LabelBold = myFont.ToHfont()
                    SendMessage(GetDlgItem(hwndDlg, 1080), WM_SETFONT, ptr_Font_LabelBold, IntPtr.Zero)
                    SendMessage_String(GetDlgItem(hwndDlg, 1080), WM_SETTEXT, 0, strL_Page_CannotContinue_HeaderTitle)
                Else
                    Dim myFont As New System.Drawing.Font("Segoe UI", 9)
                    ptr_Font_Label = myFont.ToHfont()
                    SendMessage(GetDlgItem(hwndDlg, 1081), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1082), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                    SendMessage(GetDlgItem(hwndDlg, 1083), WM_SETFONT, ptr_Font_Label, IntPtr.Zero)
                End If

            Case WM_DESTROY
                If sys_WinVista = False Then
                    DeleteObject(ptr_Font_LabelBold)
                Else
                    DeleteObject(ptr_Font_Label)
                End If

            Case WM_NOTIFY
                Dim hdr As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)
                Select Case hdr.code
                    Case PSN_SETACTIVE
                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, PSWIZB_BACK Or PSWIZB_FINISH)
                        ' With no installation, the standard text is shown and label 1082 is
                        ' passed Nothing. The Else branch instead builds a fixed English sentence
                        ' around app_Version, which ApplyLanguageSettings does not translate.
                        If Len(path_App) = 0 Then
                            SendMessage_String(GetDlgItem(hwndDlg, 1081), WM_SETTEXT, 0, strL_Page_CannotContinue_Text_Main)
                            SendMessage_String(GetDlgItem(hwndDlg, 1082), WM_SETTEXT, 0, Nothing)
                        Else
                            SendMessage_String(GetDlgItem(hwndDlg, 1081), WM_SETTEXT, 0, "SolmeNex T.38 Modem version " & app_Version & " has been detected. The minimum supported version is 9.1.1")
                        End If
                        SendMessage_String(GetDlgItem(hwndDlg, 1083), WM_SETTEXT, 0, strL_Page_CannotContinue_Text_ToCloseWizardClickFinish)
                    Case PSN_WIZBACK
                        ' Back goes to template 201 (101 before Vista), page 0, the only page that
                        ' leads here.
                        If sys_WinVista = True Then SetWindowLong(hwndDlg, DWL_MSGRESULT, 201) Else SetWindowLong(hwndDlg, DWL_MSGRESULT, 101)
                        bResult = True
                End Select
        End Select

        Return bResult

    End Function

#End Region

#Region "Wizard"

    ''' <summary>
    ''' The sheet callback handed to native code, kept referenced while the sheet exists.
    ''' </summary>
    Private PropSheetCallback As PropSheetProc

    ''' <summary>
    ''' Builds the nine pages and runs the wizard; PropertySheet returns when it closes. Page N runs
    ''' IntPageNDlgProc from template 201 + N on Vista and later, 101 + N before. Pages without a
    ''' subtitle (Welcome, the completion pages, Cannot Continue) hide the header before Vista,
    ''' where their procedures show the title themselves.
    ''' </summary>
    Public Sub CreateMyWizard()
        ' Each page procedure is stored in its field before any native structure points to it.
        ' procs() then lists the same delegates in page order so the loop can index them by page
        ' number.
        DlgProc0 = AddressOf IntPage0DlgProc
        DlgProc1 = AddressOf IntPage1DlgProc
        DlgProc2 = AddressOf IntPage2DlgProc
        DlgProc3 = AddressOf IntPage3DlgProc
        DlgProc4 = AddressOf IntPage4DlgProc
        DlgProc5 = AddressOf IntPage5DlgProc
        DlgProc6 = AddressOf IntPage6DlgProc
        DlgProc7 = AddressOf IntPage7DlgProc
        DlgProc8 = AddressOf IntPage8DlgProc
        Dim procs() As m_CommonDialog.DialogProc = {DlgProc0, DlgProc1, DlgProc2, DlgProc3, DlgProc4, DlgProc5, DlgProc6, DlgProc7, DlgProc8}
        ' titles and subTitles are indexed by page number like procs. IntPtr.Zero in subTitles
        ' marks pages 0, 4, 7 and 8, which have no subtitle.
        Dim titles() As IntPtr = {ptr_Page_Welcome_HeaderTitle, ptr_Page_BackupOrRestore_HeaderTitle, ptr_Page_BackupOptions_HeaderTitle, ptr_Page_BackupPathAndName_HeaderTitle, ptr_Page_BackupCompleted_HeaderTitle, ptr_Page_RestorePath_HeaderTitle, ptr_Page_RestoreOptions_HeaderTitle, ptr_Page_RestoreCompleted_HeaderTitle, ptr_Page_CannotContinue_HeaderTitle}
        Dim subTitles() As IntPtr = {IntPtr.Zero, ptr_Page_BackupOrRestore_HeaderSubTitle, ptr_Page_BackupOptions_HeaderSubTitle, ptr_Page_BackupPathAndName_HeaderSubTitle, IntPtr.Zero, ptr_Page_RestorePath_HeaderSubTitle, ptr_Page_RestoreOptions_HeaderSubTitle, IntPtr.Zero, IntPtr.Zero}
        ' The dialog templates are looked up by ID in this module's instance, so they must be
        ' resources of this module.
        Dim hInstance As IntPtr = Marshal.GetHINSTANCE(GetType(ModuleWizard).Module)

        ' Builds one PROPSHEETPAGE per page from the parallel arrays, in the order the sheet will
        ' show them.
        For intPage As Integer = 0 To 8
            Dim psp As New PROPSHEETPAGE
            ' dwSize, taken from Marshal.SizeOf, tells the native side which structure layout it
            ' is getting.
            psp.dwSize = Marshal.SizeOf(psp)
            psp.hInstance = hInstance
            ' The template is named by a numeric resource ID passed in place of a name pointer.
            ' Page 3 becomes New IntPtr(201 + 3) = 204 on Vista and 104 before; the jump values
            ' returned by the page procedures rely on this numbering.
            psp.Union_pszTemplate_pResource = New IntPtr(CInt(IIf(sys_WinVista = True, 201, 101)) + intPage)
            psp.pfnDlgProc = procs(intPage)
            ' The sheet caption also serves as every page's title, through PSP_USETITLE.
            psp.pszTitle = ptr_Caption
            ' Example: before Vista, page 4 has no subtitle and gets PSP_HIDEHEADER, while page 2
            ' gets both header flags. On Vista every page uses its header title, and only pages
            ' with a subtitle add PSP_USEHEADERSUBTITLE.
            If sys_WinVista = False And subTitles(intPage) = IntPtr.Zero Then
                psp.dwFlags = PSP_USETITLE Or PSP_HIDEHEADER
            Else
                psp.dwFlags = PSP_USETITLE Or PSP_USEHEADERTITLE
                psp.pszHeaderTitle = titles(intPage)
                If subTitles(intPage) <> IntPtr.Zero Then
                    psp.dwFlags = psp.dwFlags Or PSP_USEHEADERSUBTITLE
                    psp.pszHeaderSubTitle = subTitles(intPage)
                End If
            End If
            ' Handles are stored in page order. The sheet uses this order for Back and Next unless
            ' a procedure redirects through DWL_MSGRESULT.
            ahpsp(intPage) = CreatePropertySheetPage(psp)
        Next

        ' Stored in a module field before use so the callback delegate outlives the PropertySheet
        ' call.
        PropSheetCallback = AddressOf PropSheetProcMy
        Dim psh As New PROPSHEETHEADER
        psh.dwSize = Marshal.SizeOf(psh)
        ' PSH_USECALLBACK makes the sheet call PropSheetProcMy. Vista and later get the Aero
        ' wizard style; earlier systems get Wizard97, whose exterior pages fit the PSP_HIDEHEADER
        ' choice above.
        psh.dwFlags = PSH_USECALLBACK Or IIf(sys_WinVista = True, PSH_WIZARD Or PSH_AEROWIZARD, PSH_WIZARD97)
        psh.hInstance = hInstance
        psh.pszCaption = ptr_Caption
        ' Must match the nine handles in ahpsp.
        psh.nPages = 9
        psh.pfnCallback = PropSheetCallback
        ' The page handles are pinned while the sheet reads them.
        Dim hPages As GCHandle = GCHandle.Alloc(ahpsp, GCHandleType.Pinned)
        ' Without the pin, the garbage collector could move the array while the native call still
        ' holds its address.
        psh.Union_ppsp_phpage = hPages.AddrOfPinnedObject()
        ' PropertySheet is modal and returns only when the wizard closes, so every page procedure,
        ' timer tick and action runs inside this call.
        PropertySheet(psh)
        ' The pin is held until PropertySheet returns.
        hPages.Free()
    End Sub

    ''' <summary>
    ''' Adjusts the sheet's dialog template before its window exists, adjusts the window style
    ''' afterwards, and adds one child window.
    ''' </summary>
    Private Function PropSheetProcMy(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal lParam As IntPtr) As Integer
        Dim template As DLGTEMPLATE
        Dim ptr As IntPtr
        Dim pTemp(0) As Short
        Dim dwTemp(0) As Integer
        Select Case uMsg
            ' For PSCB_PRECREATE, lParam points to the sheet's dialog template in memory, which
            ' can be either the plain or the extended form.
            Case PSCB_PRECREATE
                ' Reads the 16-bit word at byte 2 to tell the two forms apart. The offset is the
                ' same on 32- and 64-bit; only the pointer arithmetic differs.
                If IntPtr.Size = 8 Then
                    ptr = New IntPtr(lParam.ToInt64 + 2)
                    Marshal.Copy(ptr, pTemp, 0, 1)
                Else
                    ptr = New IntPtr(lParam.ToInt32 + 2)
                    Marshal.Copy(ptr, pTemp, 0, 1)
                End If
                ' An extended template has 0xFFFF there, which reads as -1 through a Short. Any
                ' other value means a plain DLGTEMPLATE, whose style is its first field and can be
                ' edited through the marshalled structure.
                If pTemp(0) <> -1 Then
                    Dim ptD As IntPtr = lParam
                    template = DirectCast(Marshal.PtrToStructure(ptD, GetType(DLGTEMPLATE)), DLGTEMPLATE)
                    ' Clears bit &H80000 from the style and writes the structure back in place;
                    ' False tells StructureToPtr not to free anything at the target first.
                    template.style = template.style And Not &H80000
                    Marshal.StructureToPtr(template, ptD, False)
                Else
                    ' In the extended form the style is the 32-bit value at byte 12, after the
                    ' version and signature words, the help ID and the extended style. It is
                    ' copied out, the same bit is cleared, and it is copied back to the same
                    ' address.
                    If IntPtr.Size = 8 Then
                        ptr = New IntPtr(lParam.ToInt64 + 12)
                        Marshal.Copy(ptr, dwTemp, 0, 1)
                    Else
                        ptr = New IntPtr(lParam.ToInt32 + 12)
                        Marshal.Copy(ptr, dwTemp, 0, 1)
                    End If
                    dwTemp(0) = dwTemp(0) And Not &H80000
                    If IntPtr.Size = 8 Then
                        Marshal.Copy(dwTemp, 0, New IntPtr(lParam.ToInt64 + 12), 1)
                    Else
                        Marshal.Copy(dwTemp, 0, New IntPtr(lParam.ToInt32 + 12), 1)
                    End If
                End If
            Case PSCB_INITIALIZED
                ' On Vista, the same bit is cleared again in the created window's style.
                If sys_WinVista = True Then
                    SetWindowLong(hwndDlg, GWL_STYLE, GetWindowLong(hwndDlg, GWL_STYLE) And Not &H80000)
                End If
                ' Once the sheet exists, a zero-size child with style &H40000001 and the title
                ' WINDOWTITLE_BACKUP_RESTORE_WIZARD_CHILD is created on it through
                ' CreateTheButton.
                CreateTheButton(hwndDlg, 0, 0, 0, 0, &H40000001, WINDOWTITLE_BACKUP_RESTORE_WIZARD_CHILD)
        End Select
        Return 0
    End Function

    Public Sub AddLog(ByVal str As String)

    End Sub

#End Region

#Region "Backup"

    ''' <summary>
    ''' WithEvents hooks each new Timer assigned here to TimerBackup_Tick; the field always holds
    ''' the current run's timer.
    ''' </summary>
    Private WithEvents TimerBackup As Timer

    Private Sub TimerBackup_Tick(sender As Object, e As EventArgs) Handles TimerBackup.Tick
        ' Disabled first so the timer fires only once. The unload step pumps messages with
        ' DoEvents, and a timer still enabled could tick again inside this handler and start a
        ' second backup.
        TimerBackup.Enabled = False
        ' The unload runs again right before the files and keys are read, not only at startup.
        UnloadSolmeNexComponents()
        Action_Backup(CType(TimerBackup.Tag, IntPtr))
        ' Disposed after the run; the next backup from page 3 creates a fresh timer.
        TimerBackup.Dispose()
    End Sub

    ''' <summary>
    ''' Writes the chosen items from params.m_backup into location\folder. With hwndDlg zero it runs
    ''' without UI: no progress bar is searched, and the button restore and final Next are skipped.
    ''' </summary>
    Public Sub Action_Backup(Optional ByVal hwndDlg As IntPtr = Nothing)

        Dim intIndex As Integer
        Dim hWnd_Progress As IntPtr
        Dim strPath As String
        Dim strVersion As String
        Dim strKey As String

        ' Устанавливает шаг (0-6)

        If hwndDlg <> IntPtr.Zero Then
            ' The progress bar is the first PROGRESS_CLASS child of the page. Its range is the
            ' step count, and each item below adds 1 to the bar's current position.
            hWnd_Progress = FindWindowEx(hwndDlg, IntPtr.Zero, PROGRESS_CLASS, vbNullString)
            ' Example: settings plus incoming methods gives a range of 0-4 (3 + 1), and the bar
            ' reaches 4 after the last increment.
            Call SetProgressRange(hWnd_Progress, 0, GetNumberOfSteps_Backup())
        End If

        ' Устанавливает путь куда будет производиться бэкап

        strPath = IO.Path.Combine(params.m_backup.m_location, params.m_backup.m_folder)

        ' A folder that cannot be created, for an invalid name or missing rights, stops the backup
        ' with its error. The page gets its inputs and buttons back, so another place or name can
        ' be chosen, and the wizard stays on it.
        If Not (IO.Directory.Exists(strPath)) Then
            Try
                IO.Directory.CreateDirectory(strPath)
            Catch ex As Exception
                ' The exception's own message is shown under the invalid-folder caption.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, strL_Page_BackupPathAndName_Msg_Caption_InvalidFolder)
                If hwndDlg <> IntPtr.Zero Then
                    ' Controls 1022-1026 are the location label, box, Browse, name label and name
                    ' box. Re-enabling Browse makes the next Next validate and start again rather
                    ' than pass through.
                    For intIndex = 1022 To 1026
                        EnableWindow(GetDlgItem(hwndDlg, intIndex), True)
                    Next
                    SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, PSWIZB_BACK Or PSWIZB_NEXT)
                    If sys_WinVista = True Then SendMessage(GetParent(hwndDlg), PSM_SHOWWIZBUTTONS, PSWIZB_CANCEL, PSWIZB_CANCEL) Else EnableWindow(GetDlgItem(GetParent(hwndDlg), IDCANCEL), True)
                End If
                ' Nothing has been written yet at this point, so leaving early leaves no partial
                ' backup behind.
                Exit Sub
            End Try
        End If

        ' [*] Backups License folder (License.dll)

        If params.m_backup.m_save_License = True Or params.m_backup.m_save_All = True Then
            ' The license goes into License.ini as four entries: the major version, the
            ' My7_Get_HardwareIDEx value, the registration name held in strVersion, and the key.
            ' It is written only when both key and name are non-blank; page 5 later accepts the
            ' file only if its Version equals the running major version.
            strKey = ""
            strVersion = ""
            strKey = My7_Get_RegistrationInformation_Key(IO.Path.Combine(path_App, "License.dll"), 0)
            strVersion = My7_Get_RegistrationInformation_Name(IO.Path.Combine(path_App, "License.dll"), 0)

            If Len(Trim(strKey)) > 0 AndAlso Len(Trim(strVersion)) > 0 Then
                WritePrivateProfileString("License", "Version", CStr(app_VersionMajor), IO.Path.Combine(strPath, "License.ini"))
                WritePrivateProfileString("License", "SystemID", My7_Get_HardwareIDEx(IO.Path.Combine(path_App, "License.dll"), 2), IO.Path.Combine(strPath, "License.ini"))
                WritePrivateProfileString("License", "RegInfo", strVersion, IO.Path.Combine(strPath, "License.ini"))
                WritePrivateProfileString("License", "Key", strKey, IO.Path.Combine(strPath, "License.ini"))
            End If

            ' The step counts even when License.ini was not written, so the bar still fills its
            ' range when no registration exists.
            If hWnd_Progress <> IntPtr.Zero Then
                intIndex = SendMessage(hWnd_Progress, PBM_GETPOS, 0, IntPtr.Zero) + 1
                SendMessage(hWnd_Progress, PBM_SETPOS, intIndex, IntPtr.Zero)
            End If

        End If

        ' [*] Backups Main Settings file (settings.ini)

        If params.m_backup.m_save_Settings = True Or params.m_backup.m_save_All = True Then

            ' Settings.ini

            If IO.File.Exists(IO.Path.Combine(path_AppData, "settings.ini")) = True Then
                ' Copy errors are swallowed, so an unreadable settings.ini is simply missing from
                ' the backup while the run and the completion page go on. Overwrite True lets a
                ' rerun into an existing folder replace older copies.
                Try
                    IO.File.Copy(IO.Path.Combine(path_AppData, "settings.ini"), IO.Path.Combine(strPath, "settings.ini"), True)
                Catch
                End Try
            End If

            If hWnd_Progress <> IntPtr.Zero Then
                intIndex = SendMessage(hWnd_Progress, PBM_GETPOS, 0, IntPtr.Zero) + 1
                SendMessage(hWnd_Progress, PBM_SETPOS, intIndex, IntPtr.Zero)
            End If

            ' EmailTemplates.ini

            If IO.File.Exists(IO.Path.Combine(path_AppData, "EmailTemplates.ini")) = True Then
                Try
                    IO.File.Copy(IO.Path.Combine(path_AppData, "EmailTemplates.ini"), IO.Path.Combine(strPath, "EmailTemplates.ini"), True)
                Catch
                End Try
            End If

            If hWnd_Progress <> IntPtr.Zero Then
                intIndex = SendMessage(hWnd_Progress, PBM_GETPOS, 0, IntPtr.Zero) + 1
                SendMessage(hWnd_Progress, PBM_SETPOS, intIndex, IntPtr.Zero)
            End If

            ' [*] Backups Language folder

            If IO.Directory.Exists(IO.Path.Combine(path_AppData, "Language")) = True Then
                ' Copies the whole Language folder into the backup folder through the shell copy
                ' helper; page 5 then finds it as a Language subfolder.
                ShellCopyFileFolder(IO.Path.Combine(path_AppData, "Language"), strPath, False, False, True, True, True, True)
            End If

            If hWnd_Progress <> IntPtr.Zero Then
                intIndex = SendMessage(hWnd_Progress, PBM_GETPOS, 0, IntPtr.Zero) + 1
                SendMessage(hWnd_Progress, PBM_SETPOS, intIndex, IntPtr.Zero)
            End If

        End If

        ' [*] Backups Incoming Methods Key (IncomingMethods_conf.dat)

        If params.m_backup.m_save_IncomingMethods = True Or params.m_backup.m_save_All = True Then
            ' Each registry item is saved only if its key exists under HKEY_LOCAL_MACHINE, under
            ' the file name page 5 looks for (IncomingMethods_conf.dat here). The progress step
            ' counts either way.
            If IsRegistryKeyExists(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Modem\IncomingMethods", False, True) = True Then
                RegistrySaveKey(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Modem\IncomingMethods", IO.Path.Combine(strPath, "IncomingMethods_conf.dat"), 0, False, True)
            End If
            If hWnd_Progress <> IntPtr.Zero Then
                intIndex = SendMessage(hWnd_Progress, PBM_GETPOS, 0, IntPtr.Zero) + 1
                SendMessage(hWnd_Progress, PBM_SETPOS, intIndex, IntPtr.Zero)
            End If
        End If

        ' [*] Backups Outgoing Methods Key (OutgoingMethods_conf.dat)

        If params.m_backup.m_save_OutgoingMethods = True Or params.m_backup.m_save_All = True Then
            If IsRegistryKeyExists(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Modem\OutgoingMethods", False, True) = True Then
                RegistrySaveKey(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Modem\OutgoingMethods", IO.Path.Combine(strPath, "OutgoingMethods_conf.dat"), 0, False, True)
            End If
            If hWnd_Progress <> IntPtr.Zero Then
                intIndex = SendMessage(hWnd_Progress, PBM_GETPOS, 0, IntPtr.Zero) + 1
                SendMessage(hWnd_Progress, PBM_SETPOS, intIndex, IntPtr.Zero)
            End If
        End If

        ' [*] Backups Mail to Fax Key (Mail2Fax_conf.dat)

        If params.m_backup.m_save_Mail2FaxRules = True Or params.m_backup.m_save_All = True Then
            ' Same pattern for the mail-to-fax key, saved as Mail2Fax_conf.dat.
            If IsRegistryKeyExists(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Modem\Mail2Fax", False, True) = True Then
                RegistrySaveKey(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Modem\Mail2Fax", IO.Path.Combine(strPath, "Mail2Fax_conf.dat"), 0, False, True)
            End If
            If hWnd_Progress <> IntPtr.Zero Then
                intIndex = SendMessage(hWnd_Progress, PBM_GETPOS, 0, IntPtr.Zero) + 1
                SendMessage(hWnd_Progress, PBM_SETPOS, intIndex, IntPtr.Zero)
            End If
        End If

        If hwndDlg <> IntPtr.Zero Then
            ' Undoes the lock set by the Next handler. Back and Next come back, and Cancel is
            ' shown again on Vista or re-enabled as a control on older systems.
            SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, PSWIZB_BACK Or PSWIZB_NEXT)
            If sys_WinVista = True Then
                SendMessage(GetParent(hwndDlg), PSM_SHOWWIZBUTTONS, PSWIZB_CANCEL, PSWIZB_CANCEL)
            Else
                EnableWindow(GetDlgItem(GetParent(hwndDlg), IDCANCEL), True)
            End If
            ' Pressing Next reaches page 3's PSN_WIZNEXT while Browse is still disabled, so
            ' validation is skipped and the sheet moves to the backup completion page.
            SendMessage(GetParent(hwndDlg), PSM_PRESSBUTTON, PSBTN_NEXT, 0)
        End If

    End Sub

    ''' <summary>
    ''' Counts progress steps exactly as Action_Backup increments them: 1 for the license, 3 for
    ''' settings (settings.ini, EmailTemplates.ini, Language), 1 for each registry item. Example:
    ''' license plus outgoing methods gives 2.
    ''' </summary>
    Private Function GetNumberOfSteps_Backup() As Integer
        Dim intResult As Integer = 0
        If params.m_backup.m_save_All = True Then
            ' 7 = 1 + 3 + 1 + 1 + 1, one step per increment in Action_Backup; adding an item there
            ' means changing both totals here.
            intResult = 7
        Else
            If params.m_backup.m_save_License = True Then
                intResult = intResult + 1
            End If
            If params.m_backup.m_save_Settings = True Then
                intResult = intResult + 3
            End If
            If params.m_backup.m_save_IncomingMethods = True Then
                intResult = intResult + 1
            End If
            If params.m_backup.m_save_OutgoingMethods = True Then
                intResult = intResult + 1
            End If
            If params.m_backup.m_save_Mail2FaxRules = True Then
                intResult = intResult + 1
            End If
        End If
        Return intResult
    End Function

#End Region

#Region "Restore"

    Private WithEvents TimerRestore As Timer

    ''' <summary>
    ''' Same one-shot pattern as TimerBackup_Tick: disable before the message-pumping unload, run,
    ''' then dispose.
    ''' </summary>
    Private Sub TimerRestore_Tick(sender As Object, e As EventArgs) Handles TimerRestore.Tick
        TimerRestore.Enabled = False
        UnloadSolmeNexComponents()
        Action_Restore(CType(TimerRestore.Tag, IntPtr))
        TimerRestore.Dispose()
    End Sub

    ''' <summary>
    ''' Applies the items chosen on page 6 from params.m_restore.m_folder into path_AppData and the
    ''' registry, and always ends with Action_SetAccess. With a page handle it then gives the
    ''' buttons back and presses Next so the sheet reaches page 7.
    ''' </summary>
    Public Sub Action_Restore(Optional ByVal hwndDlg As IntPtr = Nothing)

        Dim hWnd_Progress As IntPtr
        Dim intTemp As Integer
        Dim strTemp2 As String
        Dim strTemp As String
        Dim bolTemp As Boolean
        Dim strLastValue As String
        Dim bolLastValue As Boolean

        ' Устанавливает шаг (0-6)

        If hwndDlg <> IntPtr.Zero Then
            hWnd_Progress = FindWindowEx(hwndDlg, IntPtr.Zero, PROGRESS_CLASS, vbNullString)
            ' The range includes one extra step for Action_SetAccess. Example: settings plus
            ' incoming methods gives 3 + 1 + 1 = 5.
            Call SetProgressRange(hWnd_Progress, 0, GetNumberOfSteps_Restore())
        End If

        ' [*] Restore License Key

        If params.m_restore.m_restore_License = True Then
            ' The license checks from page 5 are repeated on the file itself rather than taken
            ' from m_have_License.
            intTemp = GetPrivateProfileInt("License", "Version", 0, IO.Path.Combine(params.m_restore.m_folder, "License.ini"))
            If intTemp = app_VersionMajor Then
                strTemp2 = ReadIni("License", "Key", "", IO.Path.Combine(params.m_restore.m_folder, "License.ini"))
                strTemp = ReadIni("License", "RegInfo", "", IO.Path.Combine(params.m_restore.m_folder, "License.ini"))
                If Len(Trim(strTemp2)) > 0 AndAlso Len(Trim(strTemp)) > 0 Then
                    ' The three My7_Remove_Key calls and the install through
                    ' My7_Check_KeyAndDecrypt run only after My7_Check_Key accepts the backed-up
                    ' key, so a rejected key leaves the current registration as it was.
                    If My7_Check_Key(IO.Path.Combine(path_App, "License.dll"), strTemp2, strTemp) = True Then
                        My7_Remove_Key(IO.Path.Combine(path_App, "License.dll"), 2)
                        My7_Remove_Key(IO.Path.Combine(path_App, "License.dll"), 3)
                        My7_Remove_Key(IO.Path.Combine(path_App, "License.dll"), 4)
                        Call My7_Check_KeyAndDecrypt(IO.Path.Combine(path_App, "License.dll"), strTemp2, strTemp, True)
                    End If
                End If
            End If
            If hWnd_Progress <> IntPtr.Zero Then
                intTemp = SendMessage(hWnd_Progress, PBM_GETPOS, 0, IntPtr.Zero) + 1
                SendMessage(hWnd_Progress, PBM_SETPOS, intTemp, IntPtr.Zero)
            End If
        End If

        ' [*] Restore Main Settings file (settings.ini)

        If params.m_restore.m_restore_Settings = True Then

            If IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "settings.ini")) = True Then

                ' Options/ptty and General/UseSolmeNexDriver are kept from this machine. They are
                ' read from the current settings.ini before it is replaced and written back
                ' afterwards. If no current settings.ini exists, bolLastValue stays False and the
                ' restored file's values remain.
                strLastValue = ""

                If IO.File.Exists(IO.Path.Combine(path_AppData, "settings.ini")) = True Then
                    bolLastValue = True
                    strLastValue = ReadIni("Options", "ptty", "", IO.Path.Combine(path_AppData, "settings.ini"))
                    ' UseSolmeNexDriver defaults to 1 when the entry is absent, so a missing local
                    ' entry is written back as "1".
                    bolTemp = GetPrivateProfileInt("General", "UseSolmeNexDriver", 1, IO.Path.Combine(path_AppData, "settings.ini")) <> 0
                End If

                ' A settings.ini that IsOldIni_8_3_1 flags as old-format is converted into
                ' path_AppData instead of copied. Either way the current file is replaced before
                ' the preserved entries are written back.
                If IsOldIni_8_3_1(IO.Path.Combine(params.m_restore.m_folder, "settings.ini")) = True Then
                    ConvertSettingsIni_8_3_1_To_9_1_1(IO.Path.Combine(params.m_restore.m_folder, "settings.ini"), IO.Path.Combine(path_AppData, "settings.ini"), False, False)
                Else
                    Try
                        IO.File.Copy(IO.Path.Combine(params.m_restore.m_folder, "settings.ini"), IO.Path.Combine(path_AppData, "settings.ini"), True)
                    Catch
                    End Try
                End If

                ' Worked case: locally ptty is empty and the General driver flag is 0, while the
                ' backup has a ptty value and 1. After the copy, the ptty entry is deleted,
                ' because a Nothing value makes WritePrivateProfileString remove the key, and the
                ' flag is written as "0". Both local values win.
                If bolLastValue = True Then
                    If Len(strLastValue) > 0 Then
                        WritePrivateProfileString("Options", "ptty", strLastValue, IO.Path.Combine(path_AppData, "settings.ini"))
                    Else
                        WritePrivateProfileString("Options", "ptty", Nothing, IO.Path.Combine(path_AppData, "settings.ini"))
                    End If
                    If bolTemp = True Then
                        WritePrivateProfileString("General", "UseSolmeNexDriver", "1", IO.Path.Combine(path_AppData, "settings.ini"))
                    Else
                        WritePrivateProfileString("General", "UseSolmeNexDriver", "0", IO.Path.Combine(path_AppData, "settings.ini"))
                    End If
                End If

            End If

            If hWnd_Progress <> IntPtr.Zero Then
                intTemp = SendMessage(hWnd_Progress, PBM_GETPOS, 0, IntPtr.Zero) + 1
                SendMessage(hWnd_Progress, PBM_SETPOS, intTemp, IntPtr.Zero)
            End If

            ' EmailTemplates.ini takes the same convert-or-copy path as settings.ini, but no
            ' entries are preserved. Its progress step counts even when the backup has no such
            ' file.
            If IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "EmailTemplates.ini")) = True Then
                If IsOldEmailTemplatesIni_8_3_1(IO.Path.Combine(params.m_restore.m_folder, "EmailTemplates.ini")) = True Then
                    ConvertEmailTemplatesIni_8_3_1_To_9_1_1(IO.Path.Combine(params.m_restore.m_folder, "EmailTemplates.ini"), IO.Path.Combine(path_AppData, "EmailTemplates.ini"))
                Else
                    Try
                        IO.File.Copy(IO.Path.Combine(params.m_restore.m_folder, "EmailTemplates.ini"), IO.Path.Combine(path_AppData, "EmailTemplates.ini"), True)
                    Catch
                    End Try
                End If
            End If

            If hWnd_Progress <> IntPtr.Zero Then
                intTemp = SendMessage(hWnd_Progress, PBM_GETPOS, 0, IntPtr.Zero) + 1
                SendMessage(hWnd_Progress, PBM_SETPOS, intTemp, IntPtr.Zero)
            End If

            If IO.Directory.Exists(IO.Path.Combine(params.m_restore.m_folder, "Language")) = True Then
                ' The Language folder is copied only when IsOldLanguageFiles_8_3_1 returns False.
                ' path_AppData is created first if it is missing, so the shell copy has a target.
                If IsOldLanguageFiles_8_3_1(IO.Path.Combine(params.m_restore.m_folder, "Language")) = True Then
                Else
                    If Not (IO.Directory.Exists(path_AppData)) Then
                        Try
                            IO.Directory.CreateDirectory(path_AppData)
                        Catch
                        End Try
                    End If
                    ShellCopyFileFolder(IO.Path.Combine(params.m_restore.m_folder, "Language"), path_AppData, False, False, True, True, True, True)
                End If
            End If

            If hWnd_Progress <> IntPtr.Zero Then
                intTemp = SendMessage(hWnd_Progress, PBM_GETPOS, 0, IntPtr.Zero) + 1
                SendMessage(hWnd_Progress, PBM_SETPOS, intTemp, IntPtr.Zero)
            End If

        End If

        ' [*] Restore Incoming Methods Key

        If params.m_restore.m_restore_IncomingMethods = True Then
            ' Each key is restored only when its .dat file is in the backup, and the matching
            ' conversion routine is called right after. The step counts either way.
            If IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "IncomingMethods_conf.dat")) = True Then
                RegistryRestoreKey(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Modem\IncomingMethods", IO.Path.Combine(params.m_restore.m_folder, "IncomingMethods_conf.dat"), False, True)
                ConvertIncomingMethods_8_3_1_To_9_1_1()
            End If
            If hWnd_Progress <> IntPtr.Zero Then
                intTemp = SendMessage(hWnd_Progress, PBM_GETPOS, 0, IntPtr.Zero) + 1
                SendMessage(hWnd_Progress, PBM_SETPOS, intTemp, IntPtr.Zero)
            End If
        End If

        ' [*] Restore Outgoing Methods Key

        If params.m_restore.m_restore_OutgoingMethods = True Then
            If IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "OutgoingMethods_conf.dat")) = True Then
                RegistryRestoreKey(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Modem\OutgoingMethods", IO.Path.Combine(params.m_restore.m_folder, "OutgoingMethods_conf.dat"), False, True)
                ConvertOutgoingMethods_8_3_1_To_9_1_1()
            End If
            If hWnd_Progress <> IntPtr.Zero Then
                intTemp = SendMessage(hWnd_Progress, PBM_GETPOS, 0, IntPtr.Zero) + 1
                SendMessage(hWnd_Progress, PBM_SETPOS, intTemp, IntPtr.Zero)
            End If
        End If

        ' [*] Restore Mail to Fax Key

        If params.m_restore.m_restore_Mail2FaxRules = True Then
            If IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "Mail2Fax_conf.dat")) = True Then
                RegistryRestoreKey(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Modem\Mail2Fax", IO.Path.Combine(params.m_restore.m_folder, "Mail2Fax_conf.dat"), False, True)
                ConvertMail2FaxRules_8_3_1_To_9_1_1()
            End If
            If hWnd_Progress <> IntPtr.Zero Then
                intTemp = SendMessage(hWnd_Progress, PBM_GETPOS, 0, IntPtr.Zero) + 1
                SendMessage(hWnd_Progress, PBM_SETPOS, intTemp, IntPtr.Zero)
            End If
        End If

        ' Runs even when no registry item was restored, so the access changes always apply after a
        ' restore; it is the extra step counted by GetNumberOfSteps_Restore.
        Action_SetAccess()

        If hWnd_Progress <> IntPtr.Zero Then
            intTemp = SendMessage(hWnd_Progress, PBM_GETPOS, 0, IntPtr.Zero) + 1
            SendMessage(hWnd_Progress, PBM_SETPOS, intTemp, IntPtr.Zero)
        End If

        If hwndDlg <> IntPtr.Zero Then
            SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, PSWIZB_BACK Or PSWIZB_NEXT)
            If sys_WinVista = True Then
                SendMessage(GetParent(hwndDlg), PSM_SHOWWIZBUTTONS, PSWIZB_CANCEL, PSWIZB_CANCEL)
            Else
                EnableWindow(GetDlgItem(GetParent(hwndDlg), IDCANCEL), True)
            End If
            ' As in Action_Backup, the simulated Next passes page 6's handler because label 1070
            ' is disabled, and the sheet lands on page 7.
            SendMessage(GetParent(hwndDlg), PSM_PRESSBUTTON, PSBTN_NEXT, 0)
        End If

    End Sub

    ''' <summary>
    ''' Mirrors Action_Restore's increments: 1 for the license, 3 for settings, 1 per registry item,
    ''' plus 1 that is always added for Action_SetAccess. Page 6's at-least-one check makes the
    ''' minimum 2. Example: everything selected gives 1 + 3 + 1 + 1 + 1 + 1 = 8.
    ''' </summary>
    Private Function GetNumberOfSteps_Restore() As Integer
        Dim intResult As Integer = 0
        If params.m_restore.m_restore_License = True Then
            intResult = intResult + 1
        End If
        If params.m_restore.m_restore_Settings = True Then
            intResult = intResult + 3
        End If
        If params.m_restore.m_restore_IncomingMethods = True Then
            intResult = intResult + 1
        End If
        If params.m_restore.m_restore_OutgoingMethods = True Then
            intResult = intResult + 1
        End If
        If params.m_restore.m_restore_Mail2FaxRules = True Then
            intResult = intResult + 1
        End If
        intResult = intResult + 1
        Return intResult
    End Function

    ''' <summary>
    ''' Grants full access to path_AppData and to the three registry keys under HKEY_LOCAL_MACHINE
    ''' that the wizard backs up and restores.
    ''' </summary>
    Public Sub Action_SetAccess()

        DoFullAccessFileFolder(path_AppData)

        Dim lpSecurityAttributes As SECURITY_ATTRIBUTES
        Dim lpdwDisposition As Integer
        Dim hKey As IntPtr

        ' RegCreateKeyEx opens the key, or creates it if missing, so the access grant below always
        ' has a key to act on. KEY_WOW64_32KEY selects the 32-bit registry view, and adding it to
        ' KEY_ALL_ACCESS works because their bits don't overlap. The handle is closed at once;
        ' only the key's existence matters.
        RegCreateKeyEx(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Modem\IncomingMethods", 0, "", REG_OPTION_NON_VOLATILE, KEY_ALL_ACCESS + KEY_WOW64_32KEY, lpSecurityAttributes, hKey, lpdwDisposition)
        RegCloseKey(hKey)

        ' The key is named as a "MACHINE\..." path string here, not as a handle plus subkey.
        DoFullAccessRegistryEntry("MACHINE\SOFTWARE\SolmeNex\T38Modem\IncomingMethods")

        RegCreateKeyEx(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Modem\OutgoingMethods", 0, "", REG_OPTION_NON_VOLATILE, KEY_ALL_ACCESS + KEY_WOW64_32KEY, lpSecurityAttributes, hKey, lpdwDisposition)
        RegCloseKey(hKey)

        DoFullAccessRegistryEntry("MACHINE\SOFTWARE\SolmeNex\T38Modem\OutgoingMethods")

        RegCreateKeyEx(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Modem\Mail2Fax", 0, "", REG_OPTION_NON_VOLATILE, KEY_ALL_ACCESS + KEY_WOW64_32KEY, lpSecurityAttributes, hKey, lpdwDisposition)
        RegCloseKey(hKey)

        DoFullAccessRegistryEntry("MACHINE\SOFTWARE\SolmeNex\T38Modem\Mail2Fax")

    End Sub

#End Region

#Region "UnloadSolmeNexComponents"

    ''' <summary>
    ''' Closes the application's running windows one at a time, then asks the manager executable in
    ''' path_App to stop.
    ''' </summary>
    Public Sub UnloadSolmeNexComponents()

        Dim hWnd As IntPtr
        Dim dateSave As Date

        While True
            ' FindMyWindow(1) is searched again on each pass, so windows keep being closed until
            ' none is found.
            hWnd = FindMyWindow(1)
            If hWnd = IntPtr.Zero Then
                Exit While
            Else
                ' WM_CANCELMODE first ends any capture or menu mode, then WM_CLOSE asks the window
                ' to close. PostMessage does not wait for either, so the loop below polls.
                PostMessage(hWnd, WM_CANCELMODE, 0, 0)
                PostMessage(hWnd, WM_CLOSE, 0, 0)
            End If
            System.Windows.Forms.Application.DoEvents()
            dateSave = Now()
            ' Pumps messages with DoEvents until the handle is gone. If a window lasts more than
            ' 10 seconds by DateDiff, the Sub returns at once, leaving later windows open and the
            ' manager not asked to stop. Example: a window that closes after 3 seconds lets the
            ' outer loop look for the next one.
            While True
                System.Windows.Forms.Application.DoEvents()
                If Not IsWindow(hWnd) Then Exit While
                If DateDiff("s", dateSave, Now()) > 10 Then Exit Sub
            End While
        End While

        If IO.File.Exists(IO.Path.Combine(path_App, "SolmeNexModemManager.exe")) Then
            ' The path is wrapped in quotes so spaces in path_App don't split it; /stop and
            ' /no_unload are passed as written.
            ShellAndContinueNet("""" & IO.Path.Combine(path_App, "SolmeNexModemManager.exe") & """ /stop /no_unload", AppWinStyle.NormalFocus)
        End If


    End Sub

#End Region

#Region "ApplyLanguageSettings"

    ''' <summary>
    ''' Loads translated texts when a language folder is configured, then builds the unmanaged
    ''' strings the sheet and page headers point to.
    ''' </summary>
    Private Sub ApplyLanguageSettings()

        ' The test is on path_LanguageFolder, while the strings are read from path_Language. When
        ' the folder setting is empty, the English initial values stay.
        If path_LanguageFolder <> "" Then
            ' ReadIni is used for captions, titles and short list items, and ReadIniMultiString
            ' for body texts and messages. Each call repeats the field's English initial value as
            ' its default, so a missing key keeps the English text.
            strL_Caption = ReadIni("Form_Main", "Caption", "SolmeNex T.38 Modem Backup or Restore Wizard", path_Language)
            strL_Page_Welcome_HeaderTitle = ReadIni("Page_Welcome", "HeaderTitle", "Welcome to the SolmeNex T.38 Modem Backup or Restore Wizard", path_Language)
            strL_Page_Welcome_Text_Main = ReadIniMultiString("Page_Welcome", "Text_Main", "This wizard helps you back up or restore SolmeNex T.38 Modem settings and files on your computer.", path_Language)
            strL_Page_Welcome_Text_ToContinueClickNext = ReadIniMultiString("Page_Welcome", "Text_ToContinueClickNext", "To continue, click Next.", path_Language)
            strL_Page_BackupOrRestore_HeaderTitle = ReadIni("Page_BackupOrRestore", "HeaderTitle", "Backup or Restore SolmeNex T.38 Modem", path_Language)
            strL_Page_BackupOrRestore_HeaderSubTitle = ReadIniMultiString("Page_BackupOrRestore", "HeaderSubTitle", "You can back up settings and files, or restore them from a previous backup.", path_Language)
            strL_Page_BackupOrRestore_Text_Main = ReadIniMultiString("Page_BackupOrRestore", "Text_Main", "What do you want to do?", path_Language)
            strL_Page_BackupOrRestore_Option_Backup = ReadIniMultiString("Page_BackupOrRestore", "Option_Backup", "B&ack up SolmeNex T.38 Modem settings and files", path_Language)
            strL_Page_BackupOrRestore_Option_Restore = ReadIniMultiString("Page_BackupOrRestore", "Option_Restore", "&Restore SolmeNex T.38 Modem settings and files", path_Language)
            strL_Page_BackupOptions_HeaderTitle = ReadIni("Page_BackupOptions", "HeaderTitle", "What to Back Up", path_Language)
            strL_Page_BackupOptions_HeaderSubTitle = ReadIniMultiString("Page_BackupOptions", "HeaderSubTitle", "You can specify SolmeNex T.38 Modem items you want to back up", path_Language)
            strL_Page_BackupOptions_Text_Main = ReadIniMultiString("Page_BackupOptions", "Text_Main", "What do you want to back up?", path_Language)
            strL_Page_BackupOptions_Option_All = ReadIniMultiString("Page_BackupOptions", "Option_All", "&All SolmeNex T.38 Modem Settings and files created in program operations", path_Language)
            strL_Page_BackupOptions_Option_All_Text = ReadIniMultiString("Page_BackupOptions", "Option_All_Text", "Includes all settings (SIP, H.323, CAPI 2.0, Fax, E-mail), Incoming and Outgoing Methods (E-mail, Store in a folder, Print), Mail to Fax (Microsoft Fax) rules and License Key.", path_Language)
            strL_Page_BackupOptions_Option_Choose = ReadIniMultiString("Page_BackupOptions", "Option_Choose", "&Let me choose what to back up", path_Language)
            strL_Page_BackupOptions_Option_Choose_LicenseKey = ReadIniMultiString("Page_BackupOptions", "Option_Choose_LicenseKey", "License Key", path_Language)
            strL_Page_BackupOptions_Option_Choose_Settings = ReadIniMultiString("Page_BackupOptions", "Option_Choose_Settings", "Settings (SIP, H.323, CAPI 2.0, Call Routing, Fax, E-mail etc... )", path_Language)
            strL_Page_BackupOptions_Option_Choose_IncomingMethods = ReadIniMultiString("Page_BackupOptions", "Option_Choose_IncomingMethods", "Incoming Methods (Route through e-mail, Store in a folder, Print)", path_Language)
            strL_Page_BackupOptions_Option_Choose_OutgoingMethods = ReadIniMultiString("Page_BackupOptions", "Option_Choose_OutgoingMethods", "Outgoing Methods (E-mail Delivery Receipts, Store in a folder, Print)", path_Language)
            strL_Page_BackupOptions_Option_Choose_Mail2FaxRules = ReadIniMultiString("Page_BackupOptions", "Option_Choose_Mail2FaxRules", "Mail to Fax (Microsoft Fax) Customization Rules", path_Language)
            strL_Page_BackupOptions_Msg_Caption_SelectItem = ReadIni("Page_BackupOptions", "Msg_Caption_SelectItem", "Select item", path_Language)
            strL_Page_BackupOptions_Msg_Text_SelectItem = ReadIniMultiString("Page_BackupOptions", "Msg_Text_SelectItem", "At least one item should be selected.", path_Language)
            strL_Page_BackupPathAndName_HeaderTitle = ReadIni("Page_BackupPathAndName", "HeaderTitle", "Backup Type, Destination, and Name", path_Language)
            strL_Page_BackupPathAndName_HeaderSubTitle = ReadIniMultiString("Page_BackupPathAndName", "HeaderSubTitle", "Your settings and files are stored in the destination you specify", path_Language)
            strL_Page_BackupPathAndName_Text_SelectBackupType = ReadIniMultiString("Page_BackupPathAndName", "Text_SelectBackupType", "&Select the backup type:", path_Language)
            strL_Page_BackupPathAndName_BackupType_Folder = ReadIniMultiString("Page_BackupPathAndName", "BackupType_Folder", "Folder", path_Language)
            strL_Page_BackupPathAndName_Text_ChoosePlace = ReadIniMultiString("Page_BackupPathAndName", "Text_ChoosePlace", "Choose a &place to save your backup:", path_Language)
            strL_Page_BackupPathAndName_ButtonBrowse = ReadIniMultiString("Page_BackupPathAndName", "ButtonBrowse", "Bro&wse...", path_Language)
            strL_Page_BackupPathAndName_Text_TypeFolderName = ReadIniMultiString("Page_BackupPathAndName", "Text_TypeFolderName", "T&ype a folder name for this backup:", path_Language)
            strL_Page_BackupPathAndName_Text_BackupProgress = ReadIniMultiString("Page_BackupPathAndName", "Text_BackupProgress", "Backup progress...", path_Language)
            strL_Page_BackupPathAndName_dlg_SelectFolder = ReadIniMultiString("Page_BackupPathAndName", "dlg_SelectFolder", "Choose a &place to save your backup:", path_Language)
            strL_Page_BackupPathAndName_Msg_Caption_SelectFolder = ReadIni("Page_BackupPathAndName", "Msg_Caption_SelectFolder", "Enter or select folder", path_Language)
            strL_Page_BackupPathAndName_Msg_Text_SelectFolder = ReadIniMultiString("Page_BackupPathAndName", "Msg_Text_SelectFolder", "The specified folder is empty.", path_Language)
            strL_Page_BackupPathAndName_Msg_Caption_InvalidFolder = ReadIni("Page_BackupPathAndName", "Msg_Caption_InvalidFolder", "Invalid folder", path_Language)
            strL_Page_BackupPathAndName_Msg_Text_InvalidFolder = ReadIniMultiString("Page_BackupPathAndName", "Msg_Text_InvalidFolder", "The specified folder is invalid or does not exist.", path_Language)
            strL_Page_BackupPathAndName_Msg_Caption_EnterFolderName = ReadIni("Page_BackupPathAndName", "Msg_Caption_EnterFolderName", "Enter folder name", path_Language)
            strL_Page_BackupPathAndName_Msg_Text_EnterFolderName = ReadIniMultiString("Page_BackupPathAndName", "Msg_Text_EnterFolderName", "The specified folder name is empty.", path_Language)
            strL_Page_BackupPathAndName_Msg_Caption_InvalidFolderName = ReadIni("Page_BackupPathAndName", "Msg_Caption_InvalidFolderName", "Invalid folder name", path_Language)
            strL_Page_BackupPathAndName_Msg_Text_InvalidFolderName = ReadIniMultiString("Page_BackupPathAndName", "Msg_Text_InvalidFolderName", "The folder name you entered is not valid.", path_Language)
            strL_Page_BackupCompleted_HeaderTitle = ReadIni("Page_BackupCompleted", "HeaderTitle", "Completing the SolmeNex T.38 Modem Backup or Restore Wizard", path_Language)
            strL_Page_BackupCompleted_Text_Main = ReadIniMultiString("Page_BackupCompleted", "Text_Main", "SolmeNex T.38 Modem backup has been successfully created. The following settings were used:", path_Language)
            strL_Page_BackupCompleted_Text_Location = ReadIniMultiString("Page_BackupCompleted", "Text_Location", "Location:", path_Language)
            strL_Page_BackupCompleted_Text_Folder = ReadIniMultiString("Page_BackupCompleted", "Text_Folder", "Folder:", path_Language)
            strL_Page_BackupCompleted_Text_Contents = ReadIniMultiString("Page_BackupCompleted", "Text_Contents", "Contents:", path_Language)
            strL_Page_BackupCompleted_Contents_LicenseKey = ReadIni("Page_BackupCompleted", "Contents_LicenseKey", "License Key", path_Language)
            strL_Page_BackupCompleted_Contents_Settings = ReadIni("Page_BackupCompleted", "Contents_Settings", "Settings", path_Language)
            strL_Page_BackupCompleted_Contents_IncomingMethods = ReadIni("Page_BackupCompleted", "Contents_IncomingMethods", "Incoming Methods", path_Language)
            strL_Page_BackupCompleted_Contents_OutgoingMethods = ReadIni("Page_BackupCompleted", "Contents_OutgoingMethods", "Outgoing Methods", path_Language)
            strL_Page_BackupCompleted_Contents_Mail2FaxRules = ReadIni("Page_BackupCompleted", "Contents_Mail2FaxRules", "Mail to Fax Rules", path_Language)
            strL_Page_BackupCompleted_Text_ToSeeBackupFiles = ReadIniMultiString("Page_BackupCompleted", "Text_ToSeeBackupFiles", "To see your backup files, check the box below:", path_Language)
            strL_Page_BackupCompleted_Option_ShowBackupFiles = ReadIniMultiString("Page_BackupCompleted", "Option_ShowBackupFiles", "Show backup files", path_Language)
            strL_Page_BackupCompleted_Text_ToCloseWizardClickFinish = ReadIniMultiString("Page_BackupCompleted", "Text_ToCloseWizardClickFinish", "To close this wizard, click Finish.", path_Language)
            strL_Page_RestorePath_HeaderTitle = ReadIni("Page_RestorePath", "HeaderTitle", "Restore", path_Language)
            strL_Page_RestorePath_HeaderSubTitle = ReadIniMultiString("Page_RestorePath", "HeaderSubTitle", "You should specify the folder where your SolmeNex T.38 Modem backup is stored", path_Language)
            strL_Page_RestorePath_Text_SelectBackupFolder = ReadIniMultiString("Page_RestorePath", "Text_SelectBackupFolder", "&Select a folder where your SolmeNex T.38 Modem settings and data are stored:", path_Language)
            strL_Page_RestorePath_ButtonBrowse = ReadIniMultiString("Page_RestorePath", "ButtonBrowse", "Bro&wse...", path_Language)
            strL_Page_RestorePath_dlg_SelectFolder = ReadIniMultiString("Page_RestorePath", "dlg_SelectFolder", "Choose the folder where backup data is stored:", path_Language)
            strL_Page_RestorePath_Msg_Caption_SelectFolder = ReadIni("Page_RestorePath", "Msg_Caption_SelectFolder", "Enter or select folder", path_Language)
            strL_Page_RestorePath_Msg_Text_SelectFolder = ReadIniMultiString("Page_RestorePath", "Msg_Text_SelectFolder", "The specified folder is empty.", path_Language)
            strL_Page_RestorePath_Msg_Caption_InvalidFolder = ReadIni("Page_RestorePath", "Msg_Caption_InvalidFolder", "Invalid folder", path_Language)
            strL_Page_RestorePath_Msg_Text_InvalidFolder = ReadIniMultiString("Page_RestorePath", "Msg_Text_InvalidFolder", "The specified folder is invalid or does not exist.", path_Language)
            strL_Page_RestorePath_Msg_Caption_BackupNotDetected = ReadIni("Page_RestorePath", "Msg_Caption_BackupNotDetected", "Backup not detected", path_Language)
            strL_Page_RestorePath_Msg_Text_BackupNotDetected = ReadIniMultiString("Page_RestorePath", "Msg_Text_BackupNotDetected", "SolmeNex T.38 Modem backup files not detected in the specified folder.", path_Language)
            strL_Page_RestoreOptions_HeaderTitle = ReadIni("Page_RestoreOptions", "HeaderTitle", "What to Restore", path_Language)
            strL_Page_RestoreOptions_HeaderSubTitle = ReadIniMultiString("Page_RestoreOptions", "HeaderSubTitle", "You can restore any combination of SolmeNex T.38 Modem settings and files.", path_Language)
            strL_Page_RestoreOptions_Text_Main = ReadIniMultiString("Page_RestoreOptions", "Text_Main", "Select the options you want to use:", path_Language)
            strL_Page_RestoreOptions_Option_LicenseKey = ReadIniMultiString("Page_RestoreOptions", "Option_LicenseKey", "Restore &License key", path_Language)
            strL_Page_RestoreOptions_Option_Settings = ReadIniMultiString("Page_RestoreOptions", "Option_Settings", "Restore &Settings (SIP, H.323, CAPI 2.0, Call Routing, Fax, E-mail etc... )", path_Language)
            strL_Page_RestoreOptions_Option_IncomingMethods = ReadIniMultiString("Page_RestoreOptions", "Option_IncomingMethods", "Restore &Incoming Methods (Route through e-mail, Store in a folder, Print)", path_Language)
            strL_Page_RestoreOptions_Option_OutgoingMethods = ReadIniMultiString("Page_RestoreOptions", "Option_OutgoingMethods", "Restore &Outgoing Methods (E-mail Delivery Receipts, Store in a folder, Print)", path_Language)
            strL_Page_RestoreOptions_Option_Mail2FaxRules = ReadIniMultiString("Page_RestoreOptions", "Option_Mail2FaxRules", "Restore &Mail to Fax (Microsoft Fax) Customization Rules", path_Language)
            strL_Page_RestoreOptions_Text_RestoreProgress = ReadIniMultiString("Page_RestoreOptions", "Text_RestoreProgress", "Restore progress...", path_Language)
            strL_Page_RestoreOptions_Msg_Caption_SelectItem = ReadIni("Page_RestoreOptions", "Msg_Caption_SelectItem", "Select item", path_Language)
            strL_Page_RestoreOptions_Msg_Text_SelectItem = ReadIniMultiString("Page_RestoreOptions", "Msg_Text_SelectItem", "At least one item should be selected.", path_Language)
            strL_Page_RestoreCompleted_HeaderTitle = ReadIni("Page_RestoreCompleted", "HeaderTitle", "Completing the SolmeNex T.38 Modem Backup or Restore Wizard", path_Language)
            strL_Page_RestoreCompleted_Text_Main = ReadIniMultiString("Page_RestoreCompleted", "Text_Main", "SolmeNex T.38 Modem has been successfully restored. The following settings were used:", path_Language)
            strL_Page_RestoreCompleted_Text_RestoreFrom = ReadIniMultiString("Page_RestoreCompleted", "Text_RestoreFrom", "Restore from:", path_Language)
            strL_Page_RestoreCompleted_Text_Contents = ReadIniMultiString("Page_RestoreCompleted", "Text_Contents", "Contents:", path_Language)
            strL_Page_RestoreCompleted_Contents_LicenseKey = ReadIni("Page_RestoreCompleted", "Contents_LicenseKey", "License Key", path_Language)
            strL_Page_RestoreCompleted_Contents_Settings = ReadIni("Page_RestoreCompleted", "Contents_Settings", "Settings", path_Language)
            strL_Page_RestoreCompleted_Contents_IncomingMethods = ReadIni("Page_RestoreCompleted", "Contents_IncomingMethods", "Incoming Methods", path_Language)
            strL_Page_RestoreCompleted_Contents_OutgoingMethods = ReadIni("Page_RestoreCompleted", "Contents_OutgoingMethods", "Outgoing Methods", path_Language)
            strL_Page_RestoreCompleted_Contents_Mail2FaxRules = ReadIni("Page_RestoreCompleted", "Contents_Mail2FaxRules", "Mail to Fax Rules", path_Language)
            strL_Page_RestoreCompleted_Text_ToCloseWizardClickFinish = ReadIniMultiString("Page_RestoreCompleted", "Text_ToCloseWizardClickFinish", "To close this wizard, click Finish.", path_Language)
            strL_Page_CannotContinue_HeaderTitle = ReadIni("Page_CannotContinue", "HeaderTitle", "Cannot Continue the SolmeNex T.38 Modem Backup or Restore Wizard", path_Language)
            strL_Page_CannotContinue_Text_Main = ReadIniMultiString("Page_CannotContinue", "Text_Main", "SolmeNex T.38 Modem is not installed or not detected on your computer.", path_Language)
            strL_Page_CannotContinue_Text_ToCloseWizardClickFinish = ReadIniMultiString("Page_CannotContinue", "Text_ToCloseWizardClickFinish", "To close this wizard, click Finish.", path_Language)
        End If

        ' StringToCoTaskMemUni makes unmanaged UTF-16 copies for PROPSHEETPAGE and PROPSHEETHEADER
        ' to point to. They must stay allocated while the sheet can show them, so they are built
        ' here, before CreateMyWizard. Only the caption, titles and subtitles need pointers; page
        ' texts go through SendMessage_String.
        ptr_Caption = Marshal.StringToCoTaskMemUni(strL_Caption)
        ptr_Page_Welcome_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_Welcome_HeaderTitle)
        ptr_Page_BackupOrRestore_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_BackupOrRestore_HeaderTitle)
        ptr_Page_BackupOrRestore_HeaderSubTitle = Marshal.StringToCoTaskMemUni(strL_Page_BackupOrRestore_HeaderSubTitle)
        ptr_Page_BackupOptions_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_BackupOptions_HeaderTitle)
        ptr_Page_BackupOptions_HeaderSubTitle = Marshal.StringToCoTaskMemUni(strL_Page_BackupOptions_HeaderSubTitle)
        ptr_Page_BackupPathAndName_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_BackupPathAndName_HeaderTitle)
        ptr_Page_BackupPathAndName_HeaderSubTitle = Marshal.StringToCoTaskMemUni(strL_Page_BackupPathAndName_HeaderSubTitle)
        ptr_Page_BackupCompleted_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_BackupCompleted_HeaderTitle)
        ptr_Page_RestorePath_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_RestorePath_HeaderTitle)
        ptr_Page_RestorePath_HeaderSubTitle = Marshal.StringToCoTaskMemUni(strL_Page_RestorePath_HeaderSubTitle)
        ptr_Page_RestoreOptions_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_RestoreOptions_HeaderTitle)
        ptr_Page_RestoreOptions_HeaderSubTitle = Marshal.StringToCoTaskMemUni(strL_Page_RestoreOptions_HeaderSubTitle)
        ptr_Page_RestoreCompleted_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_RestoreCompleted_HeaderTitle)
        ptr_Page_CannotContinue_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_CannotContinue_HeaderTitle)

    End Sub

#End Region

End Module
