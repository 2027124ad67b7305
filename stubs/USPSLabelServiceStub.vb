'----------------------------------------------------------------------
' STAND-IN for the USPS label web service (secure.shippingapis.com, API ExpressMailLabel and
' ExpressMailLabelCertify, and testing.shippingapis.com), which can't be reached here.
' It listens on 127.0.0.1 as the HTTP proxy that the component's proxy settings point at:
' it answers "GET http://testing.shippingapis.com/..." itself, and "CONNECT
' secure.shippingapis.com:443" with TLS on the certificate that start.sh makes. It checks the
' request, numbers the label, computes the postage from its own rate table and draws the label
' (a GIF or a small PDF) and the receipt.
' Usage: USPSLabelServiceStub.exe PORT CERTIFICATE.pfx
'----------------------------------------------------------------------
Module USPSLabelServiceStub
    Private _Certificate As System.Security.Cryptography.X509Certificates.X509Certificate2
    ''' <summary>
    ''' Tracking numbers come from this counter, seeded from the clock's seconds and raised once per
    ''' label with Interlocked.Increment, so they are unique only within one run of the stub, unlike
    ''' the real service, which assigns its own.
    ''' </summary>
    Private _LastNumber As Long = DateTime.UtcNow.Ticks \ 10000000 Mod 100000000
    Private Const FLAT_RATE As Decimal = 13.65D
    ' Postage for 1 to 5 pounds, then PER_POUND for each pound over 5.
    Private ReadOnly _Rates As Decimal() = {13.65D, 17.85D, 21.05D, 24.1D, 27.15D}
    Private Const PER_POUND As Decimal = 3.05D

    Sub Main(ByVal args As String())
        _Certificate = New System.Security.Cryptography.X509Certificates.X509Certificate2(args(1), "")
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Listener.Start()
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient
            Threading.ThreadPool.QueueUserWorkItem(Sub() _Serve(Client))
        Loop
    End Sub

    Private Sub _Serve(ByVal Client As TcpClient)
        Try
            Using Client
                Dim Stream As IO.Stream = Client.GetStream
                Dim Target As String = _ReadHead(Stream).Split(" "c)(1)
                If Target = "secure.shippingapis.com:443" Then
                    _Write(Stream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    Dim Tls As New Net.Security.SslStream(Stream)
                    Tls.AuthenticateAsServer(_Certificate)
                    Stream = Tls
                    Target = _ReadHead(Stream).Split(" "c)(1)
                End If
                Dim Api As String = "", Xml As String = ""
                For Each Pair As String In Target.Substring(Target.IndexOf("?") + 1).Split("&"c)
                    If Pair.StartsWith("API=") Then Api = Uri.UnescapeDataString(Pair.Substring(4))
                    If Pair.StartsWith("XML=") Then Xml = Uri.UnescapeDataString(Pair.Substring(4))
                Next
                Dim Body As Byte() = Text.Encoding.UTF8.GetBytes(_Answer(Api, Xml))
                _Write(Stream, "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf & "Content-Length: " & Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                Stream.Write(Body, 0, Body.Length)
                Stream.Flush()
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>Reads an HTTP head up to its empty line and returns its first line.</summary>
    Private Function _ReadHead(ByVal Stream As IO.Stream) As String
        Dim Head As New Text.StringBuilder
        Do Until Head.ToString.EndsWith(vbCrLf & vbCrLf)
            Dim b As Integer = Stream.ReadByte
            If b < 0 Then Throw New IO.EndOfStreamException("connection closed in the request head")
            Head.Append(ChrW(b))
        Loop
        Return Head.ToString.Split({vbCrLf}, StringSplitOptions.None)(0)
    End Function

    Private Sub _Write(ByVal Stream As IO.Stream, ByVal Text As String)
        Dim Bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(Text)
        Stream.Write(Bytes, 0, Bytes.Length)
    End Sub

    Private Function _Error(ByVal Description As String) As String
        Return "<?xml version=""1.0""?><Error><Number>-2147219401</Number><Source>ExpressMailLabel</Source><Description>" & Security.SecurityElement.Escape(Description) & "</Description></Error>"
    End Function

    ''' <summary>Checks one label request and answers it with the label or an Error.</summary>
    Private Function _Answer(ByVal Api As String, ByVal Xml As String) As String
        Dim Doc As New XmlDocument
        Try
            Doc.LoadXml(Xml)
        Catch ex As XmlException
            Return _Error("XML Syntax Error: the request could not be parsed.")
        End Try
        If Api <> "ExpressMailLabel" AndAlso Api <> "ExpressMailLabelCertify" OrElse Doc.DocumentElement.Name <> Api & "Request" Then
            Return _Error("API Authorization failure. " & Doc.DocumentElement.Name & " is not a valid request for API " & Api & ".")
        End If
        If Doc.DocumentElement.GetAttribute("USERID") = "" Then Return _Error("Missing value for USERID.")
        Dim Read As Func(Of String, String) = Function(Name) If(Doc.DocumentElement(Name)?.InnerText, "").Trim

        For Each Side As String In {"From", "To"}
            If Read(Side & "FirstName") & Read(Side & "LastName") & Read(Side & "Firm") = "" Then Return _Error("Missing value for " & Side & " name or firm.")
            For Each Field As String In {"Address2", "City", "State"}
                If Read(Side & Field) = "" Then Return _Error("Missing value for " & Side & Field & ".")
            Next
            If Not Read(Side & "Zip5") Like "#####" Then Return _Error("Invalid value for " & Side & "Zip5.")
        Next

        Dim FlatRate As Boolean = Read("FlatRate").ToUpper = "TRUE"
        Dim Ounces As Integer = 0
        If Not FlatRate AndAlso Not (Integer.TryParse(Read("WeightInOunces"), Ounces) AndAlso Ounces > 0) Then
            Return _Error("Missing value for WeightInOunces.")
        End If
        Dim ImageType As String = Read("ImageType").ToUpper
        If Array.IndexOf({"GIF", "PDF", "NONE"}, ImageType) < 0 Then Return _Error("Invalid value for ImageType.")
        If Not IsNothing(Doc.DocumentElement("LabelDate")) AndAlso Not Date.TryParseExact(Read("LabelDate"), "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Nothing) Then
            Return _Error("Invalid value for LabelDate.")
        End If

        Dim Pounds As Integer = CInt(Math.Ceiling(Ounces / 16))
        ' Postage is taken from this fixed table, not from live USPS rates: 37 ounces rounds up to
        ' 3 pounds and gives 21.05, and 100 ounces gives 7 pounds, so 27.15 + 2 × 3.05 = 33.25. A
        ' flat-rate request is checked first, so a zero weight never reaches _Rates(-1).
        Dim Postage As Decimal = If(FlatRate, FLAT_RATE, If(Pounds <= 5, _Rates(Pounds - 1), _Rates(4) + (Pounds - 5) * PER_POUND))
        Dim Number As String = "EO" & (Threading.Interlocked.Increment(_LastNumber) Mod 1000000000).ToString("D9") & "US"

        Dim Reply As New Text.StringBuilder("<?xml version=""1.0""?><" & Api & "Response>")
        Dim Add As Action(Of String, String) = Sub(Name, Value) Reply.Append("<" & Name & ">" & Security.SecurityElement.Escape(Value) & "</" & Name & ">")
        Add("EMConfirmationNumber", Number)
        Add("Postage", Postage.ToString("0.00", Globalization.CultureInfo.InvariantCulture))
        For Each Field As String In {"FirstName", "LastName", "Firm", "Address1", "Address2", "City", "State", "Zip5", "Zip4"}
            Add("To" & Field, If(Read("StandardizeAddress").ToUpper = "TRUE", Read("To" & Field).ToUpper, Read("To" & Field)))
        Next

        Dim Lines As New List(Of String) From {
            "FROM: " & (Read("FromFirstName") & " " & Read("FromLastName") & " " & Read("FromFirm")).Trim,
            Read("FromAddress1") & " " & Read("FromAddress2"),
            Read("FromCity") & " " & Read("FromState") & " " & Read("FromZip5"),
            "TO: " & (Read("ToFirstName") & " " & Read("ToLastName") & " " & Read("ToFirm")).Trim,
            Read("ToAddress1") & " " & Read("ToAddress2"),
            Read("ToCity") & " " & Read("ToState") & " " & Read("ToZip5") & " " & Read("ToZip4"),
            "WEIGHT: " & If(FlatRate, "FLAT RATE", (Ounces \ 16) & " LB " & (Ounces Mod 16) & " OZ"),
            "POSTAGE: $" & Postage.ToString("0.00", Globalization.CultureInfo.InvariantCulture),
            "EXPRESS MAIL " & Number,
            "COLLECTION ZIP: " & If(Read("POZipCode") = "", Read("FromZip5"), Read("POZipCode"))}
        If ImageType <> "NONE" Then
            Add("EMLabel", _Image(ImageType, "USPS EXPRESS MAIL LABEL", Lines))
            If Read("SeparateReceiptPage").ToUpper = "TRUE" Then Add("EMReceipt", _Image(ImageType, "CUSTOMER RECEIPT", Lines))
        End If
        Return Reply.Append("</" & Api & "Response>").ToString
    End Function

    ''' <summary>The page as Base64 of a GIF drawn with System.Drawing or of a one-page PDF.</summary>
    Private Function _Image(ByVal ImageType As String, ByVal Title As String, ByVal Lines As List(Of String)) As String
        Dim Page As New List(Of String) From {Title}
        Page.AddRange(Lines)
        If ImageType = "PDF" Then Return Convert.ToBase64String(_Pdf(Page))
        Using Picture As New Drawing.Bitmap(600, 40 + 24 * Page.Count), Graphics As Drawing.Graphics = Drawing.Graphics.FromImage(Picture),
              Font As New Drawing.Font(Drawing.FontFamily.GenericSansSerif, 12), Stream As New IO.MemoryStream
            Graphics.Clear(Drawing.Color.White)
            For i As Integer = 0 To Page.Count - 1
                Graphics.DrawString(Page(i), Font, Drawing.Brushes.Black, 20, 20 + 24 * i)
            Next
            Picture.Save(Stream, Drawing.Imaging.ImageFormat.Gif)
            Return Convert.ToBase64String(Stream.ToArray)
        End Using
    End Function

    ''' <summary>A one-page PDF with the lines in Helvetica, written by hand.</summary>
    Private Function _Pdf(ByVal Lines As List(Of String)) As Byte()
        Dim Content As New Text.StringBuilder("BT /F1 11 Tf 16 TL 30 400 Td")
        For Each Line As String In Lines
            Content.Append(" (" & Line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj T*")
        Next
        Content.Append(" ET")
        Dim Objects As String() = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 432 432] /Resources << /Font << /F1 5 0 R >> >> /Contents 4 0 R >>",
            "<< /Length " & Content.Length & " >>" & vbLf & "stream" & vbLf & Content.ToString & vbLf & "endstream",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
        Dim Pdf As New Text.StringBuilder("%PDF-1.4" & vbLf)
        Dim Offsets As New List(Of Integer)
        For i As Integer = 0 To Objects.Length - 1
            Offsets.Add(Pdf.Length)
            Pdf.Append((i + 1) & " 0 obj" & vbLf & Objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim XrefStart As Integer = Pdf.Length
        Pdf.Append("xref" & vbLf & "0 " & (Objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each Offset As Integer In Offsets
            Pdf.Append(Offset.ToString("D10") & " 00000 n " & vbLf)
        Next
        Pdf.Append("trailer" & vbLf & "<< /Size " & (Objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & XrefStart & vbLf & "%%EOF" & vbLf)
        Return Text.Encoding.GetEncoding(28591).GetBytes(Pdf.ToString)
    End Function
End Module
