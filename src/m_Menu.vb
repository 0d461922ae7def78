' Declares the user32 menu functions, window-message and menu-flag constants, and the structures
' used for owner-drawn menus, plus three helpers built on them. SetRadioMenuChecksCustom resolves
' a menu or one of its submenus and moves the radio check within a range of items.
' SetPopMenuBitmapCallback and DeletePopMenuBitmapCallback address an item by its zero-based
' position. The first sets the item's bitmap to HBMMENU_CALLBACK, so the window receives
' WM_MEASUREITEM and WM_DRAWITEM for it; the second clears that bitmap. When App_ThemesEnabled is
' False, the set helper also reads the item's state and rewrites a grayed item as disabled only.
Imports System.Runtime.InteropServices

Module m_Menu

	' Menu API

	Public Declare Unicode Function AppendMenu Lib "user32" Alias "AppendMenuW" (ByVal hMenu As System.IntPtr, ByVal wFlags As Integer, ByVal wIDNewItem As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> Optional ByRef lpNewItem As String = Nothing) As Integer
	''' <summary>
	''' An overload that takes the item ID as an IntPtr. It lets a submenu handle from
	''' CreatePopupMenu be passed as the ID when MF_POPUP is set.
	''' </summary>
	Public Declare Unicode Function AppendMenu Lib "user32" Alias "AppendMenuW" (ByVal hMenu As System.IntPtr, ByVal wFlags As Integer, ByVal wIDNewItem As System.IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> Optional ByRef lpNewItem As String = Nothing) As Integer
	Public Declare Function CheckMenuRadioItem Lib "user32" (ByVal hMenu As System.IntPtr, ByVal idFirst As UInt32, ByVal idLast As UInt32, ByVal idCheck As UInt32, ByVal uFlags As UInt32) As Boolean
	Public Declare Function CreatePopupMenu Lib "user32" () As System.IntPtr
	Public Declare Function DeleteMenu Lib "user32" (ByVal hMenu As System.IntPtr, ByVal uPosition As Integer, ByVal uFlags As Integer) As Boolean
	Public Declare Function DestroyMenu Lib "user32" (ByVal hMenu As System.IntPtr) As Boolean
	Public Declare Function GetMenu Lib "user32" (ByVal hwnd As System.IntPtr) As System.IntPtr
	Public Declare Function GetMenuItemCount Lib "user32" (ByVal hMenu As System.IntPtr) As Integer
	Public Declare Function GetMenuItemID Lib "user32" (ByVal hMenu As System.IntPtr, ByVal nPos As Integer) As System.IntPtr
	''' <summary>
	''' Private, and used only by SetPopMenuBitmapCallback to read an item's current state before it
	''' is rewritten.
	''' </summary>
	Private Declare Unicode Function GetMenuItemInfo Lib "user32" Alias "GetMenuItemInfoW" (ByVal hMenu As System.IntPtr, ByVal uItem As Integer, ByVal fByPosition As Boolean, ByRef lpMenuItemInfo As MENUITEMINFO) As Integer
	Public Declare Unicode Function GetMenuString Lib "user32" Alias "GetMenuStringW" (ByVal hMenu As System.IntPtr, ByVal wIDItem As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString As String, ByVal nMaxCount As Integer, ByVal wFlag As Integer) As Integer
	Public Declare Function GetSubMenu Lib "user32" (ByVal hMenu As System.IntPtr, ByVal nPos As Integer) As System.IntPtr
	Public Declare Function GetSystemMenu Lib "user32" (ByVal hwnd As System.IntPtr, ByVal bRevert As Boolean) As System.IntPtr
	Public Declare Function SetMenuDefaultItem Lib "user32" (ByVal hMenu As System.IntPtr, ByVal uItem As Integer, ByVal fByPos As Integer) As Boolean
	Public Declare Function SetMenuItemBitmaps Lib "user32" (ByVal hMenu As System.IntPtr, ByVal uPosition As Integer, ByVal uFlags As Integer, ByVal hBitmapUnchecked As System.IntPtr, ByVal hBitmapChecked As System.IntPtr) As Integer
	Public Declare Unicode Function SetMenuItemInfo Lib "user32" Alias "SetMenuItemInfoW" (ByVal hMenu As System.IntPtr, ByVal uItem As Integer, ByVal fByPosition As Boolean, ByRef lpMenuItemInfo As MENUITEMINFO) As Integer
	''' <summary>
	''' When TPM_RETURNCMD is among the flags, the return value is the chosen command ID, or 0 if
	''' the menu was dismissed.
	''' </summary>
	Public Declare Function TrackPopupMenu Lib "user32" (ByVal hMenu As System.IntPtr, ByVal uFlags As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nReserved As Integer, ByVal hwnd As System.IntPtr, <[Optional]()> ByRef prcRect As RECT) As Integer

	Public Const WM_MENUSELECT As Integer = 287
	''' <summary>
	''' The SC_ values are system-menu command IDs and are declared as Long, so callers that compare
	''' them with Integer message parameters need a conversion.
	''' </summary>
	Public Const SC_RESTORE As Long = 61728
	Public Const SC_MOVE As Long = 61456
	Public Const SC_SIZE As Long = 61440
	Public Const SC_MINIMIZE As Long = 61472
	Public Const SC_MAXIMIZE As Long = 61488
	Public Const SC_CLOSE As Long = 61536
	Public Const WM_COMMAND As Integer = 273
	Public Const WM_CONTEXTMENU As Integer = 123
	Public Const WM_EXITMENULOOP As Integer = 530
	Public Const WM_INITMENUPOPUP As Integer = 279
	Public Const WM_MEASUREITEM As Integer = 44
	Public Const WM_DRAWITEM As Integer = 43

	Public Const ODT_MENU As Integer = 1
	Private Const MIIM_STATE As Integer = 1
	Private Const MIIM_BITMAP As Integer = &H80
	''' <summary>
	''' MFS_GRAYED (3) contains the MFS_DISABLED bit (2), so masking with both covers an item that
	''' is grayed, disabled, or both.
	''' </summary>
	Private Const MFS_GRAYED As Integer = &H3
	Private Const MFS_DISABLED As Integer = &H2
	Public Const ODS_DISABLED As Integer = &H4

	Public Const MF_BYCOMMAND As Long = &H0
	Public Const MF_BYPOSITION As Long = &H400
	Public Const MF_STRING As Long = &H0
	Public Const MF_GRAYED As Long = &H1
	Public Const MF_DISABLED As Long = &H2
	Public Const MF_POPUP As Long = &H10
	Public Const MF_HILITE As Long = &H80
	Public Const MF_SEPARATOR As Long = &H800
	Public Const MF_SYSMENU As Long = &H2000

	''' <summary>
	''' The value -1 cannot be a Const of type IntPtr, so it is a ReadOnly field instead.
	''' </summary>
	Public ReadOnly HBMMENU_CALLBACK As System.IntPtr = CType(-1, System.IntPtr)

	Public Const TPM_LEFTBUTTON As Integer = &H0
	Public Const TPM_RIGHTBUTTON As Integer = &H2
	Public Const TPM_RETURNCMD As Long = &H100
	Public Const TPM_NONOTIFY As Long = &H80

	''' <summary>
	''' The field order follows the Win32 DRAWITEMSTRUCT, because the structure is read from the
	''' lParam of WM_DRAWITEM.
	''' </summary>
	Public Structure DRAWITEMSTRUCT
		Dim CtlType As Integer
		Dim CtlID As Integer
		Dim itemID As Integer
		Dim itemAction As Integer
		Dim itemState As Integer
		Dim hwndItem As System.IntPtr
		Dim hdc As System.IntPtr
		Dim rcItem As RECT
		Dim itemData As System.IntPtr
	End Structure

	''' <summary>
	''' On WM_MEASUREITEM the handler fills itemWidth and itemHeight and writes the structure back
	''' to lParam.
	''' </summary>
	Public Structure MEASUREITEMSTRUCT
		Dim CtlType As UInteger
		Dim CtlID As UInteger
		Dim itemID As UInteger
		Dim itemWidth As UInteger
		Dim itemHeight As UInteger
		Dim itemData As UIntPtr
	End Structure

	''' <summary>
	''' cbSize must hold Marshal.SizeOf of this structure before any Get or Set call. Only the
	''' fields named in fMask are read or written by the API.
	''' </summary>
	Public Structure MENUITEMINFO
		Dim cbSize As Integer
		Dim fMask As Integer
		Dim fType As Integer
		Dim fState As Integer
		Dim wID As Integer
		Dim hSubMenu As System.IntPtr
		Dim hbmpChecked As System.IntPtr
		Dim hbmpUnchecked As System.IntPtr
		Dim dwItemData As System.IntPtr
		<MarshalAs(UnmanagedType.LPWStr)> Dim dwTypeData As String
		Dim cch As Integer
		Dim hbmpItem As System.IntPtr
	End Structure

	''' <summary>
	''' A subMenuIndex of -1 means the IDs belong to topMenu itself; any other value selects the
	''' popup at that zero-based position.
	''' </summary>
	Public Sub SetRadioMenuChecksCustom(ByVal topMenu As System.IntPtr, ByVal mnuItem As UInteger, ByVal idFirst As UInteger, ByVal idLast As UInteger, Optional ByVal subMenuIndex As Integer = -1, Optional ByVal byCommand As Boolean = True)
		Dim hSubMenu As System.IntPtr
		hSubMenu = topMenu
		If subMenuIndex > -1 Then
			hSubMenu = GetSubMenu(hSubMenu, subMenuIndex)
		End If
		' GetSubMenu returns zero when no popup exists at that position, and in that case nothing
		' is checked.
		If hSubMenu <> IntPtr.Zero Then
			' byCommand True sends MF_BYCOMMAND, so the IDs are command IDs. Otherwise
			' the IDs are positions. IIf returns Object, so the result is converted to UInt32.
			CheckMenuRadioItem(hSubMenu, idFirst, idLast, mnuItem, CType(IIf(byCommand, MF_BYCOMMAND, MF_BYPOSITION), UInt32))
		End If
	End Sub

	Public Sub SetPopMenuBitmapCallback(ByVal hSubMenu As System.IntPtr, ByVal mnuItem As Integer)
		' A local structure starts with every field zeroed, so only the fields set below carry
		' values.
		Dim info As MENUITEMINFO
		' On this branch fMask holds only MIIM_BITMAP, so the item's state is left as it is.
		If App_ThemesEnabled() Then
			info.dwTypeData = Space(256)
			info.cch = 256
			info.cbSize = Marshal.SizeOf(info)
			info.fMask = MIIM_BITMAP
			info.hbmpItem = HBMMENU_CALLBACK
		Else
			info.dwTypeData = Space(256)
			info.cch = 256
			info.cbSize = Marshal.SizeOf(info)
			info.fMask = MIIM_STATE Or MIIM_BITMAP
			' The item is read by position, and MIIM_STATE in the mask makes the API fill fState.
			Call GetMenuItemInfo(hSubMenu, mnuItem, True, info)
			info.hbmpItem = HBMMENU_CALLBACK
			' For example, a grayed item with fState = 3 becomes (3 And Not 3) Or 2 = 2, which is
			' disabled but not grayed. An item with neither bit set keeps its state.
			If (info.fState And (MFS_GRAYED Or MFS_DISABLED)) <> 0 Then
				info.fState = (info.fState And Not (MFS_GRAYED Or MFS_DISABLED)) Or MFS_DISABLED
			End If
		End If
		' On the non-themed branch the mask includes MIIM_STATE, so this call writes the adjusted
		' state together with the callback bitmap.
		Call SetMenuItemInfo(hSubMenu, mnuItem, True, info)
	End Sub

	''' <summary>
	''' Setting hbmpItem to IntPtr.Zero under MIIM_BITMAP removes the callback bitmap, so the item
	''' no longer asks for owner drawing. dwTypeData and cch are ignored because MIIM_STRING is not
	''' in the mask.
	''' </summary>
	Public Sub DeletePopMenuBitmapCallback(ByVal hSubMenu As System.IntPtr, ByVal mnuItem As Integer)
		Dim info As MENUITEMINFO
		info.dwTypeData = Space(256)
		info.cch = 256
		info.cbSize = Marshal.SizeOf(info)
		info.fMask = MIIM_BITMAP
		info.hbmpItem = IntPtr.Zero
		Call SetMenuItemInfo(hSubMenu, mnuItem, True, info)
	End Sub

End Module
