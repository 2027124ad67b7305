Imports System.Xml

''' <summary>
''' Input for one label request. Both address objects are created in the constructor, so
''' ShipFromAddressInformation and ConsigneeAddressInformation are never Nothing on a new
''' instance.
''' </summary>
<Serializable()> Public Class USPSShippingTransaction

    Private _ShipToAddress As _AddressBase
    Private _ShipFromAddress As _AddressBase
    ''' <summary>
    ''' Zero is sent as an empty WeightInOunces element.
    ''' </summary>
    Private _WeightInOunces As Integer = 0
    Private _FlatRateFlag As Boolean
    Private _ValidateConsigneeAddressFlag As Boolean
    Private _WaiverOfSignatureFlag As Boolean
    Private _NoHolidayDeliveryFlag As Boolean
    Private _NoWeekendDeliveryFlag As Boolean
    Private _SeperateReceiptPageRequestedFlag As Boolean = False
    Private _AlternateShipFromZipCodeFive As String = ""
    Private _LabelImageType As USPSExpressMailService.ImageTypes = USPSExpressMailService.ImageTypes.None
    Private _PostDateLabelDate As Date
    Private _CustomerReferenceNumber As String = ""
    Private _SenderEmailFriendlyName As String = ""
    Private _RecipientEmailFriendlyName As String = ""
    Private _SenderEmailAddress As String = ""
    Private _RecipientEmailAddress As String = ""
    Private _DateLabelDateHasBeenEntered As Date

    Public Sub New()
        Me._ShipFromAddress = New _AddressBase
        Me._ShipToAddress = New _AddressBase
        ' Sent as StandardizeAddress. This is the only option flag that starts True.
        Me._ValidateConsigneeAddressFlag = True
        Me._FlatRateFlag = False
        Me._WaiverOfSignatureFlag = False
        Me._NoHolidayDeliveryFlag = False
        Me._NoWeekendDeliveryFlag = False
    End Sub

    ''' <summary>
    '''     Accepts TRUE/FALSE. Defaults to FALSE. If set to TRUE, item will be
    '''     delivered on all days other than Saturday even if the service 
    '''     guarantee is Next Day.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property NoWeekendDeliveryFlag() As Boolean
        Get
            Return _NoWeekendDeliveryFlag
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                _NoWeekendDeliveryFlag = Value
            End If
        End Set
    End Property

    ''' <summary>
    '''     Accepts TRUE/FALSE. Defaults to FALSE. If set to TRUE, Express item
    '''     will be delivered on all days other than Sunday and holiday
    ''' </summary>
    ''' <remarks></remarks>
    Public Property NoHolidayDeliveryFlag() As Boolean
        Get
            Return _NoHolidayDeliveryFlag
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                _NoHolidayDeliveryFlag = Value
            End If
        End Set
    End Property

    ''' <summary>
    '''     ValidateConsigneeAddressFlag accepts TRUE/FALSE. Defaults to TRUE. 
    '''     A setting of TRUE will correct the City, State, Zip 5 and Zip 4 fields 
    '''     per USPS requirements. When set to FALSE, the component does an 
    '''     address match not standardization, meaning the address you submit to USPS 
    '''     is the one that is printed on the label.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ValidateConsigneeAddressFlag() As Boolean
        Get
            Return _ValidateConsigneeAddressFlag
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                _ValidateConsigneeAddressFlag = Value
            End If
        End Set
    End Property

    ''' <summary>
    '''     FlatRateFlag accepts TRUE/FALSE. Defaults to false. Set to TRUE
    '''     for a flat rate cost.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FlatRateFlag() As Boolean
        Get
            Return _FlatRateFlag
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                _FlatRateFlag = Value
            End If
        End Set
    End Property

    ''' <summary>
    '''     WaiverOfSignatureFlag accepts TRUE/FALSE. Defaults to FALSE. Set to 
    '''     FALSE to indicate that a recipient signature is REQUIRED for 
    '''     delivery of this item.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property WaiverOfSignatureFlag() As Boolean
        Get
            Return _WaiverOfSignatureFlag
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                _WaiverOfSignatureFlag = Value
            End If
        End Set
    End Property

    Public ReadOnly Property ShipFromAddressInformation() As _AddressBase
        Get
            Return _ShipFromAddress
        End Get
    End Property

    Public ReadOnly Property ConsigneeAddressInformation() As _AddressBase
        Get
            Return _ShipToAddress
        End Get
    End Property

    ''' <summary>
    ''' Returns False with the first problem in TransactionErrorMessage. The message is cleared
    ''' first, so it stays "" on success. An empty e-mail address is optional and skips its
    ''' check. The recipient address is checked only when the sender address passed.
    ''' </summary>
    Friend Function ValidateEmailAddresses(ByRef TransactionErrorMessage As String) As Boolean
        Dim InputsAreValid As Boolean = True
        TransactionErrorMessage = ""

        'Remove bad characters
        AddressFormatter.Sanitize(Me._CustomerReferenceNumber)
        AddressFormatter.Sanitize(Me._SenderEmailFriendlyName)
        AddressFormatter.Sanitize(Me._SenderEmailAddress)
        AddressFormatter.Sanitize(Me._RecipientEmailFriendlyName)
        AddressFormatter.Sanitize(Me._RecipientEmailAddress)

        'Scrub addresses
        Me.ConsigneeAddressInformation.NormalizeFields()
        Me.ShipFromAddressInformation.NormalizeFields()

        If Me._SenderEmailAddress <> "" Then
            If Me.IsEmailAddressValid(Me._SenderEmailAddress) Then
                Me.ScrubEmailAddress(Me._SenderEmailAddress)
            Else
                'Email address is not valid
                TransactionErrorMessage = "INVALID SENDER EMAIL ADDRESS"
                InputsAreValid = False
            End If
        End If

        If InputsAreValid Then
            If Me._RecipientEmailAddress <> "" Then
                If Me.IsEmailAddressValid(Me._RecipientEmailAddress) Then
                    Me.ScrubEmailAddress(Me._RecipientEmailAddress)
                Else
                    'Email address is not valid
                    TransactionErrorMessage = "INVALID RECIPIENT EMAIL ADDRESS"
                    InputsAreValid = False
                End If
            End If
        End If

        '----------------------------------------------
        'Return results from validation
        '----------------------------------------------
        Return InputsAreValid
    End Function


    ''' <summary>
    ''' This is the class's default property, so transaction(address) is shorthand for this
    ''' check. Nothing returns False, and so does any exception from isEmail.
    ''' </summary>
    Default Public ReadOnly Property IsEmailAddressValid(ByVal EmailAddressToCheck As String) As Boolean
        Get
            If IsNothing(EmailAddressToCheck) Then Return False
            Try
                Return AddressFormatter.isEmail(EmailAddressToCheck)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' If formatting throws, the address is left exactly as it was.
    ''' </summary>
    Private Sub ScrubEmailAddress(ByRef EmailAddressToScrub As String)
        Try
            EmailAddressToScrub = AddressFormatter.FormatEmailAddress(EmailAddressToScrub)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    '''     An email address the end-user would like USPS to use as the 
    '''     recipient email address.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property RecipientEmailAddress() As String
        Get
            Return _RecipientEmailAddress
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _RecipientEmailAddress = Value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    '''     This name will be placed in the RECIPIENT NAME field of the 
    '''     email sent to the recipient.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ReceipientEmailFriendlyName() As String
        Get
            Return _RecipientEmailFriendlyName
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _RecipientEmailFriendlyName = Value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    '''     An email address the end-user would like USPS to use as the sender
    '''     email address in the communication sent to the recipient.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SenderEmailAddress() As String
        Get
            Return _SenderEmailAddress
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _SenderEmailAddress = Value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    '''     This name will be placed in the SENDER NAME field of the
    '''     email sent to the recipient.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SenderEmailFriendlyName() As String
        Get
            Return _SenderEmailFriendlyName
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _SenderEmailFriendlyName = Value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    '''     CustomerReferenceNumber should be used to identify custom fields that 
    '''     the end-user wishes to have on the form. These fields normally 
    '''     include invoice number or some similar information.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CustomerReferenceNumber() As String
        Get
            Return _CustomerReferenceNumber
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _CustomerReferenceNumber = Value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    '''      If AlternateShipFromZipCode is set to a ZIP Code other than the 
    '''      Return Address ZIP Code, the AlternateShipFromZipCode property will 
    '''      display as the COLLECTION ZIP CODE on the shipping label.  
    '''      This value must be 12345 or 123456789.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property AlternateShipFromZipCode() As String
        Get
            Return _AlternateShipFromZipCodeFive
        End Get
        Set(ByVal Value As String)
            ' The 10-character form is tested before the 9-digit form. All three recognized
            ' forms keep their first five digits. Any other input is stored trimmed, without a
            ' check.
            If Not IsNothing(Value) Then
                'Check if 5 digit or 9 digit
                If AddressFormatter.TestZip5(Value) Then
                    _AlternateShipFromZipCodeFive = AddressFormatter.GetCharZip5(Value)
                ElseIf AddressFormatter.TestZip9(Value) Then
                    _AlternateShipFromZipCodeFive = AddressFormatter.GetCharZip5(Value)
                ElseIf AddressFormatter.TestZip5and4(Value) Then
                    _AlternateShipFromZipCodeFive = AddressFormatter.GetCharZip5(Value)
                Else
                    _AlternateShipFromZipCodeFive = Value.Trim
                End If
            End If
        End Set
    End Property

    ''' <summary>
    '''      Value of TRUE/FALSE. Defaults to FALSE. If set to TRUE the USPS will 
    '''      generate a separate receipt page.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SeperateReceiptPageRequestedFlag() As Boolean
        Get
            Return _SeperateReceiptPageRequestedFlag
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                _SeperateReceiptPageRequestedFlag = Value
            End If
        End Set
    End Property

    'Specifies the format of the label image. 
    'Accepts GIF, PDF or NONE.
    Public Property LabelImageType() As USPSExpressMailService.ImageTypes
        Get
            Return _LabelImageType
        End Get
        Set(ByVal Value As USPSExpressMailService.ImageTypes)
            If Not IsNothing(Value) Then
                _LabelImageType = Value
            End If
        End Set
    End Property


    ''' <summary>
    '''      Specifies the pounds information for the Item parcel. Cannot be negative
    ''' </summary>
    ''' <remarks></remarks>
    Public Property WeightInPounds() As Decimal
        Get
            ' Ounces divided by 16, rounded to two places. For example, 37 oz gives 2.3125,
            ' which reads back as 2.31 lb.
            Return Decimal.Round((Convert.ToDecimal(_WeightInOunces) / 16), 2)
        End Get
        Set(ByVal Value As Decimal)
            If Not IsNothing(Value) Then
                If Value >= 0 Then
                    ' Pounds are stored as whole ounces, using Decimal.Round's
                    ' round-half-to-even. For example, 2.53 lb gives 40.48, stored as 40 oz;
                    ' 0.03125 lb gives 0.5, stored as 0; 0.09375 lb gives 1.5, stored as 2. A
                    ' negative value is ignored and the old weight kept.
                    _WeightInOunces = Convert.ToInt32(Decimal.Round((Value * 16), 0))
                End If
            End If
        End Set
    End Property

    ''' <summary>
    '''      Specifies the ounces information for the Item parcel
    ''' </summary>
    ''' <remarks></remarks>
    Public Property WeightInOunces() As Integer
        Get
            Return _WeightInOunces
        End Get
        Set(ByVal Value As Integer)
            If IsNothing(Value) Then
                _WeightInOunces = 0
            Else
                ' Unlike WeightInPounds, a negative ounce value is stored as 0 rather than
                ' ignored.
                If Value < 0 Then
                    _WeightInOunces = 0
                Else
                    _WeightInOunces = Value
                End If
            End If
        End Set
    End Property

    Friend Function FormatPostDateLabel() As String
        ' Day and month are padded to two digits and the year is not padded. For example, day
        ' 7 of month 9 gives "07/09/" followed by the year.
        Return _PostDateLabelDate.Day.ToString.PadLeft(2, "0"c) & "/" & _PostDateLabelDate.Month.ToString.PadLeft(2, "0"c) & "/" & _PostDateLabelDate.Year
    End Function

    ''' <summary>
    ''' Both dates are compared as short date strings in the current culture, so the time of day
    ''' does not count. A post date left at the Date default matches the default in
    ''' _DateLabelDateHasBeenEntered and counts as not entered.
    ''' </summary>
    Friend ReadOnly Property HasPostDateLabelDateBeenEntered() As Boolean
        Get
            If _PostDateLabelDate.ToShortDateString = _DateLabelDateHasBeenEntered.ToShortDateString Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property


    Public Property PostDateLabelDate() As Date
        Get
            Return Me._PostDateLabelDate
        End Get
        Set(ByVal Value As Date)
            If Not IsNothing(Value) Then
                Me._PostDateLabelDate = Value
            End If
        End Set
    End Property

End Class

''' <summary>
''' Holds the USPS user ID sent as the USERID attribute of the request root.
''' </summary>
Friend Class UserLicense
    Private _USPSUserID As String = ""

    ''' <summary>
    ''' The stored user ID is stripped in place before the empty test. ErrorMessage is written
    ''' only on failure.
    ''' </summary>
    Friend Function ValidateUserId(ByRef ErrorMessage As String) As Boolean
        'Remove bad characters
        AddressFormatter.Sanitize(Me._USPSUserID)

        If Me._USPSUserID = "" Then
            ErrorMessage = "INVALID USPS USER ID IN LICENSE OBJECT"
        Else
            Return True
        End If

        Return False
    End Function

    Public Property USPSUserID() As String
        Get
            Return _USPSUserID
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _USPSUserID = Value.Trim
            End If
        End Set
    End Property

