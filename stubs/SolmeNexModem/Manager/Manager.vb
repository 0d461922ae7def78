''' <summary>
''' Stand-in for the product's manager, SolmeNexModemManager.exe. The wizard runs it with
''' "/stop /no_unload" before its work; the stand-in has nothing running to stop, so it accepts the
''' command line and exits.
''' </summary>
Module Manager

    Function Main(ByVal args() As String) As Integer
        Return 0
    End Function

End Module
