Public Class SubclassHWND
    Inherits NativeWindow

    ' The "ByRef m As Message" is the message from Windows.
    Public Event CallBackWndProc(ByRef m As Message, ByRef Cancel As Boolean)
    Protected Overrides Sub WndProc(ByRef m As Message)
        Dim Cancel As Boolean = False
        ' Handlers may change the message or set Cancel, which skips default processing.
        RaiseEvent CallBackWndProc(m, Cancel)
        If Not Cancel Then
            MyBase.WndProc(m)
        End If


    End Sub

End Class