End Class

''' <summary>
''' Result of one label request. The Friend fields are filled by LabelRequestHandler. The
''' constructor creates the address and image records, so the Consignee properties and image
''' records are never Nothing on a new instance.
''' </summary>
<Serializable()> Public Class USPSLabelResponse

    Friend _consigneeAddress As _AddressBase
    Friend _trackingNumber As String = ""
    Friend _transactionErrorMessage As String = ""
    Friend _transactionSuccessful As Boolean = False
    Friend _graphicLabelImageResponse As _GraphicRecord
    Friend _pdfLabelImageResponse As _PDFRecord
    Friend _labelImageType As USPSExpressMailService.ImageTypes = USPSExpressMailService.ImageTypes.None
    Friend _postageAmount As Decimal = 0.0D
    Friend _requestXmlDoc As String = ""
    Friend _responseXmlDoc As String = ""


    ''' <summary>
    ''' A failed request also returns an instance built here, with only the error message set.
    ''' </summary>
    Public Sub New()
        Me._consigneeAddress = New _AddressBase
        Me._graphicLabelImageResponse = New _GraphicRecord
        Me._pdfLabelImageResponse = New _PDFRecord
    End Sub

    Public ReadOnly Property ResponseXMLDoc() As String
        Get
            Return Me._responseXmlDoc
        End Get
    End Property

    Public ReadOnly Property RequestXMLDoc() As String
        Get
            Return Me._requestXmlDoc
        End Get
    End Property

    Public ReadOnly Property PDFLabelImageResponse() As _PDFRecord
        Get
            Return Me._pdfLabelImageResponse
        End Get
    End Property

    Public ReadOnly Property GraphicLabelImageResponse() As _GraphicRecord
        Get
            Return Me._graphicLabelImageResponse
        End Get
    End Property

    Public ReadOnly Property LabelImageType() As USPSExpressMailService.ImageTypes
        Get
            Return Me._labelImageType
        End Get
    End Property


    Public ReadOnly Property PostageAmount() As Decimal
        Get
            Return Me._postageAmount
        End Get
    End Property

    Public ReadOnly Property ConsigneeFirstName() As String
        Get
            Return Me._consigneeAddress.FirstName
        End Get
    End Property

    Public ReadOnly Property ConsigneeLastName() As String
        Get
            Return Me._consigneeAddress.LastName
        End Get
    End Property

    Public ReadOnly Property ConsigneeCompany() As String
        Get
            Return Me._consigneeAddress.Company
        End Get
    End Property

    Public ReadOnly Property ConsigneeZip5() As String
        Get
            Return Me._consigneeAddress.Zip5
        End Get
    End Property

    Public ReadOnly Property ConsigneeZip4() As String
        Get
            Return Me._consigneeAddress.Zip4
        End Get
    End Property

    Public ReadOnly Property ConsigneeState() As String
        Get
            Return Me._consigneeAddress.State
        End Get
    End Property

    Public ReadOnly Property ConsigneeCity() As String
        Get
            Return Me._consigneeAddress.City
        End Get
    End Property

    Public ReadOnly Property ConsigneeSuiteOrApartment() As String
        Get
            Return Me._consigneeAddress.SuiteOrApartment
        End Get
    End Property

    Public ReadOnly Property ConsigneeStreetAddress() As String
        Get
            Return Me._consigneeAddress.StreetAddress
        End Get
    End Property

    Public ReadOnly Property TransactionSuccessful() As Boolean
        Get
            Return Me._transactionSuccessful
        End Get
    End Property

    Public ReadOnly Property TransactionErrorMessage() As String
        Get
            Return Me._transactionErrorMessage
        End Get
    End Property

    Public ReadOnly Property TrackingNumber() As String
        Get
            Return Me._trackingNumber
        End Get
    End Property

