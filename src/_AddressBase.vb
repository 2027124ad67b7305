'----------------------------------------------------------------------
'Description  : Master address class.
'----------------------------------------------------------------------
Public Class _AddressBase

    '-------------PRIVATE MEMBER VARIABLES FOR THIS CLASS
    Private _strStreetAddress As String = ""
    ''' <summary>
    ''' Fields start as "" so getters return an empty string, not Nothing, before a value is set.
    ''' </summary>
    Private _strSuiteOrApartment As String = ""
    Private _strCity As String = ""
    Private _strState As String = ""
    Private _strZip5 As String = ""
    Private _strZip4 As String = ""
    Private _strCompany As String = ""
    Private _strFirstName As String = ""
    Private _strLastName As String = ""
    Private _strPhoneNumber As String = ""

    '------------INTERNAL METHODS FOR THIS CLASS
    Friend Sub NormalizeFields()
        ' Applies the same Sanitize to every field except the phone number, including both ZIP
        ' parts.
        USPSExpressMailTool.AddressFormatter.Sanitize(_strStreetAddress)
        USPSExpressMailTool.AddressFormatter.Sanitize(_strSuiteOrApartment)
        USPSExpressMailTool.AddressFormatter.Sanitize(_strCity)
        USPSExpressMailTool.AddressFormatter.Sanitize(_strState)
        USPSExpressMailTool.AddressFormatter.Sanitize(_strCompany)
        USPSExpressMailTool.AddressFormatter.Sanitize(_strFirstName)
        USPSExpressMailTool.AddressFormatter.Sanitize(_strLastName)
        USPSExpressMailTool.AddressFormatter.Sanitize(_strZip5)
        USPSExpressMailTool.AddressFormatter.Sanitize(_strZip4)
        '-----Should not have to sanitize the phone number
        '-----since we only save the Digits.
    End Sub

    '*******************************************************************
    '***Private function that checks string @f and keeps only digits
    '***returns the string value thats left
    Private Function _CheckDigits(ByVal f As String) As String
        Dim strValue As String = ""
        Dim intControl As Integer

        ' f must not be Nothing, because f.Length would fail; the PhoneNumber setter checks before
        ' calling.
        For intControl = 0 To f.Length - 1
            ' Char.IsDigit accepts any Unicode decimal digit, not only 0 through 9.
            If Char.IsDigit(f.Chars(intControl)) Then
                strValue &= f.Chars(intControl)
            End If
        Next
        ' Returns "" when f contains no digits.
        Return strValue
    End Function

    '*******************************************************************
    '***Public property to set or get phone number value
    Public Property PhoneNumber() As String
        Get
            Return _strPhoneNumber
        End Get
        Set(ByVal Value As String)
            ' Assigning Nothing is ignored and the previous value stays; the same applies to every
            ' setter in this class.
            If Not IsNothing(Value) Then
                ' Keeps digits only, so "(555) 123-4567" is stored as "5551234567".
                _strPhoneNumber = _CheckDigits(Value.Trim)
            End If
        End Set

    End Property

    '*******************************************************************
    '***Public property to set or get the last name value
    Public Property LastName() As String
        Get
            Return _strLastName
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                ' Names and company are trimmed but keep their case, unlike the address lines,
                ' which are upper-cased.
                _strLastName = Value.Trim
            End If
        End Set
    End Property

    '*******************************************************************
    '***Public property to set or get the first name value
    Public Property FirstName() As String
        Get
            Return _strFirstName
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _strFirstName = Value.Trim
            End If
        End Set
    End Property

    '*******************************************************************
    '***Public property to set or get the company value
    Public Property Company() As String
        Get
            Return _strCompany
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _strCompany = Value.Trim
            End If
        End Set
    End Property

    '*******************************************************************
    '***Private function original zip string @f and returns separates 5 and
    '  4 digit zip code values to variables @z5 and @z4 (bool value @z5Ext
    '  denotes whether zip code property is 5 or 4 code
    Private Sub _FormatZipCode(ByRef f As String, ByRef z5 As String, ByRef z4 As String, ByVal z5Ext As Boolean)
        ' A nine-digit ZIP with a separator at index 5 fills both parts, whichever property
        ' was set; "12345-6789" gives "6789" as the four-digit part.
        If USPSExpressMailTool.AddressFormatter.TestZip9(f) Then
            z5 = USPSExpressMailTool.AddressFormatter.GetCharZip5(f)
            z4 = f.Substring(6, 4)
        ElseIf USPSExpressMailTool.AddressFormatter.TestZip5and4(f) Then
            z5 = USPSExpressMailTool.AddressFormatter.GetCharZip5(f)
            ' Nine digits with no separator split at index 5, so "123456789" gives "6789".
            z4 = f.Substring(5, 4)
        ElseIf z5Ext = False Then
            If USPSExpressMailTool.AddressFormatter.TestZip5(f) Then
                z5 = USPSExpressMailTool.AddressFormatter.GetCharZip5(f)
            Else
                ' Input that matches no pattern is stored trimmed but otherwise unchanged, so Zip5
                ' may hold text that is not five digits.
                z5 = f.Trim
            End If
        ElseIf USPSExpressMailTool.AddressFormatter.TestZip4(f) Then
            z4 = USPSExpressMailTool.AddressFormatter.GetCharZip4(f)
        Else
            ' As with Zip5, unmatched input is kept trimmed rather than rejected.
            z4 = f.Trim
        End If
    End Sub
    '*******************************************************************
    '***Public property Zip5 to set or get the 5 character zip code
    Public Property Zip5() As String
        Get
            Return _strZip5
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                '-Send original zip string, destination 5 and destination
                '-4 strings.  false tells _FormatZipCode sub it's handling Zip5
                _FormatZipCode(Value, _strZip5, _strZip4, False)
            End If
        End Set
    End Property

    '*******************************************************************
    '***Public property Zip4 to set or get the 4 character zip code
    Public Property Zip4() As String
        Get
            Return _strZip4
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                '-Send original zip string, destination 5 and destination
                '-4 strings.  true tells _FormatZipCode sub it's handling Zip4
                _FormatZipCode(Value, _strZip5, _strZip4, True)
            End If
        End Set
    End Property

    '*******************************************************************
    '***Public property State to set or get the 2 character state
    Public Property State() As String
        Get
            Return _strState
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                ' ToUpper follows the current culture's casing rules.
                _strState = Value.ToUpper.Trim
            End If
        End Set
    End Property

    '*******************************************************************
    '***Public property City to set or get the city name
    Public Property City() As String
        Get
            Return _strCity
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _strCity = Value.ToUpper.Trim
            End If
        End Set
    End Property

    '*******************************************************************
    '***Public property to Set or Get the Address Line 2 value
    Public Property SuiteOrApartment() As String
        Get
            Return _strSuiteOrApartment
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _strSuiteOrApartment = Value.ToUpper.Trim
            End If
        End Set
    End Property

    '*******************************************************************
    '***Public property to Set or Get the Street Address (Address Line 1)
    Public Property StreetAddress() As String
        Get
            Return _strStreetAddress
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _strStreetAddress = Value.ToUpper.Trim
            End If
        End Set
    End Property

End Class
