Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

''' <summary>
''' Captures one form as a bitmap and prints it, previews it or sends it to a logbook printer.
''' The options are stored in fields because PrintPage reads them later, so each entry point
''' sets them before it captures.
''' </summary>
Public Class PrintForm : Implements IDisposable

#Region "Win32/GDI32 API"

    ''' <summary>
    ''' Used only when the caption is excluded, to copy the client area out of the form's own
    ''' device context.
    ''' </summary>
    <DllImport("gdi32.dll", EntryPoint:="BitBlt", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function BitBlt( _
      ByVal hdcDest As IntPtr, _
      ByVal nXDest As Integer, _
      ByVal nYDest As Integer, _
      ByVal nWidth As Integer, _
      ByVal nHeight As Integer, _
      ByVal hdcSrc As IntPtr, _
      ByVal nXSrc As Integer, _
      ByVal nYSrc As Integer, _
      ByVal dwRop As Integer _
    ) As Boolean
    End Function

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Only the screenshot is released. GrabScreen calls this before every capture, so the
    ''' instance still works after Dispose.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not IsNothing(formScreenshot) Then
            formScreenshot.Dispose()
        End If
    End Sub
#End Region

#Region "Enums"
    ''' <summary>
    ''' FitToPageIfLarger is 0, so it is also the value of an unset field.
    ''' </summary>
    Public Enum PrintMode_ENUM
        FitToPageIfLarger = 0 'Default value, which produces the same results as FitToPage except that small screens are printed at actual size
        FitToPage
        AsIs
    End Enum

    Public Enum LogbookSeverity_ENUM
        Fatal
        [Error]
        Warning
        Info
    End Enum

    ''' <summary>
    ''' Returns Nothing for a value outside the enum, such as CType(7, LogbookSeverity_ENUM).
    ''' The caller then leaves out the severity element.
    ''' </summary>
    Private Function ToSeverityString(ByVal severity As LogbookSeverity_ENUM) As String
        Select Case severity
            Case LogbookSeverity_ENUM.Fatal
                Return "FATAL"
            Case LogbookSeverity_ENUM.Error
                Return "ERROR"
            Case LogbookSeverity_ENUM.Warning
                Return "WARN"
            Case LogbookSeverity_ENUM.Info
                Return "INFO"
            Case Else
                Return Nothing
        End Select
    End Function
#End Region

#Region "Variables"
    ''' <summary>
    ''' Kept between calls so that the next print dialog opens with the last job's printer and
    ''' options.
    ''' </summary>
    Private myPrinterSettings As PrinterSettings = Nothing
    Friend formScreenshot As Bitmap = Nothing
    Private selectedPrintMode As PrintMode_ENUM = PrintMode_ENUM.FitToPageIfLarger
    Friend invertBlackAndWhiteState As Boolean = False
    Friend includeFormCaption As Boolean = True
    Private formToPrint As Form
#End Region

    ''' <summary>
    ''' Every capture reads this form's size, location and caption, so the form must still exist
    ''' when a print method is called.
    ''' </summary>
    Public Sub New(ByRef frm As System.Windows.Forms.Form)
        formToPrint = frm
    End Sub

    ''' <summary>
    ''' Grabs a screenshot and writes it as an XML string to the specified logbook printer. 
    ''' </summary>
    Public Sub PrintToLogBook(ByVal fullLogbookPrinterName As String,
                  Optional ByVal author As String = Nothing,
                  Optional ByVal severity As LogbookSeverity_ENUM = LogbookSeverity_ENUM.Info,
                  Optional ByVal title As String = Nothing,
                  Optional ByVal logMessage As String = Nothing,
                  Optional ByVal includeScreenshot As Boolean = True,
                  Optional ByVal invertBlackAndWhite As Boolean = False,
                  Optional ByVal includeFormCaption As Boolean = True
                 )

        'Grab the screenshot and retain the invert and caption options
        invertBlackAndWhiteState = invertBlackAndWhite
        ' Must be set before GrabScreen, which reads it to choose the capture area.
        Me.includeFormCaption = includeFormCaption
        GrabScreen()
        If invertBlackAndWhiteState = True Then
            InvertBlackAndWhitePixels()
        End If

        'Set default parameters
        If IsNothing(title) Then
            ' Falls back to the form caption. An empty caption gives an empty title element.
            title = formToPrint.Text
        End If
        If IsNothing(author) Then
            author = Environment.UserName
        End If
        Dim severityStr As String = ToSeverityString(severity)

        'Build the XML text
        Dim xmlString As String
        Dim imageStream As IO.MemoryStream
        xmlString = "<?xml version=""1.0"" encoding=""UTF-8""?>" & Environment.NewLine &
                    "<entry>" & Environment.NewLine &
                    "<author>" & Security.SecurityElement.Escape(author) & "</author>" & Environment.NewLine &
                    "<title>" & Security.SecurityElement.Escape(title) & "</title>" & Environment.NewLine &
                    "<keywords>Software</keywords>" & Environment.NewLine
        ' The severity element is written only when the value maps to a name.
        If Not IsNothing(severityStr) Then
            xmlString &= "<severity>" & severityStr & "</severity>" & Environment.NewLine
        End If
        If includeScreenshot Then
            imageStream = New IO.MemoryStream
            formScreenshot.Save(imageStream, ImageFormat.Jpeg)
            ' MemoryStream.ToArray still returns the written bytes after Close, so the stream
            ' can be closed first.
            imageStream.Close()
            ' The JPEG bytes are stored as Base64 so they fit in a text element.
            xmlString &= "<image>" & Convert.ToBase64String(imageStream.ToArray()) & "</image>" & Environment.NewLine
        End If
        ' An empty string still writes an empty text element. Only Nothing leaves it out.
        If Not IsNothing(logMessage) Then
            xmlString &= "<text>" & Security.SecurityElement.Escape(logMessage) & "</text>" & Environment.NewLine
        End If
        xmlString &= "</entry>"

        'Send the text to the printer
        RawPrinterHelper.SendStringToPrinter(title, fullLogbookPrinterName, xmlString)

    End Sub

    ''' <summary>
    ''' Sends the form's screenshot to the default printer using some reasonable default settings
    ''' </summary>
    ''' <remarks>This method has a large number of optional parameters; I wanted to provide
    ''' an easy-to-use API for this printing component</remarks>
    Public Sub Print(ByVal useDefaultSettings As Boolean,
            Optional ByVal leftMargin As Integer = 100,
            Optional ByVal topMargin As Integer = 100,
            Optional ByVal rightMargin As Integer = 100,
            Optional ByVal bottomMargin As Integer = 100,
            Optional ByVal landscape As Boolean = False,
            Optional ByVal invertBlackAndWhite As Boolean = False,
            Optional ByVal includeFormCaption As Boolean = True,
            Optional ByVal printMode As PrintMode_ENUM = PrintMode_ENUM.FitToPageIfLarger,
            Optional ByVal docName As String = Nothing
        )

        ' These fields must be set before GrabScreen and before pd.Print, because the capture
        ' and PrintPage both read them.
        selectedPrintMode = printMode
        invertBlackAndWhiteState = invertBlackAndWhite
        Me.includeFormCaption = includeFormCaption

        GrabScreen()

        ' The bitmap is changed in place, so PrintPage draws the inverted pixels.
        If invertBlackAndWhiteState = True Then
            InvertBlackAndWhitePixels()
        End If

        'Create a new Print Document
        Using pd As New PrintDocument()
            AddHandler pd.PrintPage, AddressOf PrintPage 'A print page handler for pd must be set

            'Set up the print dialog if appropriate
            If useDefaultSettings = False Then
                Dim pdlg As New PrintDialog()

                'After the first print operation, use the previously specified printing parameters as the default for the next print operation
                'The PrintDocument on its own always uses a default settings on every execution of Print(), which resets you options from the previous run; don't use this class alone unless that's desired behaviour
                If IsNothing(myPrinterSettings) = False Then
                    'Use settings from the last print job
                    pdlg.PrinterSettings = myPrinterSettings
                End If

                ' The form owns the dialog, so the dialog stays in front of it.
                If pdlg.ShowDialog(Me.formToPrint) = DialogResult.OK Then
                    'Grab the user's new choice of settings
                    myPrinterSettings = pdlg.PrinterSettings
                    ' The document needs the chosen settings so that the printer name test
                    ' below sees the printer the user picked.
                    pd.PrinterSettings = myPrinterSettings
                Else
                    ' Leaving inside the Using block still disposes pd.
                    Exit Sub 'No printing is required if the user does not choose OK on the dialog
                End If
            End If

            ' Margins are in hundredths of an inch, so the default of 100 is one inch.
            ' They go to the document's own page settings, which it prints with, after the
            ' printer is chosen, so these arguments override the last job's margins each time.
            pd.DefaultPageSettings.Margins.Left = leftMargin
            pd.DefaultPageSettings.Margins.Top = topMargin
            pd.DefaultPageSettings.Margins.Right = rightMargin
            pd.DefaultPageSettings.Margins.Bottom = bottomMargin
            pd.DefaultPageSettings.Landscape = landscape

            'Set the document name
            If IsNothing(docName) Then
                docName = formToPrint.Text
            End If
            If Not IsNothing(docName) Then
                pd.DocumentName = docName
            End If

            'What type of printer is the selected printer
            Dim selectedPrinterName As String = pd.PrinterSettings.PrinterName
            ' Lower-casing makes the prefix test below ignore case.
            selectedPrinterName = selectedPrinterName.ToLower

            ' Logbook printers are recognised only by this name prefix. Such a job gets an
            ' XML entry instead of a GDI+ page.
            If selectedPrinterName.StartsWith("\\logbook-printer.example") Then
                'This is a logbook printer; print the contents of this object and return without normal printing
                PrintToLogBook(pd.PrinterSettings.PrinterName,
                              title:=docName,
                              severity:=LogbookSeverity_ENUM.Info,
                              includeScreenshot:=True,
                              invertBlackAndWhite:=invertBlackAndWhite,
                              includeFormCaption:=includeFormCaption
                              )
                ' PrintToLogBook captures the form again, so the bitmap taken above is
                ' replaced. pd.Print is never reached for these printers.
                Exit Sub
            End If

            'Print!
            pd.Print()

        End Using

    End Sub

    ''' <summary>
    ''' Display a print preview dialog for the form being printed
    ''' </summary>
    ''' <remarks>This method has a large number of optional parameters; I wanted to provide
    ''' an easy-to-use API for this printing component</remarks>
    Public Sub PrintPreview(
            Optional ByVal leftMargin As Integer = 100,
            Optional ByVal topMargin As Integer = 100,
            Optional ByVal rightMargin As Integer = 100,
            Optional ByVal bottomMargin As Integer = 100,
            Optional ByVal landscape As Boolean = False,
            Optional ByVal invertBlackAndWhite As Boolean = False,
            Optional ByVal includeFormCaption As Boolean = True,
            Optional ByVal printMode As PrintMode_ENUM = PrintMode_ENUM.FitToPageIfLarger,
            Optional ByVal docName As String = Nothing
        )

        selectedPrintMode = printMode
        invertBlackAndWhiteState = invertBlackAndWhite
        Me.includeFormCaption = includeFormCaption

        GrabScreen()

        'Create a new Print Document
        Using pd As New PrintDocument()
            AddHandler pd.PrintPage, AddressOf PrintPage 'A print page handler for pd must be set

            ' The dialog receives this instance rather than only the document.
            Using ppdsp As New PrintPreviewDialogSelectSettings(Me)
                With ppdsp
                    ' The dialog size is in pixels.
                    .Width = 800
                    .Height = 600
                    .Document = pd

                    'Set the document name
                    If IsNothing(docName) Then
                        docName = formToPrint.Text
                    End If
                    If Not IsNothing(docName) Then
                        .Document.DocumentName = docName
                    End If

                    'Set the print settings for this print layout but don't print anything yet
                    .Document.DefaultPageSettings.Margins.Left = leftMargin
                    ' These page settings take effect when the preview renders the pages
                    ' through PrintPage.
                    .Document.DefaultPageSettings.Margins.Top = topMargin
                    .Document.DefaultPageSettings.Margins.Right = rightMargin
                    .Document.DefaultPageSettings.Margins.Bottom = bottomMargin
                    .Document.DefaultPageSettings.Landscape = landscape

                    ' Modal. The document and dialog are disposed only after the user closes
                    ' it.
                    .ShowDialog(Me.formToPrint)
                End With
            End Using
        End Using

    End Sub