End Class

''' <summary>
''' Public entry point. Label requests, printing and unlock all share the single DllUnlocker
''' instance held here.
''' </summary>
Public Class USPSExpressMailService
    Private _USPSLicense As New UserLicense

    Private Const ACCESS_SUBKEY As String = "SOFTWARE\USPSExpressMailTool\Settings"
    Private Const ENCRYPTED_ACCESS_VALUE As String = "YOUR_ENCRYPTED_ACCESS_VALUE"
    Private _DLLProtection As New DllUnlocker(ENCRYPTED_ACCESS_VALUE, ACCESS_SUBKEY)
    Private _LabelRequestHandler As New LabelRequestHandler
    Private _Version As String = AddressFormatter.GetAssemblyVersion

    ''' <summary>
    ''' The member name is sent as the request's ImageType text through ToString. Renaming a
    ''' member changes what the service receives.
    ''' </summary>
    Public Enum ImageTypes
        GIF
        PDF
        None
    End Enum

    ''' <summary>
    ''' ToString of these members is passed as LabelMode and compared as text in
    ''' LabelRequestHandler._BuildXMLRequest.
    ''' </summary>
    Private Enum USPSLabelMode
        Production
        Certify
        Test
    End Enum

    Private _PrinterManager As New PrinterManager

    Public Function PrintGraphicLabelImage(ByVal LabelResponse As USPSLabelResponse, ByRef ErrorMessage As String) As Boolean
        Return Me._PrinterManager._PrintGraphicLabelImage(LabelResponse, ErrorMessage, Me._DLLProtection)
    End Function

    Public Function GetListOfAvailablePrinters() As String()
        Return Me._PrinterManager._GetListOfAvailablePrinters()
    End Function

    Public Sub UnAssignPrinter()
        Me._PrinterManager.AssignedPrinter = ""
    End Sub

    Public Sub AssignPrinter(ByVal PrinterNameToAssign As String)
        ' Assigning a printer first runs the same protection check that label requests run.
        Me._DLLProtection.LockDLLIfProtectionHasBeenRemoved()
        Me._PrinterManager.AssignedPrinter = PrinterNameToAssign
    End Sub

    Public ReadOnly Property IsAssignedPrinterValid() As Boolean
        Get
            Return Me._PrinterManager.IsAssignedPrinterValid
        End Get
    End Property

    Public ReadOnly Property GetAssignedPrinterName() As String
        Get
            Return Me._PrinterManager.GetAssignedPrinterName
        End Get
    End Property

    Public ReadOnly Property IsPrinterAssigned() As Boolean
        Get
            Return Me._PrinterManager.IsPrinterAssigned
        End Get
    End Property

    ''' <summary>
    '''     Requests a production label from USPS.
    ''' </summary>
    ''' <param name="TheShippingTransaction">An initialized USPSShippingTransaction 
    ''' object</param>
    ''' <returns>An initialized USPSLabelResponse object</returns>
    ''' <remarks></remarks>
    Public Function ExpressLabelRequest(ByVal TheShippingTransaction As USPSShippingTransaction) As USPSLabelResponse
        ' Production uses the ExpressMailLabel API on the secure host.
        Return Me._LabelRequestHandler.ProcessLabelRequest(TheShippingTransaction, Me._USPSLicense, Me._DLLProtection, USPSLabelMode.Production.ToString)
    End Function

    '''<summary>
    '''     Requests a certification label from USPS.
    '''</summary>
    '''<param name="TheShippingTransaction">An initialized ShippingTransaction object.</param>
    '''<returns>An initialized USPSLabelResponse object</returns>
    '''<remarks></remarks>
    Public Function ExpressCertifyLabelRequest(ByVal TheShippingTransaction As USPSShippingTransaction) As USPSLabelResponse
        ' Certify uses the ExpressMailLabelCertify API, and the response is read under
        ' ExpressMailLabelCertifyResponse.
        Return Me._LabelRequestHandler.ProcessLabelRequest(TheShippingTransaction, Me._USPSLicense, Me._DLLProtection, USPSLabelMode.Certify.ToString)
    End Function

    ''' <summary>
    ''' Sends a fixed transaction in Test mode. The caller's user ID and unlock state are still
    ''' checked.
    ''' </summary>
    Public Function PreDefinedExpressTestRequest1() As USPSLabelResponse
        Dim TestTransaction As New USPSShippingTransaction

        '--------------------------------------------------
        ' SHIP FROM ADDRESS
        '--------------------------------------------------
        TestTransaction.ShipFromAddressInformation.Company = "XYZ Corporation"
        TestTransaction.ShipFromAddressInformation.StreetAddress = "1234 ETAILER DR."
        TestTransaction.ShipFromAddressInformation.City = "Los Angeles"
        TestTransaction.ShipFromAddressInformation.State = "CA"
        TestTransaction.ShipFromAddressInformation.Zip5 = "900521234"

        '--------------------------------------------------
        ' CONSIGNEE ADDRESS
        '--------------------------------------------------
        TestTransaction.ConsigneeAddressInformation.FirstName = "LINDA"
        TestTransaction.ConsigneeAddressInformation.LastName = "SHOPPER"
        TestTransaction.ConsigneeAddressInformation.SuiteOrApartment = "APT. 3C"
        TestTransaction.ConsigneeAddressInformation.StreetAddress = "100 MAIN ST."
        TestTransaction.ConsigneeAddressInformation.City = "NEW YORK"
        TestTransaction.ConsigneeAddressInformation.State = "NY"
        TestTransaction.ConsigneeAddressInformation.Zip5 = "100101234"

        '---------------------------------------------------
        ' WeightInOunces: This property accepts whole, positive integer
        ' numbers correlating to the ounces to be assigned to the
        ' shipment
        '---------------------------------------------------
        TestTransaction.WeightInOunces = 37

        '--------------------------------------------------
        'WaiverOfSignature = 'FALSE' by default. When TRUE, Express Mail items
        'are delivered without a recipient signature.
        '-------------------------------------------------
        TestTransaction.WaiverOfSignatureFlag = True

        '--------------------------------------------------
        ' NoHoliday - accepts TRUE/FALSE. Defaults to false. If set to TRUE, 
        ' Express item will be delivered on all days other than Sunday and holiday
        '--------------------------------------------------
        TestTransaction.NoHolidayDeliveryFlag = True

        '---------------------------------------------------
        ' AlternateShipFromZipCode
        ' If AlternateShipFromZipCode is set to a ZIP Code (12345 or 
        ' 123456789) the AlternateShipFromZipCode zip code displays on label 
        ' as collection zip code.
        '---------------------------------------------------
        TestTransaction.AlternateShipFromZipCode = "90210" '12345 or 123456789

        '--------------------------------------------------
        'LabelImageType - allows the end-user to specify the format
        ' of the label image
        '--------------------------------------------------
        TestTransaction.LabelImageType = USPSExpressMailService.ImageTypes.None

        '--------------------------------------------------
        'Now make the call to request the label
        '--------------------------------------------------
        Return Me._LabelRequestHandler.ProcessLabelRequest(TestTransaction, Me._USPSLicense, Me._DLLProtection, USPSLabelMode.Test.ToString)
    End Function

    ''' <summary>
    ''' Fixed Test mode transaction with flat rate and a PDF image. No weight is set, so
    ''' WeightInOunces is sent empty.
    ''' </summary>
    Public Function PreDefinedExpressTestRequest2() As USPSLabelResponse
        Dim TestTransaction As New USPSShippingTransaction

        '--------------------------------------------------
        ' SHIP FROM ADDRESS
        '--------------------------------------------------
        TestTransaction.ShipFromAddressInformation.Company = "XYZ Corporation"
        TestTransaction.ShipFromAddressInformation.StreetAddress = "1234 ETAILER DR."
        TestTransaction.ShipFromAddressInformation.City = "Los Angeles"
        TestTransaction.ShipFromAddressInformation.State = "CA"
        TestTransaction.ShipFromAddressInformation.Zip5 = "900521234"

        '--------------------------------------------------
        ' CONSIGNEE ADDRESS
        '--------------------------------------------------
        TestTransaction.ConsigneeAddressInformation.FirstName = "LINDA"
        TestTransaction.ConsigneeAddressInformation.LastName = "SHOPPER"
        TestTransaction.ConsigneeAddressInformation.SuiteOrApartment = "APT. 3C"
        TestTransaction.ConsigneeAddressInformation.StreetAddress = "100 MAIN ST."
        TestTransaction.ConsigneeAddressInformation.City = "NEW YORK"
        TestTransaction.ConsigneeAddressInformation.State = "NY"
        TestTransaction.ConsigneeAddressInformation.Zip5 = "100101234"

        '--------------------------------------------------
        ' Ship at the flat rate
        '--------------------------------------------------
        TestTransaction.FlatRateFlag = True

        '--------------------------------------------------
        'NoWeekend -  Defaults to 'False'
        '--------------------------------------------------
        TestTransaction.NoWeekendDeliveryFlag = True

        '--------------------------------------------------
        'LabelImageType - allows the end-user to specify the format of
        'the label image
        '--------------------------------------------------
        TestTransaction.LabelImageType = USPSExpressMailService.ImageTypes.PDF

        '--------------------------------------------------
        'Now make the call to request the label
        '--------------------------------------------------
        Return Me._LabelRequestHandler.ProcessLabelRequest(TestTransaction, Me._USPSLicense, Me._DLLProtection, USPSLabelMode.Test.ToString)
    End Function

    Public ReadOnly Property Version() As String
        Get
            Return _Version
        End Get
    End Property

    Public Function UnlockComponent(ByVal Key As String) As Boolean
        Return Me._DLLProtection.UnlockDLL(Key)
    End Function

    Public ReadOnly Property IsUnlocked() As Boolean
        Get
            Return _DLLProtection.IsDLLUnlocked
        End Get
    End Property

    ''' <summary>
    '''      This property is used to set the connection + receive timeout in seconds of the DLL. It can be set to any
    '''      whole number between 5 and 100 (5 seconds and 100 seconds).
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ConnectionTimeout() As Integer
        Get
            ' The timeout is kept in milliseconds on AddressFormatter, so it is shared by
            ' every service instance rather than held per instance.
            Return CInt(AddressFormatter.ConnectionReceiveTimeoutInMilleseconds / 1000)
        End Get
        Set(ByVal Value As Integer)
            If Not IsNothing(Value) Then
                ' Values outside 5 to 100 seconds are ignored and leave the current timeout
                ' unchanged. For example, 30 is stored as 30000 ms.
                If Value >= 5 AndAlso Value <= 100 Then
                    AddressFormatter.ConnectionReceiveTimeoutInMilleseconds = (Value * 1000)
                End If
            End If
        End Set
    End Property

    Public Property ProxyPort() As Integer
        Get
            ' Proxy settings live on AddressFormatter.ProxyInformation, not on this instance,
            ' so a change here affects every service instance.
            Return AddressFormatter.ProxyInformation.ProxyPort
        End Get
        Set(ByVal Value As Integer)
            AddressFormatter.ProxyInformation.ProxyPort = Value
        End Set
    End Property

    Public Property ProxyPassword() As String
        Get
            Return AddressFormatter.ProxyInformation.ProxyPassword
        End Get
        Set(ByVal Value As String)
            AddressFormatter.ProxyInformation.ProxyPassword = Value
        End Set
    End Property

    Public Property ProxyID() As String
        Get
            Return AddressFormatter.ProxyInformation.ProxyID
        End Get
        Set(ByVal Value As String)
            AddressFormatter.ProxyInformation.ProxyID = Value
        End Set
    End Property

    Public Property ProxyEnabled() As Boolean
        Get
            Return AddressFormatter.ProxyInformation.ProxyEnabled
        End Get
        Set(ByVal Value As Boolean)
            AddressFormatter.ProxyInformation.ProxyEnabled = Value
        End Set
    End Property


    Public Property ProxyDomain() As String
        Get
            Return AddressFormatter.ProxyInformation.ProxyDomain
        End Get
        Set(ByVal Value As String)
            AddressFormatter.ProxyInformation.ProxyDomain = Value
        End Set
    End Property

    Public Property ProxyAddress() As String
        Get
            Return AddressFormatter.ProxyInformation.ProxyAddress
        End Get
        Set(ByVal Value As String)
            AddressFormatter.ProxyInformation.ProxyAddress = Value
        End Set
    End Property

    Public Property USPSUserID() As String
        Get
            Return Me._USPSLicense.USPSUserID
        End Get
        Set(ByVal Value As String)
            Me._USPSLicense.USPSUserID = Value
        End Set
    End Property

