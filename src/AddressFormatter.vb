''' <summary>
''' Shared input rules (ZIP codes, e-mail addresses, characters the request cannot carry), the
''' connection settings and the transport that sends a request to the USPS service.
''' </summary>
Friend Class AddressFormatter

    ''' <summary>
    ''' Connect and receive timeout, shared by every service instance. Starts at 30 seconds.
    ''' </summary>
    Friend Shared ConnectionReceiveTimeoutInMilleseconds As Integer = 30000
    Friend Shared ProxyInformation As New ProxySettings

    Friend Class ProxySettings
        Friend ProxyEnabled As Boolean = False
        Friend ProxyAddress As String = ""
        Friend ProxyPort As Integer = 0
        Friend ProxyID As String = ""
        Friend ProxyPassword As String = ""
        Friend ProxyDomain As String = ""
    End Class

    ''' <summary>
    ''' Strips in place the control characters that the XML request cannot carry. Nothing
    ''' stays Nothing.
    ''' </summary>
    Friend Shared Sub Sanitize(ByRef Value As String)
        If Not IsNothing(Value) Then
            Value = System.Text.RegularExpressions.Regex.Replace(Value, "\p{Cc}", "")
        End If
    End Sub

    '***ZIP rules, tested on the value as given (no trimming)
    Friend Shared Function TestZip9(ByVal ZipCode As String) As Boolean
        Return ZipCode Like "#####-####"
    End Function

    Friend Shared Function TestZip5and4(ByVal ZipCode As String) As Boolean
        Return ZipCode Like "#########"
    End Function

    Friend Shared Function TestZip5(ByVal ZipCode As String) As Boolean
        Return ZipCode Like "#####"
    End Function

    Friend Shared Function TestZip4(ByVal ZipCode As String) As Boolean
        Return ZipCode Like "####"
    End Function

    Friend Shared Function GetCharZip5(ByVal ZipCode As String) As String
        Return ZipCode.Substring(0, 5)
    End Function

    Friend Shared Function GetCharZip4(ByVal ZipCode As String) As String
        Return ZipCode.Substring(0, 4)
    End Function

    ''' <summary>
    ''' One @, a local part, a dotted domain with no empty label, and no spaces.
    ''' </summary>
    Friend Shared Function isEmail(ByVal EmailAddress As String) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(EmailAddress, "^[^@\s]+@[^@\s.]+(\.[^@\s.]+)+$")
    End Function

    Friend Shared Function FormatEmailAddress(ByVal EmailAddress As String) As String
        Return EmailAddress.Trim.ToLower
    End Function

    Friend Shared Function GetAssemblyVersion() As String
        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
    End Function

    ''' <summary>
    ''' SB holds the service URL followed by the raw XML after "XML=". The XML is URL-encoded
    ''' and sent as an HTTP GET; the reply is loaded into Transaction.XMLResponse.
    ''' </summary>
    Friend Shared Sub SendAndReceiveData(ByVal Transaction As TransactionState)
        Dim RequestText As String = Transaction.SB.ToString
        Dim XmlStart As Integer = RequestText.IndexOf("XML=") + 4
        Dim Url As String = RequestText.Substring(0, XmlStart) & Uri.EscapeDataString(RequestText.Substring(XmlStart))

        Try
            Dim Request As HttpWebRequest = CType(WebRequest.Create(Url), HttpWebRequest)
            Request.Method = "GET"
            Request.Timeout = ConnectionReceiveTimeoutInMilleseconds
            Request.ReadWriteTimeout = ConnectionReceiveTimeoutInMilleseconds
            If ProxyInformation.ProxyEnabled Then
                Request.Proxy = New WebProxy(ProxyInformation.ProxyAddress, ProxyInformation.ProxyPort)
                If ProxyInformation.ProxyID <> "" Then
                    Request.Proxy.Credentials = New NetworkCredential(ProxyInformation.ProxyID, ProxyInformation.ProxyPassword, ProxyInformation.ProxyDomain)
                End If
            End If

            Using Response As WebResponse = Request.GetResponse, Reader As New System.IO.StreamReader(Response.GetResponseStream)
                Transaction.XMLResponse.LoadXml(Reader.ReadToEnd)
            End Using
        Catch ex As XmlException
            Transaction.IsError = True
            Transaction.TransactionErrorMessage = "INVALID RESPONSE FROM USPS"
        Catch ex As Exception
            Transaction.IsError = True
            Transaction.TransactionErrorMessage = "UNABLE TO CONNECT TO USPS"
        End Try
    End Sub

End Class
