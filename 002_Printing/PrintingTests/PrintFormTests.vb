Imports System.Drawing.Printing
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq

Public Class PrintFormTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own white 200x100 form at a
    ''' fixed screen spot, shown here and closed in Dispose.
    ''' </summary>
    Private ReadOnly form As New Form With {.Text = "Printing test", .ClientSize = New Size(200, 100), .BackColor = Color.White,
                                            .StartPosition = FormStartPosition.Manual, .Location = New Point(40, 40)}
    ''' <summary>
    ''' Jobs are counted as the .pdf files that appear in this folder.
    ''' </summary>
    Private ReadOnly pdfFolder As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")

    Public Sub New()
        ' A black square in the top-left corner of a white client area.
        form.Controls.Add(New Panel With {.BackColor = Color.Black, .Bounds = New Rectangle(0, 0, 50, 50)})
        form.Show()
        ' Lets the form paint before anything captures it.
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
    End Sub

    Private Function PdfFiles() As String()
        ' A missing folder counts as no files.
        Return If(Directory.Exists(pdfFolder), Directory.GetFiles(pdfFolder, "*.pdf"), {})
    End Function

    Private Function PdfCount() As Integer
        Return PdfFiles().Length
    End Function

    ' The first page of a PDF as ghostscript renders it at 100 dpi, so a pixel is a hundredth of an inch.
    Private Shared Function RenderedPage(ByVal pdf As String) As Bitmap
        Dim png As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".png")
        Using gs As Diagnostics.Process = Diagnostics.Process.Start("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=png16m -r100 -sOutputFile=""" & png & """ """ & pdf & """")
            ' Waits for ghostscript to exit so the PNG is complete before it is loaded.
            gs.WaitForExit()
        End Using
        ' The caller owns the returned bitmap and must dispose it.
        Return New Bitmap(png)
    End Function

    ' Waits until the PDF printer has written at least count files in all, then returns the number.
    Private Function WaitForPdfs(ByVal count As Integer) As Integer
        Dim deadline As Date = Date.Now.AddSeconds(60)
        ' Polls every 250 ms, for at most 60 seconds.
        While PdfCount() < count AndAlso Date.Now < deadline
            Threading.Thread.Sleep(250)
        End While
        ' Waits three more seconds even once the count is reached, so a late extra file is also
        ' counted. The cancel check relies on that to prove nothing more was printed.
        Threading.Thread.Sleep(3000)
        Return PdfCount()
    End Function

    ' Runs act on the first visible form of type T other than the test form that opens after this call.
    Private Sub WhenDialogOpens(Of T As Form)(ByVal act As Action(Of T))
        ' A Windows Forms timer ticks on the UI thread, so the action runs inside the modal
        ' dialog's message loop while Print or PrintPreview is still blocked.
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                               ' LastOrDefault picks the most recently opened visible form of type
                               ' T; the test form itself is excluded.
                               Dim dialog As T = Application.OpenForms.OfType(Of T)().LastOrDefault(Function(f) f IsNot form AndAlso f.Visible)
                               If dialog Is Nothing Then Return
                               ' Stopped before act runs, so the action fires once only.
                               timer.Stop()
                               act(dialog)
                           End Sub
        timer.Start()
    End Sub

    Private Shared Function Find(Of T As Control)(ByVal parent As Control, Optional ByVal text As String = Nothing) As T
        For Each c As Control In parent.Controls
            ' Searches depth first in control order. A text of Nothing matches any text.
            If TypeOf c Is T AndAlso (text Is Nothing OrElse c.Text = text) Then Return CType(c, T)
            Dim inner As T = Find(Of T)(c, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Private Shared Function Pixels(ByVal image As Bitmap) As Integer()
        ' Row-major order: i Mod Width gives x and i \ Width gives y. For a width of 200, i = 205
        ' is (5, 1).
        Return Enumerable.Range(0, image.Width * image.Height).Select(Function(i) image.GetPixel(i Mod image.Width, i \ image.Width).ToArgb()).ToArray()
    End Function

    <Fact>
    Public Sub PrintWithDefaultSettingsPrintsEachModeToTheDefaultPrinter()
        Dim before As Integer = PdfCount()
        Dim printer As New PrintForm(form)
        printer.Print(True, printMode:=PrintForm.PrintMode_ENUM.FitToPageIfLarger)
        printer.Print(True, printMode:=PrintForm.PrintMode_ENUM.FitToPage, invertBlackAndWhite:=True)
        printer.Print(True, printMode:=PrintForm.PrintMode_ENUM.AsIs, includeFormCaption:=False)
        ' Three prints without the dialog must give exactly three new files.
        Assert.Equal(before + 3, WaitForPdfs(before + 3))
    End Sub

    <Fact>
    Public Sub PrintDialogOkPrintsAndKeepsTheSettingsAndCancelPrintsNothing()
        Dim printer As New PrintForm(form)
        Dim before As Integer = PdfCount()
        WhenDialogOpens(Of Form)(Sub(dialog)
                            ' Sets the first number box found, copies, to 2. The second dialog
                            ' must show 2 again, which shows that the same PrintForm keeps the
                            ' settings.
                            Find(Of NumericUpDown)(dialog).Value = 2
                            Find(Of Button)(dialog, "OK").PerformClick()
                        End Sub)
        printer.Print(False)
        Dim printed As Integer = WaitForPdfs(before + 1)
        Assert.True(printed > before)

        Dim copiesShown As Decimal
        WhenDialogOpens(Of Form)(Sub(dialog)
                            copiesShown = Find(Of NumericUpDown)(dialog).Value
                            Find(Of Button)(dialog, "Cancel").PerformClick()
                        End Sub)
        printer.Print(False)
        Assert.Equal(2D, copiesShown)
        ' After a cancel, the count stays where the first print left it.
        Assert.Equal(printed, WaitForPdfs(printed))
    End Sub

    <Fact>
    Public Sub PrintPutsThePictureAtTheMarginsOfALandscapePageWithAndWithoutTheDialog()
        Dim printer As New PrintForm(form)
        Dim before As String() = PdfFiles()
        ' A margin of 300 means three inches. Rendered at 100 dpi, that is 300 pixels, so the
        ' corner probes sit at 297 and 303.
        printer.Print(True, leftMargin:=300, topMargin:=300, landscape:=True, includeFormCaption:=False)
        WhenDialogOpens(Of Form)(Sub(dialog) Find(Of Button)(dialog, "OK").PerformClick())
        printer.Print(False, leftMargin:=300, topMargin:=300, landscape:=True, includeFormCaption:=False)
        Assert.Equal(before.Length + 2, WaitForPdfs(before.Length + 2))
        For Each pdf As String In PdfFiles().Except(before)
            ' The black square's top-left corner stands 3 inches from the page's left and top edges.
            Using page As Bitmap = RenderedPage(pdf)
                Assert.True(page.Width > page.Height, "landscape")
                Assert.True(IsBlack(page, 303, 303) AndAlso Not IsBlack(page, 297, 303) AndAlso Not IsBlack(page, 303, 297), "margins")
            End Using
        Next
    End Sub

    <Fact>
    Public Sub PreviewShowsTheCaptureAndRecapturesWhenASettingChanges()
        Dim printer As New PrintForm(form)
        ' The form's own captures without and with the caption, taken while nothing covers it.
        Dim own As Integer()() = {False, True}.Select(Function(caption)
                                                           ' Index 0 of own is the capture without the caption,
                                                           ' and index 1 the capture with it.
                                                           Dim reference As New PrintForm(form) With {.includeFormCaption = caption}
                                                           reference.GrabScreen()
                                                           Return Pixels(reference.formScreenshot)
                                                       End Function).ToArray()
        Dim shown As Color
        Dim uninverted, withCaption As Integer()
        Dim pages, overlapping As Integer
        ' The dialog stays where it opens, over the form.
        WhenDialogOpens(Of PrintPreviewDialogSelectSettings)(Sub(preview)
                            Application.DoEvents()
                            shown = printer.formScreenshot.GetPixel(10, 10)
                            ' Counts the other controls whose bounds meet the preview area.
                            overlapping = preview.Controls.Cast(Of Control)().Count(Function(c) c IsNot preview.PrintPreviewControl AndAlso c.Bounds.IntersectsWith(preview.PrintPreviewControl.Bounds))
                            ' Counts PrintPage calls, so the preview must have rendered at least
                            ' one page.
                            Dim counter As PrintPageEventHandler = Sub(s, e) pages += 1
                            AddHandler preview.Document.PrintPage, counter
                            ' Unchecking raises SettingsChanged. DoEvents lets the preview refresh
                            ' before the capture is read.
                            preview.invertCheckBox.Checked = False
                            Application.DoEvents()
                            uninverted = Pixels(printer.formScreenshot)
                            preview.captionCheckBox.Checked = True
                            Application.DoEvents()
                            withCaption = Pixels(printer.formScreenshot)
                            ' Closing the dialog lets PrintPreview return.
                            preview.Close()
                        End Sub)
        ' Without the caption the capture is the client area, so (10, 10) lies in the black square.
        printer.PrintPreview(invertBlackAndWhite:=True, includeFormCaption:=False)
        ' The black square shows as white because the dialog opened with inversion on.
        Assert.Equal(Color.White.ToArgb(), shown.ToArgb())
        ' Neither the toolbar nor the settings cover the page area.
        Assert.Equal(0, overlapping)
        ' The captures must equal the ones taken while nothing covered the form.
        Assert.Equal(own(0), uninverted)
        Assert.Equal(own(1), withCaption)
        Assert.True(pages > 0)
    End Sub

    Private Function LogbookEntry(ByVal act As Action(Of PrintForm)) As XElement
        Dim spool As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' A fresh folder holds only this call's document; Assert.Single fails on zero files or
        ' several.
        Environment.SetEnvironmentVariable("WINSPOOL_DIR", spool)
        act(New PrintForm(form))
        Dim document As String = Assert.Single(Directory.GetFiles(spool))
        Assert.StartsWith("__logbook-printer.example_lb-", Path.GetFileName(document))
        Return XDocument.Load(document).Root
    End Function

    <Fact>
    Public Sub PrintToLogBookSendsOneXmlEntryToTheNamedPrinter()
        ' The &, < and > characters must survive XML escaping, because the entry is parsed back
        ' with XDocument.Load.
        Dim entry As XElement = LogbookEntry(Sub(p) p.PrintToLogBook("\\logbook-printer.example\lb", "tester & co", PrintForm.LogbookSeverity_ENUM.Warning, "Title <1>", "Message > 0 & more",
                                                                    invertBlackAndWhite:=True, includeFormCaption:=False))
        ' The element order is checked as well as the element names.
        Assert.Equal({"author", "title", "keywords", "severity", "image", "text"}, entry.Elements().Select(Function(e) e.Name.LocalName))
        ' Warning is written as WARN, and the keywords are always Software here.
        Assert.Equal("tester & co|Title <1>|Software|WARN|Message > 0 & more", String.Join("|", entry.Element("author").Value, entry.Element("title").Value,
            entry.Element("keywords").Value, entry.Element("severity").Value, entry.Element("text").Value))
        Using image As New Bitmap(New MemoryStream(Convert.FromBase64String(entry.Element("image").Value)))
            ' The image element holds base64 JPEG data.
            Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, image.RawFormat.Guid)
            ' Inverted: the black square at the client area's top left is white, the white background black.
            Assert.True(image.GetPixel(10, 10).R > 200 AndAlso image.GetPixel(150, 70).R < 50)
        End Using
    End Sub

    <Fact>
    Public Sub LogbookEntryLeavesOutUnknownSeverityMissingTextAndUnwantedImage()
        ' Severity 7 is no enum member. With no text and no screenshot, only three elements
        ' remain.
        Dim entry As XElement = LogbookEntry(Sub(p) p.PrintToLogBook("\\logbook-printer.example\lb", severity:=CType(7, PrintForm.LogbookSeverity_ENUM), includeScreenshot:=False))
        Assert.Equal({"author", "title", "keywords"}, entry.Elements().Select(Function(e) e.Name.LocalName))
        ' Without a title argument, the title is the form's caption.
        Assert.Equal(form.Text, entry.Element("title").Value)
    End Sub

    ' Draws a black bitmap of the given size through PrintPage into 650x900 margin bounds at (100, 100).
    Private Function PrintedPage(ByVal width As Integer, ByVal height As Integer, ByVal mode As PrintForm.PrintMode_ENUM) As Bitmap
        Dim printer As New PrintForm(form)
        Dim capture As New Bitmap(width, height)
        Using g As Graphics = Graphics.FromImage(capture)
            g.Clear(Color.Black)
        End Using
        ' Replaces the capture and sets the private mode by reflection, so PrintPage draws a known
        ' image in a known mode.
        printer.formScreenshot = capture
        GetType(PrintForm).GetField("selectedPrintMode", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(printer, mode)
        Dim page As New Bitmap(1000, 1200)
        Dim pageGraphics As Graphics = Graphics.FromImage(page)
        pageGraphics.Clear(Color.White)
        Dim args As New PrintPageEventArgs(pageGraphics, New Rectangle(100, 100, 650, 900), New Rectangle(0, 0, 1000, 1200), Nothing)
        ' Calls the private PrintPage handler directly with a null sender, and draws into the
        ' in-memory page.
        GetType(PrintForm).GetMethod("PrintPage", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(printer, {Nothing, args})
        Return page
    End Function

    Private Shared Function IsBlack(ByVal page As Bitmap, ByVal x As Integer, ByVal y As Integer) As Boolean
        Return page.GetPixel(x, y).R < 128
    End Function

    <Fact>
    Public Sub FitToPageKeepsTheAspectRatioOnTheConstrainingAxis()
        ' Wide: 800x600 becomes 650x488.
        Dim wide As Bitmap = PrintedPage(800, 600, PrintForm.PrintMode_ENUM.FitToPage)
        ' 650/800 = 0.8125 and 600 × 0.8125 = 487.5, so the picture spans y 100..588. That puts
        ' 584 inside and 592 outside, and x 755 lies past the right edge at 750.
        Assert.True(IsBlack(wide, 745, 584) AndAlso Not IsBlack(wide, 745, 592) AndAlso Not IsBlack(wide, 755, 300))
        ' Tall: 400x1000 becomes 360x900.
        Dim tall As Bitmap = PrintedPage(400, 1000, PrintForm.PrintMode_ENUM.FitToPage)
        ' 900/1000 = 0.9 gives a width of 360, spanning x 100..460, so 455 is black and 465 is
        ' white.
        Assert.True(IsBlack(tall, 455, 995) AndAlso Not IsBlack(tall, 465, 500))
        ' FitToPageIfLarger prints a small capture at its own size.
        Dim small As Bitmap = PrintedPage(200, 100, PrintForm.PrintMode_ENUM.FitToPageIfLarger)
        ' A 200x100 capture fits, so it spans x 100..300 and y 100..200 unscaled.
        Assert.True(IsBlack(small, 295, 195) AndAlso Not IsBlack(small, 305, 150) AndAlso Not IsBlack(small, 150, 205))
    End Sub

    <Fact>
    Public Sub InvertSwapsOnlyExactBlackAndWhite()
        Dim printer As New PrintForm(form)
        ' Only pure black and pure white swap. Grey, the near-white (255, 255, 254) and red stay
        ' as they are.
        Dim colors As Color() = {Color.Black, Color.White, Color.FromArgb(128, 128, 128), Color.FromArgb(255, 255, 254), Color.Red}
        Dim capture As New Bitmap(colors.Length, 1)
        For i As Integer = 0 To colors.Length - 1
            capture.SetPixel(i, 0, colors(i))
        Next
        printer.formScreenshot = capture
        printer.InvertBlackAndWhitePixels()
        Dim expected As Color() = {Color.White, Color.Black, colors(2), colors(3), colors(4)}
        Assert.Equal(expected.Select(Function(c) c.ToArgb()), Enumerable.Range(0, colors.Length).Select(Function(i) capture.GetPixel(i, 0).ToArgb()))
    End Sub

End Class