End Class

''' <summary>
''' Builds the request text, sends it through AddressFormatter and turns the reply into a
''' USPSLabelResponse.
''' </summary>
Friend Class LabelRequestHandler
    Private Const CERT_IMAGE_URL As String = "https://secure.shippingapis.com/ShippingAPI.dll?API=ExpressMailLabelCertify&XML="
    Private Const PROD_IMAGE_URL As String = "https://secure.shippingapis.com/ShippingAPI.dll?API=ExpressMailLabel&XML="
    Private Const TEST_URL As String = "http://testing.shippingapis.com/ShippingAPITest.dll?API=ExpressMailLabel&XML="


    ''' <summary>
    ''' LabelResponse is ByRef so the caller's reference is replaced by a new, error-only
    ''' response.
    ''' </summary>
    Private Sub _SetErrorResponse(ByVal Transaction As TransactionState, ByRef LabelResponse As USPSLabelResponse)
        LabelResponse = New USPSLabelResponse
        LabelResponse._transactionErrorMessage = Transaction.TransactionErrorMessage
    End Sub

    ''' <summary>
    ''' Nothing becomes "" so that an unset field is sent as an empty element.
    ''' </summary>
    Private Shared Function _EscapeXml(ByVal Value As String) As String
        If IsNothing(Value) Then Return ""
        Return System.Security.SecurityElement.Escape(Value)
    End Function

    ''' <summary>
    '''     Returns a complete transaction response to the end-user
    ''' </summary>
    ''' <param name="TheShippingTransaction">Object containing all the definitive pieces of information required to get a response</param>
    ''' <param name="TheUSPSLicense">The core license pertaining to the USPS</param>
    ''' <param name="TheDLLProtectionInstance">The component's unlock protection</param>
    ''' <param name="LabelMode">Production, Certify or Test</param>
    ''' <returns>Complete response object</returns>
    ''' <remarks></remarks>
    Friend Function ProcessLabelRequest(ByRef TheShippingTransaction As USPSShippingTransaction, ByVal TheUSPSLicense As UserLicense, ByVal TheDLLProtectionInstance As DllUnlocker, ByVal LabelMode As String) As USPSLabelResponse
        ' Errors from any step are carried in Transaction. Each later step checks IsError
        ' before doing work.
        Dim Transaction As New TransactionState
        Dim LabelResponse As USPSLabelResponse
        Dim ElementName As String = ""
        ' This runs before any input check, so it happens even when the transaction is
        ' Nothing.
        TheDLLProtectionInstance.LockDLLIfProtectionHasBeenRemoved()

        If IsNothing(TheShippingTransaction) Then
            Transaction.TransactionErrorMessage = "INVALID USPS SHIPPING TRANSACTION DETECTED"
            Transaction.IsError = True
        Else
            '--------------------------------------------------------
            ' VERIFICATION CAUSES US TO RUN ALL THE
            ' TESTS FOR POPULATION OF THE CRITICAL PIECES OF 
            ' INFORMATION THE USPS NEEDS TO BE ABLE TO DO ITS JOB
            '--------------------------------------------------------
            If Not TheShippingTransaction.ValidateEmailAddresses(Transaction.TransactionErrorMessage) Then
                'Error is stored in the transaction object
                Transaction.IsError = True
            ElseIf Not TheUSPSLicense.ValidateUserId(Transaction.TransactionErrorMessage) Then
                'Error is stored in the transaction object
                Transaction.IsError = True
            ElseIf Not TheDLLProtectionInstance.IsDLLUnlocked Then
                Transaction.IsError = True
                Transaction.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
            Else
                '-----------------------------------------------------
                'CREATE THE USPS XML REQUEST AND SAVE INTO OUR 
                'TRANSACTION OBJECT
                '-----------------------------------------------------
                _BuildXMLRequest(TheShippingTransaction, Transaction, LabelMode, ElementName, TheUSPSLicense)

                '-----------------------------------------------------
                'SEND THE TRANSACTION TO THE USPS
                '-----------------------------------------------------
                AddressFormatter.SendAndReceiveData(Transaction)

                '--------------------------------------
                'PARSE ANY ERRORS OUT OF THE RESPONSE
                '--------------------------------------
                _ExtractErrorInResponse(Transaction)

                '-----------------------------------------------------
                'Return a successful response object with all searchable properties
                '-----------------------------------------------------
                Me._BuildResponse(Transaction, ElementName, LabelResponse, TheShippingTransaction)
            End If
        End If

        ' On error the caller gets a fresh response that carries only the error message.
        ' Anything _BuildResponse filled in before failing is dropped.
        If Transaction.IsError Then
            Me._SetErrorResponse(Transaction, LabelResponse)
        Else
            LabelResponse._transactionSuccessful = True
        End If

        ' The request text includes the service URL prefix, because _BuildXMLRequest writes
        ' the URL and the XML into the same builder. Both texts are attached on success and on
        ' failure.
        LabelResponse._requestXmlDoc = Transaction.SB.ToString
        LabelResponse._responseXmlDoc = Transaction.XMLResponse.OuterXml

        Return LabelResponse
    End Function

    Private Sub _BuildXMLRequest(ByVal TheShippingTransaction As USPSShippingTransaction, ByVal TheTransaction As TransactionState, ByRef LabelMode As String, ByRef ElementName As String, ByVal TheUSPSLicense As UserLicense)
        ' LabelMode arrives as USPSLabelMode.ToString. Only the exact texts "Certify" and
        ' "Production" are matched, and every other value goes to the test URL. Renaming those
        ' enum members changes which endpoint is used.
        If LabelMode = "Certify" Then
            TheTransaction.SB.Append(CERT_IMAGE_URL)
            ' ElementName sets the request root "<ElementName>Request" and, through the ByRef
            ' argument, the "<ElementName>Response" path _BuildResponse searches.
            ElementName = "ExpressMailLabelCertify"
        ElseIf LabelMode = "Production" Then
            TheTransaction.SB.Append(PROD_IMAGE_URL)
            ElementName = "ExpressMailLabel"
        Else
            TheTransaction.SB.Append(TEST_URL)
            ElementName = "ExpressMailLabel"
        End If

        'Begin to type XML document
        TheTransaction.SB.Append("<" & ElementName & "Request" & " USERID=" & """" & _EscapeXml(TheUSPSLicense.USPSUserID) & """" & ">" & ControlChars.CrLf)

        TheTransaction.SB.Append("<Option />")
        TheTransaction.SB.Append("<EMCAAccount />")
        TheTransaction.SB.Append("<EMCAPassword />")
        TheTransaction.SB.Append("<ImageParameters />")

        'Ship From
        TheTransaction.SB.Append("<FromFirstName>" & _EscapeXml(TheShippingTransaction.ShipFromAddressInformation.FirstName) & "</FromFirstName>")
        TheTransaction.SB.Append("<FromLastName>" & _EscapeXml(TheShippingTransaction.ShipFromAddressInformation.LastName) & "</FromLastName>")
        TheTransaction.SB.Append("<FromFirm>" & _EscapeXml(TheShippingTransaction.ShipFromAddressInformation.Company) & "</FromFirm>")
        ' SuiteOrApartment is sent as Address1 and StreetAddress as Address2. _BuildResponse
        ' maps them back the same way.
        TheTransaction.SB.Append("<FromAddress1>" & _EscapeXml(TheShippingTransaction.ShipFromAddressInformation.SuiteOrApartment) & "</FromAddress1>")
        TheTransaction.SB.Append("<FromAddress2>" & _EscapeXml(TheShippingTransaction.ShipFromAddressInformation.StreetAddress) & "</FromAddress2>")
        TheTransaction.SB.Append("<FromCity>" & _EscapeXml(TheShippingTransaction.ShipFromAddressInformation.City) & "</FromCity>")
        TheTransaction.SB.Append("<FromState>" & _EscapeXml(TheShippingTransaction.ShipFromAddressInformation.State) & "</FromState>")
        TheTransaction.SB.Append("<FromZip5>" & _EscapeXml(TheShippingTransaction.ShipFromAddressInformation.Zip5) & "</FromZip5>")
        TheTransaction.SB.Append("<FromZip4>" & _EscapeXml(TheShippingTransaction.ShipFromAddressInformation.Zip4) & "</FromZip4>")
        TheTransaction.SB.Append("<FromPhone>" & _EscapeXml(TheShippingTransaction.ShipFromAddressInformation.PhoneNumber) & "</FromPhone>")

        'Ship To
        TheTransaction.SB.Append("<ToFirstName>" & _EscapeXml(TheShippingTransaction.ConsigneeAddressInformation.FirstName) & "</ToFirstName>")
        TheTransaction.SB.Append("<ToLastName>" & _EscapeXml(TheShippingTransaction.ConsigneeAddressInformation.LastName) & "</ToLastName>")
        TheTransaction.SB.Append("<ToFirm>" & _EscapeXml(TheShippingTransaction.ConsigneeAddressInformation.Company) & "</ToFirm>")
        TheTransaction.SB.Append("<ToAddress1>" & _EscapeXml(TheShippingTransaction.ConsigneeAddressInformation.SuiteOrApartment) & "</ToAddress1>")
        TheTransaction.SB.Append("<ToAddress2>" & _EscapeXml(TheShippingTransaction.ConsigneeAddressInformation.StreetAddress) & "</ToAddress2>")
        TheTransaction.SB.Append("<ToCity>" & _EscapeXml(TheShippingTransaction.ConsigneeAddressInformation.City) & "</ToCity>")
        TheTransaction.SB.Append("<ToState>" & _EscapeXml(TheShippingTransaction.ConsigneeAddressInformation.State) & "</ToState>")
        TheTransaction.SB.Append("<ToZip5>" & _EscapeXml(TheShippingTransaction.ConsigneeAddressInformation.Zip5) & "</ToZip5>")
        TheTransaction.SB.Append("<ToZip4>" & _EscapeXml(TheShippingTransaction.ConsigneeAddressInformation.Zip4) & "</ToZip4>")
        TheTransaction.SB.Append("<ToPhone>" & _EscapeXml(TheShippingTransaction.ConsigneeAddressInformation.PhoneNumber) & "</ToPhone>")

        'Package Weight
        If TheShippingTransaction.WeightInOunces = Nothing Then
            TheTransaction.SB.Append("<WeightInOunces />")
        Else
            TheTransaction.SB.Append("<WeightInOunces>" & TheShippingTransaction.WeightInOunces & "</WeightInOunces>")
        End If

        'Flat Rate Indicator
        TheTransaction.SB.Append("<FlatRate>" & TheShippingTransaction.FlatRateFlag.ToString.ToUpper & "</FlatRate>")

        'STANDARDIZE ADDRESS
        TheTransaction.SB.Append("<StandardizeAddress>" & TheShippingTransaction.ValidateConsigneeAddressFlag.ToString & "</StandardizeAddress>")

        'WAIVER OF SIGNATURE
        TheTransaction.SB.Append("<WaiverOfSignature>" & TheShippingTransaction.WaiverOfSignatureFlag.ToString & "</WaiverOfSignature>")

        'NO_HOLIDAY - If TRUE, Express item will be delivered on all days other 
        '   than Sunday and Holidays
        TheTransaction.SB.Append("<NoHoliday>" & TheShippingTransaction.NoHolidayDeliveryFlag.ToString & "</NoHoliday>")

        'NO_WEEKEND - If TRUE, Express item will be delivered on ALL days other than
        '   SATURDAY EVEN IF THE SERVICE GUARANTEE IS NEXT DAY
        TheTransaction.SB.Append("<NoWeekend>" & TheShippingTransaction.NoWeekendDeliveryFlag.ToString & "</NoWeekend>")

        'SEPARATE_RECEIPT_PAGE
        TheTransaction.SB.Append("<SeparateReceiptPage>" & TheShippingTransaction.SeperateReceiptPageRequestedFlag.ToString & "</SeparateReceiptPage>")

        'ALTERNATE_SHIP_FROM_ZIP - displayed as the COLLECTION ZIP CODE on the label
        TheTransaction.SB.Append("<POZipCode>" & _EscapeXml(TheShippingTransaction.AlternateShipFromZipCode) & "</POZipCode>")

        'LABEL_IMAGE - format of the label image
        TheTransaction.SB.Append("<ImageType>" & TheShippingTransaction.LabelImageType.ToString & "</ImageType>")

        'LABEL_DATE - only sent when a post date has been entered
        If TheShippingTransaction.HasPostDateLabelDateBeenEntered Then
            TheTransaction.SB.Append("<LabelDate>" & TheShippingTransaction.FormatPostDateLabel & "</LabelDate>")
        End If

        TheTransaction.SB.Append("<CustomerRefNo>" & _EscapeXml(TheShippingTransaction.CustomerReferenceNumber) & "</CustomerRefNo>")


        'SenderEmailFriendlyName - the name the end-user wants the sender's name to be in the email
        'that is sent to the recipient of the package
        If TheShippingTransaction.SenderEmailFriendlyName <> "" Then
            TheTransaction.SB.Append("<SenderName>" & _EscapeXml(TheShippingTransaction.SenderEmailFriendlyName) & "</SenderName>")
        End If

        'SenderEmailAddress - the email address the end-user wants USPS to use as the
        'sender email
        If TheShippingTransaction.SenderEmailAddress <> "" Then
            TheTransaction.SB.Append("<SenderEMail>" & _EscapeXml(TheShippingTransaction.SenderEmailAddress) & "</SenderEMail>")
        End If

        'ReceipientEmailFriendlyName - the name that USPS uses to address the
        'recipient of the package in the email
        If TheShippingTransaction.ReceipientEmailFriendlyName <> "" Then
            TheTransaction.SB.Append("<RecipientName>" & _EscapeXml(TheShippingTransaction.ReceipientEmailFriendlyName) & "</RecipientName>")
        End If

        'RecipientEmailAddress - the email address of the recipient of the package
        If TheShippingTransaction.RecipientEmailAddress <> "" Then
            TheTransaction.SB.Append("<RecipientEMail>" & _EscapeXml(TheShippingTransaction.RecipientEmailAddress) & "</RecipientEMail>")
        End If

        'Finished creating the XML Document
        TheTransaction.SB.Append("</" & ElementName & "Request" & ">")
    End Sub

    ''' <summary>
    ''' Runs only when no error has been flagged so far, so it must come after
    ''' _ExtractErrorInResponse. ElementName must be the name _BuildXMLRequest chose, because
    ''' every XPath below is "//" &amp; ElementName &amp; "Response/&lt;child&gt;".
    ''' </summary>
    Private Sub _BuildResponse(ByVal Transaction As TransactionState, ByRef ElementName As String, ByRef LabelResponse As USPSLabelResponse, ByVal TheShippingTransaction As USPSShippingTransaction)
        If Transaction.IsError = False Then
            'Create a new response object
            LabelResponse = New USPSLabelResponse

            Try
                LabelResponse._labelImageType = TheShippingTransaction.LabelImageType

                ' The "returned" flag follows the requested image type. It is set even if the
                ' response holds no EMLabel element.
                If LabelResponse._labelImageType = USPSExpressMailService.ImageTypes.PDF Then
                    LabelResponse._pdfLabelImageResponse._PDFImageReturned = True
                ElseIf LabelResponse._labelImageType = USPSExpressMailService.ImageTypes.GIF Then
                    LabelResponse._graphicLabelImageResponse._GraphicImageReturned = True
                End If

                '-----------------------------------------
                ' EXTRACT THE TRACKING NUMBER FROM THE RESPONSE XML DOCUMENT
                '-----------------------------------------
                If Transaction.XMLResponse.SelectNodes("//" & ElementName & "Response/" & "EMConfirmationNumber").Count <> 0 Then
                    LabelResponse._trackingNumber = Transaction.XMLResponse.SelectSingleNode("//" & ElementName & "Response/" & "EMConfirmationNumber").InnerText.Trim
                End If

                '-----------------------------------------
                ' EXTRACT DOMESTIC LABEL IMAGE FROM THE RESPONSE XML DOCUMENT
                '-----------------------------------------
                If Transaction.XMLResponse.SelectNodes("//" & ElementName & "Response/" & "EMLabel").Count <> 0 Then
                    If LabelResponse._labelImageType = USPSExpressMailService.ImageTypes.PDF Then
                        LabelResponse._pdfLabelImageResponse._PDFImage = Convert.FromBase64String(Transaction.XMLResponse.SelectSingleNode("//" & ElementName & "Response/" & "EMLabel").InnerText)
                    ElseIf LabelResponse._labelImageType = USPSExpressMailService.ImageTypes.GIF Then
                        ' Image.FromStream needs its stream to stay open for as long as the
                        ' Image is used. That is why the MemoryStream is not wrapped in Using
                        ' or disposed here. The same applies to the receipt image below.
                        LabelResponse._graphicLabelImageResponse._Image = System.Drawing.Image.FromStream(New System.IO.MemoryStream(Convert.FromBase64String(Transaction.XMLResponse.SelectSingleNode("//" & ElementName & "Response/" & "EMLabel").InnerText)))
                    End If
                End If

                '-----------------------------------------
                ' EXTRACT THE CONSIGNEE LAST NAME FROM THE RESPONSE XML DOCUMENT
                '-----------------------------------------
                If Transaction.XMLResponse.SelectNodes("//" & ElementName & "Response/" & "ToLastName").Count <> 0 Then
                    LabelResponse._consigneeAddress.LastName = Transaction.XMLResponse.SelectSingleNode("//" & ElementName & "Response/" & "ToLastName").InnerText.Trim
                End If

                '-----------------------------------------
                ' EXTRACT THE CONSIGNEE FIRST NAME FROM THE RESPONSE XML DOCUMENT
                '-----------------------------------------
                If Transaction.XMLResponse.SelectNodes("//" & ElementName & "Response/" & "ToFirstName").Count <> 0 Then
                    LabelResponse._consigneeAddress.FirstName = Transaction.XMLResponse.SelectSingleNode("//" & ElementName & "Response/" & "ToFirstName").InnerText.Trim
                End If

                '-----------------------------------------
                ' EXTRACT THE CONSIGNEE FIRM FROM THE RESPONSE XML DOCUMENT
                '-----------------------------------------
                If Transaction.XMLResponse.SelectNodes("//" & ElementName & "Response/" & "ToFirm").Count <> 0 Then
                    LabelResponse._consigneeAddress.Company = Transaction.XMLResponse.SelectSingleNode("//" & ElementName & "Response/" & "ToFirm").InnerText.Trim
                End If

                '-----------------------------------------
                ' EXTRACT THE CONSIGNEE ADDRESS 1 FROM THE RESPONSE XML DOCUMENT
                '-----------------------------------------
                If Transaction.XMLResponse.SelectNodes("//" & ElementName & "Response/" & "ToAddress1").Count <> 0 Then
                    LabelResponse._consigneeAddress.SuiteOrApartment = Transaction.XMLResponse.SelectSingleNode("//" & ElementName & "Response/" & "ToAddress1").InnerText.Trim
                End If


                '-----------------------------------------
                ' EXTRACT THE CONSIGNEE ADDRESS 2 FROM THE RESPONSE XML DOCUMENT
                '-----------------------------------------
                If Transaction.XMLResponse.SelectNodes("//" & ElementName & "Response/" & "ToAddress2").Count <> 0 Then
                    LabelResponse._consigneeAddress.StreetAddress = Transaction.XMLResponse.SelectSingleNode("//" & ElementName & "Response/" & "ToAddress2").InnerText.Trim
                End If


                '-----------------------------------------
                ' EXTRACT THE CONSIGNEE CITY FROM THE RESPONSE XML DOCUMENT
                '-----------------------------------------
                If Transaction.XMLResponse.SelectNodes("//" & ElementName & "Response/" & "ToCity").Count <> 0 Then
                    LabelResponse._consigneeAddress.City = Transaction.XMLResponse.SelectSingleNode("//" & ElementName & "Response/" & "ToCity").InnerText.Trim
                End If

                '-----------------------------------------
                ' EXTRACT THE CONSIGNEE STATE FROM THE RESPONSE XML DOCUMENT
                '-----------------------------------------
                If Transaction.XMLResponse.SelectNodes("//" & ElementName & "Response/" & "ToState").Count <> 0 Then
                    LabelResponse._consigneeAddress.State = Transaction.XMLResponse.SelectSingleNode("//" & ElementName & "Response/" & "ToState").InnerText.Trim
                End If

                '-----------------------------------------
                ' EXTRACT THE CONSIGNEE ZIP CODE FIVE FROM THE RESPONSE XML DOCUMENT
                '-----------------------------------------
                If Transaction.XMLResponse.SelectNodes("//" & ElementName & "Response/" & "ToZip5").Count <> 0 Then
                    LabelResponse._consigneeAddress.Zip5 = Transaction.XMLResponse.SelectSingleNode("//" & ElementName & "Response/" & "ToZip5").InnerText.Trim
                End If

                '-----------------------------------------
                ' EXTRACT THE CONSIGNEE ZIP CODE FOUR FROM THE RESPONSE XML DOCUMENT
                '-----------------------------------------
                If Transaction.XMLResponse.SelectNodes("//" & ElementName & "Response/" & "ToZip4").Count <> 0 Then
                    LabelResponse._consigneeAddress.Zip4 = Transaction.XMLResponse.SelectSingleNode("//" & ElementName & "Response/" & "ToZip4").InnerText.Trim
                End If


                '-----------------------------------------
                ' EXTRACT THE POSTAGE FROM THE RESPONSE XML DOCUMENT
                '-----------------------------------------
                If Transaction.XMLResponse.SelectNodes("//" & ElementName & "Response/" & "Postage").Count <> 0 Then
                    ' USPS writes the postage with a dot, whatever the culture here.
                    LabelResponse._postageAmount = Decimal.Parse(Transaction.XMLResponse.SelectSingleNode("//" & ElementName & "Response/" & "Postage").InnerText, Globalization.CultureInfo.InvariantCulture)
                End If

                '-----------------------------------------
                ' EXTRACT THE CUSTOMER RECEIPT IMAGE FROM THE RESPONSE XML DOCUMENT
                ' THE CUSTOMER RECEIPT IS AN OPTION
                '-----------------------------------------
                If Transaction.XMLResponse.SelectNodes("//" & ElementName & "Response/" & "EMReceipt").Count <> 0 Then
                    If LabelResponse._labelImageType = USPSExpressMailService.ImageTypes.PDF Then
                        LabelResponse._pdfLabelImageResponse._ReceiptImageReturned = True
                        LabelResponse._pdfLabelImageResponse._ReceiptPDFImage = Convert.FromBase64String(Transaction.XMLResponse.SelectSingleNode("//" & ElementName & "Response/" & "EMReceipt").InnerText)
                    ElseIf LabelResponse._labelImageType = USPSExpressMailService.ImageTypes.GIF Then
                        LabelResponse._graphicLabelImageResponse._ReceiptImageReturned = True
                        LabelResponse._graphicLabelImageResponse._Receipt = System.Drawing.Image.FromStream(New System.IO.MemoryStream(Convert.FromBase64String(Transaction.XMLResponse.SelectSingleNode("//" & ElementName & "Response/" & "EMReceipt").InnerText)))
                    End If
                End If

            Catch ex As Exception
                Transaction.IsError = True
                Transaction.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM USPS"
            End Try
        End If
    End Sub

    Private Sub _ExtractErrorInResponse(ByVal Transaction As TransactionState)
        If Transaction.IsError = False Then
            ' "./Error" is evaluated from the document node, so it matches only a root element
            ' named Error. When several Description nodes exist, the first one is used.
            If Transaction.XMLResponse.SelectNodes("./Error").Count <> 0 Then
                Transaction.IsError = True

                ' PARSE ERRORS OUT OF RESPONSE IF THERE IS ANY
                If Transaction.XMLResponse.SelectNodes("./Error/Description").Count = 0 Then
                    Transaction.TransactionErrorMessage = "THERE WAS AN ERROR, BUT NO DESCRIPTION CAN BE FOUND"
                Else
                    Transaction.TransactionErrorMessage = Transaction.XMLResponse.SelectSingleNode("./Error/Description").InnerText
                End If
            End If
        End If
    End Sub

End Class
