''' <summary>
''' Stand-in for the product's control panel, SolmeNexModemConfig.exe: a window whose child carries
''' the control-panel marker text that the wizard looks for, and that closes on WM_CLOSE.
''' </summary>
Module Config

    Sub Main()
        Dim panel As New Form With {.Text = "SolmeNex T.38 Modem"}
        panel.Controls.Add(New Label With {.Text = BelraTix.ModuleFindWindow.WINDOWTITLE_SETUP_CHILD, .Dock = DockStyle.Fill})
        Application.Run(panel)
    End Sub

End Module
