Imports System.Runtime.InteropServices

''' <summary>
''' Print spooler declarations.
''' </summary>
Module m_WinSpool

    ''' <summary>
    ''' The Unicode DEVMODE that CreateDCW takes. dmSize holds the marshalled size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure DEVMODE
        ''' <summary>
        ''' A fixed 32-character buffer; with Unicode marshalling it takes 64 bytes, as the W
        ''' structure expects.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public dmDeviceName As String
        Public dmSpecVersion As Short
        Public dmDriverVersion As Short
        Public dmSize As Short
        ''' <summary>
        ''' Counts the driver-private bytes that follow the structure; zero means none follow.
        ''' </summary>
        Public dmDriverExtra As Short
        ''' <summary>
        ''' Bit flags saying which of the following fields hold meaningful values. A field set
        ''' without its bit is ignored.
        ''' </summary>
        Public dmFields As Integer
        ''' <summary>
        ''' Orientation through print quality are the printer-specific fields of the native
        ''' structure, laid out one after another.
        ''' </summary>
        Public dmOrientation As Short
        Public dmPaperSize As Short
        Public dmPaperLength As Short
        Public dmPaperWidth As Short
        Public dmScale As Short
        Public dmCopies As Short
        Public dmDefaultSource As Short
        Public dmPrintQuality As Short
        Public dmColor As Short
        Public dmDuplex As Short
        Public dmYResolution As Short
        Public dmTTOption As Short
        Public dmCollate As Short
        ''' <summary>
        ''' A second fixed 32-character buffer, placed after dmCollate to keep the native field
        ''' order.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public dmFormName As String
        Public dmLogPixels As Short
        ''' <summary>
        ''' The display and colour-management fields stay in place so the size and offsets match the
        ''' native structure.
        ''' </summary>
        Public dmBitsPerPel As Integer
        Public dmPelsWidth As Integer
        Public dmPelsHeight As Integer
        Public dmDisplayFlags As Integer
        Public dmDisplayFrequency As Integer
        Public dmICMMethod As Integer
        Public dmICMIntent As Integer
        Public dmMediaType As Integer
        Public dmDitherType As Integer
        Public dmReserved1 As Integer
        Public dmReserved2 As Integer
        Public dmPanningWidth As Integer
        Public dmPanningHeight As Integer
    End Structure

End Module
