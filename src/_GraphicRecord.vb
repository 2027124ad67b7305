''' <summary>
''' The GIF label and receipt images of a USPSLabelResponse.
''' </summary>
<Serializable()> Public Class _GraphicRecord
    ''' <summary>
    ''' These fields are Friend, so only the library fills them from the reply; when the reply
    ''' carries no GIF, as with image type None, the flag stays False and Image stays Nothing.
    ''' </summary>
    Friend _GraphicImageReturned As Boolean = False
    Friend _Image As System.Drawing.Image
    ''' <summary>
    ''' PrinterManager prints Receipt as a second page only when this flag is True.
    ''' </summary>
    Friend _ReceiptImageReturned As Boolean = False
    Friend _Receipt As System.Drawing.Image

    Public ReadOnly Property GraphicImageReturned() As Boolean
        Get
            Return _GraphicImageReturned
        End Get
    End Property

    Public ReadOnly Property Image() As System.Drawing.Image
        Get
            Return _Image
        End Get
    End Property

    Public ReadOnly Property ReceiptImageReturned() As Boolean
        Get
            Return _ReceiptImageReturned
        End Get
    End Property

    Public ReadOnly Property Receipt() As System.Drawing.Image
        Get
            Return _Receipt
        End Get
    End Property
End Class
