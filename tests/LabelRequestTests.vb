''' <summary>
''' Sends label requests through the proxy stub in production, certify and test modes and checks the
''' tracking number, postage, corrected consignee address, images, request URL and reply XML of each
''' response. Failures are checked as message text: a bad e-mail address, a licence without a user
''' ID, a reply that carries an Error, and a closed proxy port. The proxy and timeout settings live
''' in shared AddressFormatter fields, so a service set up once also routes LabelRequestHandler
''' calls. The remaining tests cover timeout limits, ZIP splitting, e-mail and address cleaning, and
''' weight and post-date rules.
''' </summary>
Public Class LabelRequestTests

    <Fact> Public Sub ProductionRequestReturnsGifLabelReceiptAndCorrectedAddress()
        Dim Transaction As USPSShippingTransaction = NewTransaction(USPSExpressMailService.ImageTypes.GIF)
        Transaction.SeperateReceiptPageRequestedFlag = True
        Dim Response As USPSLabelResponse = Request(Transaction, "Production")

        Assert.True(Response.TransactionSuccessful, Response.TransactionErrorMessage)
        Assert.Matches("^EO\d{9}US$", Response.TrackingNumber)
        Assert.Equal(21.05D, Response.PostageAmount)
        Assert.Equal({"LINDA", "SHOPPER", "100 MAIN ST.", "NEW YORK", "NY", "10010", "1234"},
                     {Response.ConsigneeFirstName, Response.ConsigneeLastName, Response.ConsigneeStreetAddress,
                      Response.ConsigneeCity, Response.ConsigneeState, Response.ConsigneeZip5, Response.ConsigneeZip4})
        Assert.True(Response.GraphicLabelImageResponse.Image.Width > 0)
        Assert.True(Response.GraphicLabelImageResponse.ReceiptImageReturned)
        Assert.NotNull(Response.GraphicLabelImageResponse.Receipt)
        Assert.StartsWith("https://secure.shippingapis.com/ShippingAPI.dll?API=ExpressMailLabel&XML=<ExpressMailLabelRequest USERID=""TESTUSER"">", Response.RequestXMLDoc)
        Assert.Contains("<EMConfirmationNumber>" & Response.TrackingNumber, Response.ResponseXMLDoc)
        Assert.NotEqual(Response.TrackingNumber, Request(Transaction, "Production").TrackingNumber)
    End Sub

    <Fact> Public Sub CertifyRequestReturnsPdfLabel()
        Dim Transaction As USPSShippingTransaction = NewTransaction(USPSExpressMailService.ImageTypes.PDF)
        Transaction.PostDateLabelDate = New Date(2026, 12, 24)
        Dim Response As USPSLabelResponse = Request(Transaction, "Certify")

        Assert.True(Response.TransactionSuccessful, Response.TransactionErrorMessage)
        Assert.StartsWith("https://secure.shippingapis.com/ShippingAPI.dll?API=ExpressMailLabelCertify&XML=<ExpressMailLabelCertifyRequest", Response.RequestXMLDoc)
        Assert.Contains("<LabelDate>24/12/2026</LabelDate>", Response.RequestXMLDoc)
        Assert.True(Response.PDFLabelImageResponse.PDFImageReturned)
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(Response.PDFLabelImageResponse.PDFImage, 0, 4))
        Assert.False(Response.PDFLabelImageResponse.ReceiptImageReturned)
    End Sub

    <Fact> Public Sub TestModeFlatRateRequestWithoutImage()
        Dim Transaction As USPSShippingTransaction = NewTransaction(USPSExpressMailService.ImageTypes.None)
        Transaction.WeightInOunces = 0
        Transaction.FlatRateFlag = True
        ' The postage comes back as "13.65" also where the culture writes decimals with a comma.
        Dim Culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Dim Response As USPSLabelResponse = Request(Transaction, "Test")
        Threading.Thread.CurrentThread.CurrentCulture = Culture

        Assert.True(Response.TransactionSuccessful, Response.TransactionErrorMessage)
        Assert.StartsWith("http://testing.shippingapis.com/ShippingAPITest.dll?API=ExpressMailLabel&XML=", Response.RequestXMLDoc)
        Assert.Contains("<WeightInOunces />", Response.RequestXMLDoc)
        Assert.Equal(13.65D, Response.PostageAmount)
        Assert.Null(Response.GraphicLabelImageResponse.Image)
        Assert.Null(Response.PDFLabelImageResponse.PDFImage)
    End Sub

    <Fact> Public Sub FailuresComeBackAsTransactionErrorMessage()
        Dim Transaction As USPSShippingTransaction = NewTransaction(USPSExpressMailService.ImageTypes.GIF)
        Transaction.SenderEmailAddress = "sender at example.com"
        Assert.Equal("INVALID SENDER EMAIL ADDRESS", Request(Transaction, "Production").TransactionErrorMessage)

        ServiceOnStub()
        Dim NoUser As USPSLabelResponse = New LabelRequestHandler().ProcessLabelRequest(NewTransaction(USPSExpressMailService.ImageTypes.GIF), New UserLicense, UnlockedProtection(), "Production")
        Assert.Equal("INVALID USPS USER ID IN LICENSE OBJECT", NoUser.TransactionErrorMessage)

        Transaction = NewTransaction(USPSExpressMailService.ImageTypes.GIF)
        Transaction.WeightInOunces = 0
        Dim Refused As USPSLabelResponse = Request(Transaction, "Production")
        Assert.False(Refused.TransactionSuccessful)
        Assert.Equal("Missing value for WeightInOunces.", Refused.TransactionErrorMessage)
        Assert.StartsWith("<?xml version=""1.0""?><Error>", Refused.ResponseXMLDoc)

        Dim ClosedPort As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ClosedPort.Start()
        Dim Port As Integer = CType(ClosedPort.LocalEndpoint, Net.IPEndPoint).Port
        ClosedPort.Stop()
        Dim Service As USPSExpressMailService = ServiceOnStub()
        Service.ProxyPort = Port
        Dim Response As USPSLabelResponse = New LabelRequestHandler().ProcessLabelRequest(NewTransaction(USPSExpressMailService.ImageTypes.GIF), New UserLicense With {.USPSUserID = "TESTUSER"}, UnlockedProtection(), "Production")
        Assert.Equal("UNABLE TO CONNECT TO USPS", Response.TransactionErrorMessage)
        Assert.False(Response.TransactionSuccessful)
    End Sub

    <Fact> Public Sub ConnectionTimeoutKeepsToFiveToHundredSeconds()
        Dim Service As USPSExpressMailService = ServiceOnStub()
        Service.ConnectionTimeout = 4
        Service.ConnectionTimeout = 101
        Assert.Equal(10, Service.ConnectionTimeout)
        Service.ConnectionTimeout = 100
        Assert.Equal(100000, AddressFormatter.ConnectionReceiveTimeoutInMilleseconds)
    End Sub

    <Fact> Public Sub ZipCodesSplitIntoFiveAndFourDigits()
        Dim Address As New _AddressBase With {.Zip5 = "12345-6789"}
        Assert.Equal({"12345", "6789"}, {Address.Zip5, Address.Zip4})
        Address = New _AddressBase With {.Zip5 = "123456789"}
        Assert.Equal({"12345", "6789"}, {Address.Zip5, Address.Zip4})
        Address = New _AddressBase With {.Zip5 = " 1234 ", .Zip4 = "98765-4321"}
        Assert.Equal({"98765", "4321"}, {Address.Zip5, Address.Zip4})
        Address = New _AddressBase With {.Zip5 = " 1234 ", .Zip4 = "12a"}
        Assert.Equal({"1234", "12a"}, {Address.Zip5, Address.Zip4})

        Dim Transaction As New USPSShippingTransaction
        For Each Zip As String In {"90210", "90210-1234", "902101234"}
            Transaction.AlternateShipFromZipCode = Zip
            Assert.Equal("90210", Transaction.AlternateShipFromZipCode)
        Next
        Transaction.AlternateShipFromZipCode = " 9021 "
        Assert.Equal("9021", Transaction.AlternateShipFromZipCode)
    End Sub

    <Fact> Public Sub AddressAndEmailInputIsCleaned()
        Dim Transaction As New USPSShippingTransaction With {.SenderEmailAddress = " Sender@Example.COM ", .RecipientEmailAddress = "a@b"}
        Transaction.ConsigneeAddressInformation.PhoneNumber = "(555) 123-4567"
        Transaction.ConsigneeAddressInformation.City = " new" & ChrW(7) & " york "
        Assert.Equal("5551234567", Transaction.ConsigneeAddressInformation.PhoneNumber)

        Dim Message As String = Nothing
        Assert.False(Transaction.ValidateEmailAddresses(Message))
        Assert.Equal("INVALID RECIPIENT EMAIL ADDRESS", Message)
        Assert.Equal("sender@example.com", Transaction.SenderEmailAddress)
        Assert.Equal("NEW YORK", Transaction.ConsigneeAddressInformation.City)

        Assert.True(Transaction("first.last@mail.example.com"))
        For Each Bad As String In {"a@b", "a b@c.com", "a@@b.com", "@b.com", "a@b..com", Nothing}
            Assert.False(Transaction(Bad), Bad)
        Next
    End Sub

    <Fact> Public Sub WeightAndPostDateRules()
        Dim Transaction As New USPSShippingTransaction With {.WeightInPounds = 2.53D}
        Assert.Equal(40, Transaction.WeightInOunces)
        Transaction.WeightInPounds = -1D
        Assert.Equal(2.5D, Transaction.WeightInPounds)
        Transaction.WeightInOunces = -3
        Assert.Equal(0, Transaction.WeightInOunces)

        Assert.False(Transaction.HasPostDateLabelDateBeenEntered)
        Transaction.PostDateLabelDate = New Date(2026, 9, 7)
        Assert.True(Transaction.HasPostDateLabelDateBeenEntered)
        Assert.Equal("07/09/2026", Transaction.FormatPostDateLabel)
    End Sub
End Class