#Region "Custom Page Sizing"
    ''' <summary>
    ''' Scales the screenshot to fill the margin bounds on one axis, keeping its aspect ratio,
    ''' and anchors it at the top-left margin corner. For example, an 800x600 bitmap (ratio
    ''' 1.33) in 650x900 margin bounds (ratio 0.72) takes the else branch: width 650, height
    ''' CInt(600*650/800) = CInt(487.5) = 488.
    ''' </summary>
    Private Sub FitToPage(ByVal objImageToPrint As Graphics,
                              ByVal e As PrintPageEventArgs)
        'Fit the form's screenshot to a standard window
        'Maintain the screenshot's aspect ratio so that the screenshot has the maximum size that fits in the window

        'Margin bounds
        ' x, y - These coordinates specify the upper-left corner of the rectangle.
        ' width, height - These specify the width and height of the rectangle.

        'CompositingQuality.AssumeSRGB is a real-time performance feature; if the Compositing Quality is set to AssumeSRGB then that overrides the DrawImage method's InterpolationMode setting and pixel offset setting and forces right-down interpolation and draws the pixels with the location of pixel to right and down of pixel location. This produces a pixelated image with poor visual quality.
        Dim printBounds As Rectangle

        'Set the new pixels to the form's aspect ratio
        'IF FORM WIDTH/HEIGHT RATIO IS LESS THAN PAGE WIDTH/HEIGHT RATIO THEN
        Dim pictureAspectRatio As Double = formScreenshot.Width / formScreenshot.Height
        ' In VB, / on Integers gives a Double, so the ratio is not truncated. For example, a
        ' 400x1000 bitmap (ratio 0.4) in 650x900 bounds takes this branch: height 900, width
        ' 400*900/1000 = 360.
        If pictureAspectRatio < e.MarginBounds.Width / e.MarginBounds.Height Then
            'IMAGE IS RELATIVELY TALL AND THIN (FORM'S FULLY VISIBLE HEIGHT IS GREATER THAN THE SCREEN'S VISIBLE HEIGHT)
            '   The new page bounds constrain the image's aspect ratio height
            'NEW_WIDTH = ORIGINAL_WIDTH * NEW_HEIGHT/ORIGINAL_HEIGHT
            printBounds = New Rectangle(e.MarginBounds.X, e.MarginBounds.Y, CInt(formScreenshot.Width * (e.MarginBounds.Height) / formScreenshot.Height), e.MarginBounds.Height)
        Else
            'IMAGE IS RELATIVELY FAT AND SHORT (FORM'S FULLY VISIBLE WIDTH IS GREATER THAN THE SCREEN'S VISIBLE WIDTH)
            '   The new page bounds constrain the image's aspect ratio width
            'NEW_HEIGHT = ORIGINAL_HEIGHT * NEW_WIDTH/ORIGINAL_WIDTH
            printBounds = New Rectangle(e.MarginBounds.X, e.MarginBounds.Y, e.MarginBounds.Width, CInt(formScreenshot.Height * (e.MarginBounds.Width) / formScreenshot.Width))
        End If

        'Create the new image as a graphic object and draw it
        With objImageToPrint
            .CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality 'Forces alpha blending; enhances drawing quality at the expense of speed
            .InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic 'Required for HighQuality
            .PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
            .SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
            .CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceOver
            ' The image is drawn at the margin corner and is not centred in the leftover
            ' space.
            .DrawImage(formScreenshot, printBounds)
        End With
    End Sub
