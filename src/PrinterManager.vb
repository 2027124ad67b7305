''' <summary>
''' Keeps the assigned printer and prints GIF labels on it. "" means no printer is assigned.
''' </summary>
Friend Class PrinterManager
    Private _AssignedPrinter As String = ""

    Friend Property AssignedPrinter() As String
        Get
            Return _AssignedPrinter
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _AssignedPrinter = Value.Trim
            End If
        End Set
    End Property

    Friend ReadOnly Property GetAssignedPrinterName() As String
        Get
            Return _AssignedPrinter
        End Get
    End Property

    Friend ReadOnly Property IsPrinterAssigned() As Boolean
        Get
            Return _AssignedPrinter <> ""
        End Get
    End Property

    ''' <summary>
    ''' True when the assigned printer is one of the installed printers.
    ''' </summary>
    Friend ReadOnly Property IsAssignedPrinterValid() As Boolean
        Get
            Return IsPrinterAssigned AndAlso Array.IndexOf(_GetListOfAvailablePrinters(), _AssignedPrinter) >= 0
        End Get
    End Property

    Friend Function _GetListOfAvailablePrinters() As String()
        Dim Printers As New List(Of String)
        For Each PrinterName As String In PrinterSettings.InstalledPrinters
            Printers.Add(PrinterName)
        Next
        Return Printers.ToArray
    End Function

    ''' <summary>
    ''' Prints the GIF label fitted to the page, and the receipt on a second page when one was
    ''' returned. Runs the same protection check as the label requests.
    ''' </summary>
    Friend Function _PrintGraphicLabelImage(ByVal LabelResponse As USPSLabelResponse, ByRef ErrorMessage As String, ByVal TheDLLProtectionInstance As DllUnlocker) As Boolean
        TheDLLProtectionInstance.LockDLLIfProtectionHasBeenRemoved()

        If Not TheDLLProtectionInstance.IsDLLUnlocked Then
            ErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
        ElseIf IsNothing(LabelResponse) OrElse IsNothing(LabelResponse.GraphicLabelImageResponse.Image) Then
            ErrorMessage = "NO GRAPHIC LABEL IMAGE TO PRINT"
        ElseIf Not IsPrinterAssigned Then
            ErrorMessage = "NO PRINTER HAS BEEN ASSIGNED"
        ElseIf Not IsAssignedPrinterValid Then
            ErrorMessage = "ASSIGNED PRINTER IS NOT VALID"
        Else
            Dim Pages As New Queue(Of System.Drawing.Image)
            Pages.Enqueue(LabelResponse.GraphicLabelImageResponse.Image)
            If LabelResponse.GraphicLabelImageResponse.ReceiptImageReturned Then
                Pages.Enqueue(LabelResponse.GraphicLabelImageResponse.Receipt)
            End If

            Try
                Using Document As New PrintDocument
                    Document.PrinterSettings.PrinterName = _AssignedPrinter
                    AddHandler Document.PrintPage, Sub(sender As Object, e As PrintPageEventArgs)
                                                       _DrawFitted(e.Graphics, Pages.Dequeue, e.MarginBounds)
                                                       e.HasMorePages = Pages.Count > 0
                                                   End Sub
                    Document.Print()
                End Using
                Return True
            Catch ex As Exception
                ErrorMessage = "ERROR PRINTING LABEL IMAGE"
            End Try
        End If

        Return False
    End Function

    ''' <summary>
    ''' Draws the image as large as Bounds allows, keeping its proportions.
    ''' </summary>
    Private Sub _DrawFitted(ByVal Graphics As System.Drawing.Graphics, ByVal Image As System.Drawing.Image, ByVal Bounds As System.Drawing.Rectangle)
        Dim Scale As Single = Math.Min(CSng(Bounds.Width / Image.Width), CSng(Bounds.Height / Image.Height))
        Graphics.DrawImage(Image, Bounds.X, Bounds.Y, Image.Width * Scale, Image.Height * Scale)
    End Sub
End Class
