'----------------------------------------------------------------------
' A short example of the library: requests one Express Mail label and shows what comes back.
' Arguments, each NAME=VALUE (default in brackets):
'   key=UNLOCK_KEY  user=USPS_USER_ID  timeout=[30]
'   proxy=[127.0.0.1:8089] (the stand-in of stubs/), or none for a direct connection
'   mode=[production] | certify | test1 | test2 (the predefined test requests)
'   image=[GIF] | PDF | None  ounces=[37]  pdf=[label.pdf]  printer=PRINTER_NAME
'   from=["XYZ Corporation|1234 Etailer Dr.|Los Angeles|CA|90052"]  to=["Linda Shopper|100 Main St.|New York|NY|10010"]
'----------------------------------------------------------------------
Module Example
    Sub Main(ByVal args As String())
        ' The table holds every default, and the comparer lets "KEY=" and "key=" set the same
        ' entry; a name that is not listed is simply added and never read.
        Dim Arg As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"key", ""}, {"user", ""}, {"timeout", "30"}, {"proxy", "127.0.0.1:8089"}, {"mode", "production"},
            {"image", "GIF"}, {"ounces", "37"}, {"pdf", "label.pdf"}, {"printer", ""},
            {"from", "XYZ Corporation|1234 Etailer Dr.|Los Angeles|CA|90052"}, {"to", "Linda Shopper|100 Main St.|New York|NY|10010"}}
        For Each Argument As String In args
            ' The name is the text before the first "=" and the value everything after it, so
            ' "pdf=a=b.pdf" stores "a=b.pdf"; an argument with no "=" is stored under its own text
            ' as both name and value.
            Arg(Argument.Split("="c)(0)) = Argument.Substring(Argument.IndexOf("="c) + 1)
        Next

        Dim Service As New USPSExpressMailService With {.USPSUserID = Arg("user"), .ConnectionTimeout = CInt(Arg("timeout"))}
        ' Only the exact lowercase "none" skips the proxy; any other value must be "host:port",
        ' because the port is read from the second part after the colon.
        If Arg("proxy") <> "none" Then
            Service.ProxyEnabled = True
            Service.ProxyAddress = Arg("proxy").Split(":"c)(0)
            Service.ProxyPort = CInt(Arg("proxy").Split(":"c)(1))
        End If
        ' Label requests are still made when this prints False; they then come back with "DLL HAS
        ' NOT BEEN UNLOCKED" as their error message.
        Console.WriteLine("Version " & Service.Version & ", unlocked: " & Service.UnlockComponent(Arg("key")))

        Dim Response As USPSLabelResponse
        If Arg("mode") = "test1" Then
            Response = Service.PreDefinedExpressTestRequest1()
        ElseIf Arg("mode") = "test2" Then
            Response = Service.PreDefinedExpressTestRequest2()
        Else
            ' Enum.Parse ignores case here, so "pdf" selects PDF, but a name that is not in
            ' ImageTypes throws.
            Dim Transaction As New USPSShippingTransaction With {.WeightInOunces = CInt(Arg("ounces")),
                .LabelImageType = CType([Enum].Parse(GetType(USPSExpressMailService.ImageTypes), Arg("image"), True), USPSExpressMailService.ImageTypes)}
            ' Each address needs all five "|"-separated parts, or Fill throws.
            Fill(Transaction.ShipFromAddressInformation, Arg("from"))
            Fill(Transaction.ConsigneeAddressInformation, Arg("to"))
            ' Every mode other than test1, test2 and certify, including a misspelt one, sends a
            ' production label request.
            Response = If(Arg("mode") = "certify", Service.ExpressCertifyLabelRequest(Transaction), Service.ExpressLabelRequest(Transaction))
        End If

        Console.WriteLine("Successful: " & Response.TransactionSuccessful & "  Error: " & Response.TransactionErrorMessage)
        Console.WriteLine("Tracking number: " & Response.TrackingNumber & "  Postage: " & Response.PostageAmount)
        Console.WriteLine("Consignee: " & String.Join(", ", Response.ConsigneeCompany, Response.ConsigneeFirstName & " " & Response.ConsigneeLastName,
                          Response.ConsigneeStreetAddress, Response.ConsigneeCity, Response.ConsigneeState, Response.ConsigneeZip5 & " " & Response.ConsigneeZip4))
        ' The bytes are present only when a PDF label came back, so with image=GIF or None nothing
        ' is written.
        If Not IsNothing(Response.PDFLabelImageResponse.PDFImage) Then
            IO.File.WriteAllBytes(Arg("pdf"), Response.PDFLabelImageResponse.PDFImage)
            Console.WriteLine("PDF label saved to " & Arg("pdf"))
        End If

        Console.WriteLine("Printers: " & String.Join(", ", Service.GetListOfAvailablePrinters()))
        If Arg("printer") <> "" Then
            Dim Message As String = ""
            Service.AssignPrinter(Arg("printer"))
            ' Message is filled in only when printing fails; the printer path prints the GIF
            ' image, so image=PDF gives no printed label.
            Console.WriteLine(If(Service.PrintGraphicLabelImage(Response, Message), "Printed on " & Service.GetAssignedPrinterName, "Not printed: " & Message))
        End If
    End Sub

    ''' <summary>Fills an address from "Name or firm|Street|City|State|ZIP".</summary>
    Private Sub Fill(ByVal Address As _AddressBase, ByVal Text As String)
        ' The name goes into Company, not into a first and last name.
        Dim Parts As String() = Text.Split("|"c)
        Address.Company = Parts(0)
        Address.StreetAddress = Parts(1)
        Address.City = Parts(2)
        Address.State = Parts(3)
        Address.Zip5 = Parts(4)
    End Sub
End Module
