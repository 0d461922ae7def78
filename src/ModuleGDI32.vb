' Declares the Win32 GDI, user32 and comctl32 entry points, constants and bitmap structures that
' the rest of the program calls, and adds two helpers that turn an icon into a 16×16, 32-bit
' device-independent bitmap. Both helpers follow the same sequence: take the screen DC, make a
' compatible memory DC, create a DIB section, select it, draw the icon into it, then restore the
' DC and release it. The returned HBITMAP is never deleted here, so the caller owns it and must
' free it with DeleteObject. Option Strict Off lets literal 0 stand for IntPtr arguments and lets
' the Long BI_RGB fill the Int32 field.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Module ModuleGDI32
	Public Const BI_RGB As Long = 0
	Public Const DIB_RGB_COLORS As Integer = 0 ' RGB value used
    Public Declare Function GetDC Lib "user32" (ByVal hwnd As IntPtr) As IntPtr
    Public Declare Function ReleaseDC Lib "user32" (ByVal hwnd As IntPtr, ByVal hdc As IntPtr) As Boolean
    Public Declare Function CreateCompatibleDC Lib "gdi32" (ByVal hdc As IntPtr) As IntPtr
    Declare Unicode Function CreateDC Lib "Gdi32" Alias "CreateDCW" (ByVal pwszDriver As String, ByVal pwszDevice As String, ByVal pszPort As String, ByRef pdm As m_WinSpool.DEVMODE) As IntPtr
    Public Declare Function DeleteDC Lib "gdi32" (ByVal hdc As IntPtr) As Boolean
    Public Declare Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As Int32
    ' Bitblt modes
    Public Const BLACKONWHITE As Integer = 1
    Public Const WHITEONBLACK As Integer = 2
    Public Const COLORONCOLOR As Integer = 3
    Public Const HALFTONE As Integer = 4
    ' ImageList
    Public Const ILC_MASK As Integer = &H1
    Public Const ILC_COLOR As Integer = &H0
    Public Const ILC_COLOR4 As Integer = &H4
    Public Const ILC_COLOR8 As Integer = &H8
    Public Const ILC_COLOR16 As Integer = &H10
    Public Const ILC_COLOR24 As Integer = &H18
    Public Const ILC_COLOR32 As Integer = &H20
    Public Const DI_MASK As Integer = &H1
    Public Const DI_IMAGE As Integer = &H2
    ''' <summary>
    ''' DI_NORMAL is DI_MASK Or DI_IMAGE (1 Or 2 = 3), so DrawIconEx applies the mask and then the
    ''' colour image.
    ''' </summary>
    Public Const DI_NORMAL As Integer = 3
    Public Declare Function SelectObject Lib "gdi32" (ByVal hdc As IntPtr, ByVal hObject As IntPtr) As IntPtr
    Public Declare Function CreateCompatibleBitmap Lib "gdi32" (ByVal hdc As IntPtr, ByVal nWidth As Int32, ByVal nHeight As Int32) As IntPtr
    Public Declare Function CreateDIBSection Lib "gdi32" (ByVal hdc As IntPtr, <MarshalAs(UnmanagedType.Struct)> ByRef pBitmapInfo As BITMAPINFO2, ByVal iUsage As Int32, ByRef ppvBits As IntPtr, ByVal hSection As IntPtr, ByVal dwOffset As Int32) As IntPtr
    Public Declare Function GetPixel Lib "gdi32" (ByVal hdc As IntPtr, ByVal nXPos As Int32, ByVal nYPos As Int32) As Int32
    Public Declare Function SetStretchBltMode Lib "gdi32" (ByVal hdc As IntPtr, ByVal nStretchMode As Int32) As Int32
    Public Const IMAGE_BITMAP As Integer = &H0
    Public Const IMAGE_ICON As Integer = &H1
    Public Declare Function ImageList_Destroy Lib "comctl32.dll" (ByVal hIml As IntPtr) As Boolean
    Declare Function ImageList_Create Lib "comctl32.dll" (ByVal cx As Int32, ByVal cy As Int32, ByVal Flags As Int32, ByVal cInitial As Int32, ByVal cGrow As Int32) As IntPtr
    Declare Function ImageList_ReplaceIcon Lib "comctl32.dll" (ByVal hIml As IntPtr, ByVal i As Int32, ByVal hIcon As IntPtr) As Int32
    Public Declare Function DestroyIcon Lib "user32" (ByVal hIcon As IntPtr) As Boolean
    Public Declare Function DrawIconEx Lib "user32" (ByVal hdc As IntPtr, ByVal xLeft As Int32, ByVal yTop As Int32, ByVal hIcon As IntPtr, ByVal cxWidth As Int32, ByVal cyWidth As Int32, ByVal istepIfAniCur As Int32, ByVal hbrFlickerFreeDraw As IntPtr, ByVal diFlags As Int32) As Int32
    Public Declare Function InvalidateRect Lib "user32" (ByVal hwnd As IntPtr, ByRef lpRect As m_Window.RECT, ByVal bErase As Boolean) As Boolean
    ''' <summary>
    ''' Control-colour messages whose handlers set colours on the passed DC with SetBkColor or
    ''' SetTextColor and return a brush such as one from CreateSolidBrush.
    ''' </summary>
    Public Const WM_CTLCOLOREDIT As Integer = &H133
    Public Const WM_CTLCOLORLISTBOX As Integer = &H134
    Public Const WM_CTLCOLORBTN As Integer = &H135
    Public Const WM_CTLCOLORDLG As Integer = &H136
    Public Const WM_CTLCOLORSTATIC As Integer = &H138
    Public Declare Function SetBkColor Lib "gdi32" (ByVal hdc As IntPtr, ByVal crColor As Int32) As Int32
    Public Declare Function SetBkMode Lib "gdi32" (ByVal hdc As IntPtr, ByVal iBkMode As Int32) As Int32
    Public Const TRANSPARENT As Integer = 1
    Public Declare Function CreateSolidBrush Lib "gdi32" (ByVal crColor As Int32) As IntPtr
    Public Declare Function PatBlt Lib "gdi32" (ByVal hdc As IntPtr, ByVal nXLeft As Int32, ByVal nYLeft As Int32, ByVal nWidth As Int32, ByVal nHeight As Int32, ByVal dwRop As Int32) As Boolean
    Public Declare Function SetBrushOrgEx Lib "gdi32" (ByVal hdc As IntPtr, ByVal nXOrg As Int32, ByVal nYOrg As Int32, ByRef lppt As m_Window.POINTAPI) As Boolean
    Public Declare Function SetTextColor Lib "gdi32" (ByVal hdc As IntPtr, ByVal crColor As Int32) As Int32
    ''' <summary>
    ''' cchString counts UTF-16 characters, not bytes, because the Unicode TextOutW entry point is
    ''' bound.
    ''' </summary>
    Public Declare Unicode Function TextOut Lib "gdi32.dll" Alias "TextOutW" (ByVal hdc As IntPtr, ByVal nXStart As Int32, ByVal nYStart As Int32, ByVal lpString As String, ByVal cchString As Integer) As Boolean
    ''' <summary>
    ''' Raster-operation codes for PatBlt.
    ''' </summary>
    Public Const PATINVERT As Integer = &H5A0049
    Public Const DSTINVERT As Integer = &H550009
    Public Const WHITENESS As Integer = &HFF0062
    Public Structure BITMAPINFOHEADER
        Dim biSize As Int32
        Dim biWidth As Int32
        Dim biHeight As Int32
        Dim biPlanes As Short
        Dim biBitCount As Short
        Dim biCompression As Int32
        Dim biSizeImage As Int32
        Dim biXPelsPerMeter As Int32
        Dim biYPelsPerMeter As Int32
        Dim biClrUsed As Int32
        Dim biClrImportant As Int32
    End Structure
    Public Structure RGBQUAD
        Dim rgbBlue As Byte
        Dim rgbGreen As Byte
        Dim rgbRed As Byte
        Dim rgbReserved As Byte
    End Structure
    ''' <summary>
    ''' Header followed by two colour-table slots; for a 32-bit BI_RGB bitmap the colour table is
    ''' not read, so both slots stay zero.
    ''' </summary>
    Public Structure BITMAPINFO2
        Dim bmiHeader As BITMAPINFOHEADER
        Dim bmiColors0 As RGBQUAD
        Dim bmiColors1 As RGBQUAD
    End Structure
    ''' <summary>
    ''' Renders lngIcon into a new bitmap; the icon is only drawn, not destroyed, so the caller
    ''' keeps ownership of it.
    ''' </summary>
    Function HBITMAP_fromICON(ByVal lngIcon As IntPtr) As IntPtr
        Dim biBits As BITMAPINFO2
        Dim lngDesDC, lngBMP_old, lngDIBSecHdl, dwAddrOfBits As IntPtr
        Dim BMPHDL As IntPtr ' BMP handle
        Dim lngSkinDC As IntPtr
        ' Screen DC, used only as the template for the memory DC and released at the end.
        lngSkinDC = GetDC(0)
        lngDesDC = CreateCompatibleDC(lngSkinDC)
        ' create DIBsection * HBITMAP includes the bitmap
        biBits.bmiHeader.biSize = Marshal.SizeOf(biBits.bmiHeader)
        ' The bitmap is 16×16: a row is 16 × 4 = 64 bytes, and the image is 1024 bytes.
        biBits.bmiHeader.biWidth = 16
        ' A positive height makes the DIB bottom-up, with its first stored row at the bottom of
        ' the image.
        biBits.bmiHeader.biHeight = 16 ' tall
        biBits.bmiHeader.biPlanes = 1
        biBits.bmiHeader.biBitCount = 32 ' 32 bit
        ' With BI_RGB, biSizeImage may stay 0 and GDI derives the size from width, height and bit
        ' count.
        biBits.bmiHeader.biCompression = BI_RGB
        ' No DC is needed because DIB_RGB_COLORS takes no palette from one; hSection 0 has the
        ' system allocate the pixel memory, whose address lands in dwAddrOfBits but is not used
        ' afterwards.
        lngDIBSecHdl = CreateDIBSection(0, biBits, DIB_RGB_COLORS, dwAddrOfBits, 0, &H0)
        BMPHDL = 0
        lngBMP_old = SelectObject(lngDesDC, lngDIBSecHdl)
        ' The icon is drawn at 16×16 whatever its own size, so larger icons are scaled down.
        DrawIconEx(lngDesDC, 0, 0, lngIcon, 16, 16, 0, 0, DI_NORMAL)
        BMPHDL = lngDIBSecHdl
        lngDIBSecHdl = 0
        ' Putting the DC's original bitmap back frees the DIB section from the memory DC before
        ' that DC is deleted, leaving the returned bitmap selectable elsewhere.
        SelectObject(lngDesDC, lngBMP_old)
        DeleteDC(lngDesDC)
        ReleaseDC(0, lngSkinDC)
        HBITMAP_fromICON = BMPHDL
    End Function
    ''' <summary>
    ''' Same rendering as HBITMAP_fromICON, but the icon handle comes from m_Icon.GetStockIcon and
    ''' belongs to this function.
    ''' </summary>
    Function HBITMAP_fromStockIcon(ByVal siid As m_Icon.SHSTOCKICONID) As IntPtr
        Dim biBits As BITMAPINFO2
        Dim lngDesDC, lngBMP_old, lngDIBSecHdl, dwAddrOfBits As IntPtr
        Dim BMPHDL As IntPtr ' BMP handle
        Dim lngSkinDC As IntPtr
        Dim lngIcon As IntPtr
        lngIcon = m_Icon.GetStockIcon(siid, False)
        lngSkinDC = GetDC(0)
        lngDesDC = CreateCompatibleDC(lngSkinDC)
        ' create DIBsection * HBITMAP includes the bitmap
        biBits.bmiHeader.biSize = Marshal.SizeOf(biBits.bmiHeader)
        biBits.bmiHeader.biWidth = 16
        biBits.bmiHeader.biHeight = 16 ' tall
        biBits.bmiHeader.biPlanes = 1
        biBits.bmiHeader.biBitCount = 32 ' 32 bit
        biBits.bmiHeader.biCompression = BI_RGB
        lngDIBSecHdl = CreateDIBSection(0, biBits, DIB_RGB_COLORS, dwAddrOfBits, 0, &H0)
        BMPHDL = 0
        lngBMP_old = SelectObject(lngDesDC, lngDIBSecHdl)
        DrawIconEx(lngDesDC, 0, 0, lngIcon, 16, 16, 0, 0, DI_NORMAL)
        BMPHDL = lngDIBSecHdl
        lngDIBSecHdl = 0
        SelectObject(lngDesDC, lngBMP_old)
        DeleteDC(lngDesDC)
        ReleaseDC(0, lngSkinDC)
        ' Destroyed only after drawing, because the bitmap already holds the icon's pixels and the
        ' handle is not returned.
        DestroyIcon(lngIcon)
        HBITMAP_fromStockIcon = BMPHDL
    End Function
End Module
