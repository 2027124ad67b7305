' The proxy settings and the timeout are shared by every service instance, so the tests run
' one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a licence check of their own to begin behind, the service pointed at
''' the stand-in of stubs/, and a valid transaction.
''' </summary>
Module TestSetup
    ' A made-up key of the tests' own and the SHA-256 of it; the service's own value is untouched.
    Friend Const TEST_KEY As String = "made-up test key"
    Friend Const TEST_ACCESS_VALUE As String = "f77dbd24c6cf813ed5e606e51f54ae2d8c40f8d71171400641a29a8bbc00380e"
    Friend Const TEST_SUBKEY As String = "SOFTWARE\USPSExpressMailTool\Tests"
    Friend ReadOnly StubPort As Integer = CInt(If(Environment.GetEnvironmentVariable("USPS_STUB_PORT"), "8089"))

    Friend Function UnlockedProtection() As DllUnlocker
        Dim Protection As New DllUnlocker(TEST_ACCESS_VALUE, TEST_SUBKEY)
        Protection.UnlockDLL(TEST_KEY)
        Return Protection
    End Function

    Friend Function ServiceOnStub() As USPSExpressMailService
        Return New USPSExpressMailService With {.USPSUserID = "TESTUSER", .ConnectionTimeout = 10,
            .ProxyEnabled = True, .ProxyAddress = "127.0.0.1", .ProxyPort = StubPort}
    End Function

    Friend Function NewTransaction(ByVal ImageType As USPSExpressMailService.ImageTypes) As USPSShippingTransaction
        Dim Transaction As New USPSShippingTransaction With {.WeightInOunces = 37, .LabelImageType = ImageType}
        With Transaction.ShipFromAddressInformation
            .Company = "XYZ Corporation" : .StreetAddress = "1234 Etailer Dr." : .City = "Los Angeles" : .State = "CA" : .Zip5 = "90052"
        End With
        With Transaction.ConsigneeAddressInformation
            .FirstName = "Linda" : .LastName = "Shopper" : .StreetAddress = "100 Main St." : .City = "New York" : .State = "NY" : .Zip5 = "10010-1234"
        End With
        Return Transaction
    End Function

    Friend Function Request(ByVal Transaction As USPSShippingTransaction, ByVal Mode As String) As USPSLabelResponse
        ServiceOnStub()
        Return New LabelRequestHandler().ProcessLabelRequest(Transaction, New UserLicense With {.USPSUserID = "TESTUSER"}, UnlockedProtection(), Mode)
    End Function
End Module
