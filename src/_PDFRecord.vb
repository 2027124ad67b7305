''' <summary>
''' The PDF label and receipt documents of a USPSLabelResponse, as bytes.
''' </summary>
<Serializable()> Public Class _PDFRecord
    ''' <summary>
    ''' These fields are Friend, so only the library fills them; with no PDF in the reply the flags
    ''' stay False and the arrays Nothing, which is why Example checks PDFImage before saving.
    ''' </summary>
    Friend _PDFImageReturned As Boolean = False
    Friend _PDFImage As Byte()
    ''' <summary>
    ''' A PDF request without a separate receipt page leaves this False, as the certify test checks.
    ''' </summary>
    Friend _ReceiptImageReturned As Boolean = False
    Friend _ReceiptPDFImage As Byte()

    Public ReadOnly Property PDFImageReturned() As Boolean
        Get
            Return _PDFImageReturned
        End Get
    End Property

    Public ReadOnly Property PDFImage() As Byte()
        Get
            Return _PDFImage
        End Get
    End Property

    Public ReadOnly Property ReceiptImageReturned() As Boolean
        Get
            Return _ReceiptImageReturned
        End Get
    End Property

    Public ReadOnly Property ReceiptPDFImage() As Byte()
        Get
            Return _ReceiptPDFImage
        End Get
    End Property
End Class
