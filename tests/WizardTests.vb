''' <summary>
''' The wizard as Main builds it, with no product on the machine.
''' </summary>
Module WizardTests

    Public Sub OpensOnWelcomePageWithCaptionAndTexts()
        ' Each test starts the wizard itself with the product removed, because the runner closes
        ' the wizard after every test.
        Product.Remove()
        StartWizard()
        Same("SolmeNex T.38 Modem Backup or Restore Wizard", WindowText(Sheet), "caption")
        Same("This wizard helps you back up or restore SolmeNex T.38 Modem settings and files on your computer.", ItemText(1002), "welcome text")
        Same("To continue, click Next.", ItemText(1003), "welcome prompt")
    End Sub

    Public Sub WithoutProductNextLeadsToCannotContinueBackReturnsFinishCloses()
        Product.Remove()
        StartWizard()
        ' Without the product, Next must lead to the page that holds item 1081.
        PressAndWaitFor(BTN_NEXT, 1081)
        Same("SolmeNex T.38 Modem is not installed or not detected on your computer.", ItemText(1081), "cannot continue text")
        ' Going Back and then Next again checks that the round trip returns to the same
        ' cannot-continue page.
        PressAndWaitFor(BTN_BACK, 1002)
        PressAndWaitFor(BTN_NEXT, 1081)
        Press(BTN_FINISH)
        Check(WizardEnded(), "PropertySheet did not return after Finish")
    End Sub

End Module
