' Declares Win32 property-sheet and wizard constants, the comctl32 entry points
' CreatePropertySheetPageW and PropertySheetW, and managed layouts of the structures they take. A
' caller fills one PROPSHEETPAGE per page and turns each into a page handle with
' CreatePropertySheetPage. It then points the header at those pages and passes the header to
' PropertySheet. Page procedures react to the PSN notification codes and send PSM messages back to
' the sheet window.
Option Explicit On

Imports System.Runtime.InteropServices

Friend Module m_PropertySheet

    '
    ' PROPSHEETPAGE masks
    '
    Public Const PSP_USETITLE As Integer = &H8
    Public Const PSP_HIDEHEADER As Integer = &H800
    Public Const PSP_USEHEADERTITLE As Integer = &H1000
    Public Const PSP_USEHEADERSUBTITLE As Integer = &H2000

    '
    ' PROPSHEETHEADER masks
    '
    Public Const PSH_USEICONID As Integer = &H4
    Public Const PSH_WIZARDHASFINISH As Integer = &H10
    Public Const PSH_WIZARD As Integer = &H20
    Public Const PSH_USECALLBACK As Integer = &H100
    Public Const PSH_AEROWIZARD As Integer = &H4000
    ''' <summary>
    ''' The &amp; suffix types this as Long with value 32768. Or-ing it with the Integer flags
    ''' widens the result to Long, so assigning it to the Integer dwFlags field needs a narrowing
    ''' conversion.
    ''' </summary>
    Public Const PSH_WATERMARK As Long = &H8000&
    Public Const PSH_STRETCHWATERMARK As Integer = &H40000
    Public Const PSH_HEADER As Integer = &H80000
    Public Const PSH_HEADERBITMAP As Integer = &H8000000
    Public Const PSH_WIZARD97 As Integer = &H1000000

    '
    ' Callback function values
    '
    Public Const PSCB_INITIALIZED As Integer = 1
    Public Const PSCB_PRECREATE As Integer = 2

    '
    ' General property sheet notifications (WM_NOTIFY codes)
    '
    Public Const PSN_FIRST As Integer = -200
    ''' <summary>
    ''' These codes arrive as negative numbers in the notification header's code field; for example,
    ''' PSN_WIZNEXT is -200 - 7 = -207.
    ''' </summary>
    Public Const PSN_SETACTIVE As Integer = PSN_FIRST - 0
    Public Const PSN_WIZBACK As Integer = PSN_FIRST - 6
    Public Const PSN_WIZNEXT As Integer = PSN_FIRST - 7
    Public Const PSN_WIZFINISH As Integer = PSN_FIRST - 8

    '
    ' Property sheet messages
    '
    Private Const WM_USER As Integer = &H400
    ''' <summary>
    ''' The base is WM_USER, 0x400, so this message is 1024 + 107 = 1131.
    ''' </summary>
    Public Const PSM_CANCELTOCLOSE As Integer = WM_USER + 107


    '
    ' Wizard-family property sheet messages
    '
    Public Const PSWIZB_BACK As Integer = &H1
    ''' <summary>
    ''' These are bit flags, combined with Or and sent as the lParam of PSM_SETWIZBUTTONS. For
    ''' example, PSWIZB_BACK Or PSWIZB_NEXT = 3 enables both buttons.
    ''' </summary>
    Public Const PSWIZB_NEXT As Integer = &H2
    Public Const PSWIZB_FINISH As Integer = &H4
    Public Const PSWIZB_DISABLEDFINISH As Integer = &H8
    Public Const PSM_SETWIZBUTTONS As Integer = WM_USER + 112

    ''' <summary>
    ''' Button indices passed as the wParam of PSM_PRESSBUTTON.
    ''' </summary>
    Public Const PSBTN_BACK As Integer = 0
    Public Const PSBTN_NEXT As Integer = 1

    Public Const PSM_PRESSBUTTON As Integer = WM_USER + 113
    '
    ' #if (WINVER >= &H0600)
    '
    Public Const PSWIZB_CANCEL As Integer = &H10
    Public Const PSM_ENABLEWIZBUTTONS As Integer = WM_USER + 139   'PSM_ENABLEWIZBUTTONS - only in PSN_WIZbutton
    Public Const PSM_SHOWWIZBUTTONS As Integer = WM_USER + 138

    '
    ' DlgProcResult
    '
    Public Const DWL_MSGRESULT As Integer = 0

    Public Declare Unicode Function CreatePropertySheetPage Lib "comctl32.dll" Alias "CreatePropertySheetPageW" (ByRef lppsp As PROPSHEETPAGE) As IntPtr
    Public Declare Unicode Function PropertySheet Lib "comctl32.dll" Alias "PropertySheetW" (ByRef lppsph As PROPSHEETHEADER) As IntPtr

    ''' <summary>
    ''' Mirrors only the fixed header of a dialog template; the control entries that follow it in
    ''' memory are not modelled here.
    ''' </summary>
    Public Structure DLGTEMPLATE
        Public style As Integer
        Public dwExtendedStyle As Integer
        Public cdit As Short
        Public x As Short
        Public y As Short
        Public cx As Short
        Public cy As Short
    End Structure

    Public Structure DLGTEMPLATEEX
        Public dlgVer As Short
        Public signature As Short
        Public helpID As Integer
        Public exStyle As Integer
        Public style As Integer
        Public cDlgItems As Short
        Public x As Short
        Public y As Short
        Public cx As Short
        Public cy As Short
    End Structure

    ''' <summary>
    ''' The Unicode charset matches the W entry points. dwSize must equal the marshaled size of the
    ''' structure, because comctl32 uses it to tell which layout it was given.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure PROPSHEETHEADER
        Public dwSize As Integer
        Public dwFlags As Integer
        Public hWndParent As IntPtr
        Public hInstance As IntPtr
        ''' <summary>
        ''' Each union is kept as an IntPtr, and dwFlags decides which member it holds. For example,
        ''' PSH_USEICONID makes this a resource identifier rather than an icon handle.
        ''' </summary>
        Public Union_hIcon_pszIcon As IntPtr
        Public pszCaption As IntPtr
        Public nPages As Integer
        Public Union_nStartPage_pStartPage As IntPtr
        Public Union_ppsp_phpage As IntPtr
        ''' <summary>
        ''' This delegate is marshaled as a function pointer. It must stay referenced from managed
        ''' code while the sheet runs, or the garbage collector may free it.
        ''' </summary>
        Public pfnCallback As PropSheetProc
        Public Union_hbmWatermark_pszbmWatermark As IntPtr
        Public hplWatermark As IntPtr
        Public Union_hbmHeader_pszbmHeader As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure PROPSHEETPAGE
        Public dwSize As Integer
        Public dwFlags As Integer
        Public hInstance As IntPtr
        Public Union_pszTemplate_pResource As IntPtr
        Public Union_hIcon_pszIcon As IntPtr
        Public pszTitle As IntPtr
        Public pfnDlgProc As DialogProc
        Public lParam As IntPtr
        Public pfnCallback As PropSheetPageProc
        Public pcRefParent As Integer
        Public pszHeaderTitle As IntPtr
        Public pszHeaderSubTitle As IntPtr
        Public hActCtx As IntPtr
    End Structure

    ''' <summary>
    ''' The signature of the per-page callback that comctl32 calls while it creates and destroys a
    ''' page.
    ''' </summary>
    Public Delegate Function PropSheetPageProc(ByVal hwnd As IntPtr, ByVal uMsg As Integer, ByRef ppsp As PROPSHEETPAGE) As Integer
    Public Delegate Function PropSheetProc(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal lParam As IntPtr) As Integer

End Module
