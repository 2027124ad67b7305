''' <summary>
''' Tests printer assignment on the service and label printing through PrinterManager, reaching past
''' the service's own licence check with an unlocked test protection. Label responses come from
''' Request, which sends a transaction built by NewTransaction to the stub. The print test expects
''' the "Label" printer to drop a new file into the user's Personal\PDF folder. The failure test
''' checks each refusal message in turn: not unlocked, no image, no printer, invalid printer.
''' </summary>
Public Class PrinterManagerTests
    Private Const LABEL_PRINTER As String = "Label"

    <Fact> Public Sub AssignsAndUnassignsAnInstalledPrinter()
        Dim Service As New USPSExpressMailService
        Assert.Contains(LABEL_PRINTER, Service.GetListOfAvailablePrinters())
        Assert.False(Service.IsPrinterAssigned)
        Service.AssignPrinter(LABEL_PRINTER)
        Assert.True(Service.IsPrinterAssigned)
        Assert.True(Service.IsAssignedPrinterValid)
        Assert.Equal(LABEL_PRINTER, Service.GetAssignedPrinterName)
        ' An unknown name is still stored as the assignment, but it then reads as not valid.
        Service.AssignPrinter("No Such Printer")
        Assert.False(Service.IsAssignedPrinterValid)
        Service.UnAssignPrinter()
        Assert.False(Service.IsPrinterAssigned)
        Assert.Equal("", Service.GetAssignedPrinterName)
    End Sub

    <Fact> Public Sub PrintsGifLabelAndReceiptToPdf()
        Dim Transaction As USPSShippingTransaction = NewTransaction(USPSExpressMailService.ImageTypes.GIF)
        Transaction.SeperateReceiptPageRequestedFlag = True
        Dim Response As USPSLabelResponse = Request(Transaction, "Production")
        Dim Output As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "PDF")
        ' Files already in the folder are counted first, so the wait below sees only new output.
        ' The count is 0 when the folder is missing.
        Dim Before As Integer = If(IO.Directory.Exists(Output), IO.Directory.GetFiles(Output).Length, 0)
        Dim Printer As New PrinterManager With {.AssignedPrinter = LABEL_PRINTER}
        Dim Message As String = ""

        Assert.True(Printer._PrintGraphicLabelImage(Response, Message, UnlockedProtection()), Message)
        Dim Waited As Integer = 0
        ' Polls every 250 ms for up to 30000 ms, that is at most 120 sleeps, since the file may
        ' appear after the print call returns.
        Do While Waited < 30000 AndAlso Not (IO.Directory.Exists(Output) AndAlso IO.Directory.GetFiles(Output).Length > Before)
            Threading.Thread.Sleep(250)
            Waited += 250
        Loop
        Assert.True(IO.Directory.GetFiles(Output).Length > Before, "no PDF appeared in " & Output)
    End Sub

    <Fact> Public Sub PrintingFailsWithAMessage()
        Dim Message As String = ""
        Dim Service As New USPSExpressMailService
        ' This goes through the service's own licence check, which the tests never unlock, so that
        ' refusal comes first.
        Assert.False(Service.PrintGraphicLabelImage(New USPSLabelResponse, Message))
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", Message)

        Dim Printer As New PrinterManager With {.AssignedPrinter = LABEL_PRINTER}
        Assert.False(Printer._PrintGraphicLabelImage(Request(NewTransaction(USPSExpressMailService.ImageTypes.PDF), "Production"), Message, UnlockedProtection()))
        Assert.Equal("NO GRAPHIC LABEL IMAGE TO PRINT", Message)

        Dim Label As USPSLabelResponse = Request(NewTransaction(USPSExpressMailService.ImageTypes.GIF), "Production")
        ' The same GIF label is reused, so only the printer setting changes between these two
        ' refusals.
        Printer.AssignedPrinter = ""
        Assert.False(Printer._PrintGraphicLabelImage(Label, Message, UnlockedProtection()))
        Assert.Equal("NO PRINTER HAS BEEN ASSIGNED", Message)
        Printer.AssignedPrinter = "No Such Printer"
        Assert.False(Printer._PrintGraphicLabelImage(Label, Message, UnlockedProtection()))
        Assert.Equal("ASSIGNED PRINTER IS NOT VALID", Message)
    End Sub
End Class
