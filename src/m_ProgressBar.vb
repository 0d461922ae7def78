''' <summary>
''' Holds the progress-bar window class name and message constants, and one routine that packs a
''' minimum and a maximum into a single PBM_SETRANGE message.
''' </summary>
Module m_ProgressBar

	' Constants
	Public Const PROGRESS_CLASS As String = "msctls_progress32"
	Private Const WM_USER As Integer = &H400S
	Public Const PBM_SETRANGE As Integer = WM_USER + 1

	Public Const PBM_SETPOS As Integer = WM_USER + 2
	Public Const PBM_GETPOS As Integer = WM_USER + 8
	Public Const PBM_SETMARQUEE As Integer = WM_USER + 10
	Public Const PBST_NORMAL As Integer = &H1
	Public Const PBST_ERROR As Integer = &H2
	Public Const PBST_PAUSED As Integer = &H3
	Public Const PBM_SETSTATE As Integer = WM_USER + 16
	Public Const PBM_SETBARCOLOR As Long = WM_USER + 9
	Public Const PBM_SETBKCOLOR As Long = &H2000 + &H1
	Public Const PBS_SMOOTH As Integer = &H1
	Public Const PBS_VERTICAL As Integer = &H4
	Public Const PBS_MARQUEE As Integer = &H8
	' End Constants 

	'Progress Bar routines 
	Public Sub SetProgressRange(ByVal hwndProgress As System.IntPtr, ByVal lMin As Integer, ByVal lMax As Integer)
		' Any error raised while sending the message is ignored.
		On Error Resume Next
		Dim lRange As Integer
		' The minimum goes in the low word and the maximum in the high word. For example, lMin = 0
		' and lMax = 100 give 100 << 16 = 6553600. Values above 65535 are cut to 16 bits.
		lRange = (lMin And &HFFFF) Or ((lMax And &HFFFF) << 16)
		' A zero handle is skipped, so no message is sent.
		If hwndProgress <> System.IntPtr.Zero Then
			Call SendMessage(hwndProgress, PBM_SETRANGE, 0, CType(lRange, System.IntPtr))
		End If
	End Sub

End Module