#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' Runs once per page. Everything fits on a single page.
    ''' </summary>
    Private Sub PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        'This event is raised when it's the document's time to print into a printing device's graphics context: The PrintPageEventHandler calls PrintPage to print a page when printing begins.
        ' The print controller owns e.Graphics and ends the page on it after this handler, so
        ' it is not disposed here.
        Dim pageGraphics As Graphics = e.Graphics
            Select Case selectedPrintMode
                Case PrintMode_ENUM.FitToPage
                    FitToPage(pageGraphics, e)
                Case PrintMode_ENUM.FitToPageIfLarger
                    ' Pixel dimensions are compared directly with the margin bounds. Or
                    ' evaluates both sides, which is harmless here.
                    If formScreenshot.Width > (e.MarginBounds.Width) Or
                        formScreenshot.Height > (e.MarginBounds.Height) Then
                        FitToPage(pageGraphics, e)
                    Else
                        pageGraphics.DrawImage(formScreenshot, e.MarginBounds.X, e.MarginBounds.Y)
                    End If
                Case PrintMode_ENUM.AsIs
                    ' A screenshot larger than the margins extends past them and can be
                    ' clipped at the page edge.
                    pageGraphics.DrawImage(formScreenshot, e.MarginBounds.X, e.MarginBounds.Y)
            End Select
        'Don't do multi-page printing
        e.HasMorePages = False
    End Sub
#End Region

#Region "Screenshot Management"
    ''' <summary>
    ''' Swaps only exact black (0,0,0) and exact white (255,255,255). Alpha is ignored, and grey
    ''' or anti-aliased pixels stay as they are. GetPixel and SetPixel run once per pixel, so an
    ''' 800x600 capture makes 480,000 of each call.
    ''' </summary>
    Friend Sub InvertBlackAndWhitePixels()
        'A color with an ARGB value of 0 is transparent. 
        'A transparent Color structure can be created using the GetAlpha, GetRed, GetGreen, or GetBlue methods of an image, or by setting the A, R, G, and B properties of an existing Color structure to 0.

        'Empirically, the screenshot contains true blacks and whites, as well as some other colors (background, flattened alpha artifacts). Thus, we need to convert white pixels to true black and vice versa.

        'We double-loop through the columns and rows of pixels and process the black and white pixels; other colors (greens, purples, blues, etc) are ignored.

        Dim currentPixelColor As Color 'Looks like this is necessary to ensure pixel comparisons succeed:
        For currentX As Int32 = 0 To formScreenshot.Width - 1 'Minus 1 required because the formScreenshot.setPixel method is zero-indexed 
            For currentY As Int32 = 0 To formScreenshot.Height - 1

                currentPixelColor = formScreenshot.GetPixel(currentX, currentY)

                If currentPixelColor.R = 0 And currentPixelColor.G = 0 And currentPixelColor.B = 0 Then
                    'Color the pixel white in the ARGB colorspace
                    formScreenshot.SetPixel(currentX, currentY, Color.White)

                ElseIf currentPixelColor.R = 255 And currentPixelColor.G = 255 And currentPixelColor.B = 255 Then
                    'Color the pixel black in the ARGB colorspace
                    formScreenshot.SetPixel(currentX, currentY, Color.Black)

                End If
            Next currentY
        Next currentX

    End Sub

    ''' <summary>
    ''' Replaces formScreenshot, disposing the previous bitmap first so that repeated captures
    ''' do not pile up. The area depends on includeFormCaption, so set it before calling.
    ''' </summary>
    Friend Sub GrabScreen()
        'Dispose the previous screenshot
        Me.Dispose()

        'Create and save the form's screenshot
        Dim formGraphics As System.Drawing.Graphics = formToPrint.CreateGraphics

        ' CopyFromScreen copies what is on screen at the form's position. Windows covering the
        ' form are captured too, and the form must be visible.
        If includeFormCaption = True Then
            ' Size includes the borders and the caption. The bitmap takes its resolution from
            ' the form's Graphics.
            formScreenshot = New Bitmap(formToPrint.Size.Width, formToPrint.Size.Height, formGraphics)

            Dim formScreenshotGraphicsContext As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(formScreenshot)
            ' Location is in screen coordinates only for a top-level form.
            formScreenshotGraphicsContext.CopyFromScreen(formToPrint.Location.X, formToPrint.Location.Y, 0, 0, formToPrint.Size)
            formScreenshotGraphicsContext.Dispose()
        Else
            'Exclude the form's caption
            formScreenshot = New Bitmap(formToPrint.ClientRectangle.Width, formToPrint.ClientRectangle.Height, formGraphics)
            Dim formScreenshotGraphicsContext As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(formScreenshot)

            ' GetHdc locks each Graphics until ReleaseHdc, so neither object may draw before
            ' the releases below.
            Dim hdcForm As IntPtr = formGraphics.GetHdc
            Dim hdcScreenshotGraphicsContext As IntPtr = formScreenshotGraphicsContext.GetHdc

            ' ClientRectangle.X and Y are always 0, so the client area lands at the bitmap's
            ' origin. The copy reads through the form's client DC, not the screen.
            BitBlt(hdcScreenshotGraphicsContext, formToPrint.ClientRectangle.X, formToPrint.ClientRectangle.Y, formToPrint.ClientRectangle.Width, formToPrint.ClientRectangle.Height, hdcForm, 0, 0, &HCC0020) '&HCC0020 = SRCCOPY

            ' Both handles must be released, or both Graphics objects stay locked.
            formGraphics.ReleaseHdc(hdcForm)
            formScreenshotGraphicsContext.ReleaseHdc(hdcScreenshotGraphicsContext)
            formScreenshotGraphicsContext.Dispose()
        End If
        formGraphics.Dispose()

    End Sub
#End Region

End Class
