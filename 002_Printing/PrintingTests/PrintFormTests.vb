Imports System.Drawing.Printing
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq

Public Class PrintFormTests
    Implements IDisposable

    Private ReadOnly form As New Form With {.Text = "Printing test", .ClientSize = New Size(200, 100), .BackColor = Color.White,
                                            .StartPosition = FormStartPosition.Manual, .Location = New Point(40, 40)}
    Private ReadOnly pdfFolder As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
    Private ReadOnly screenshotField As FieldInfo = GetType(PrintForm).GetField("formScreenshot", BindingFlags.NonPublic Or BindingFlags.Instance)

    Public Sub New()
        ' A black square in the top-left corner of a white client area.
        form.Controls.Add(New Panel With {.BackColor = Color.Black, .Bounds = New Rectangle(0, 0, 50, 50)})
        form.Show()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
    End Sub

    Private Function PdfCount() As Integer
        Return If(Directory.Exists(pdfFolder), Directory.GetFiles(pdfFolder, "*.pdf").Length, 0)
    End Function

    ' Waits until the PDF printer has written at least count files in all, then returns the number.
    Private Function WaitForPdfs(ByVal count As Integer) As Integer
        Dim deadline As Date = Date.Now.AddSeconds(60)
        While PdfCount() < count AndAlso Date.Now < deadline
            Threading.Thread.Sleep(250)
        End While
        Threading.Thread.Sleep(3000)
        Return PdfCount()
    End Function

    ' Runs act on the first visible form of type T other than the test form that opens after this call.
    Private Sub WhenDialogOpens(Of T As Form)(ByVal act As Action(Of T))
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                               Dim dialog As T = Application.OpenForms.OfType(Of T)().LastOrDefault(Function(f) f IsNot form AndAlso f.Visible)
                               If dialog Is Nothing Then Return
                               timer.Stop()
                               act(dialog)
                           End Sub
        timer.Start()
    End Sub

    Private Shared Function Find(Of T As Control)(ByVal parent As Control, Optional ByVal text As String = Nothing) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso (text Is Nothing OrElse c.Text = text) Then Return CType(c, T)
            Dim inner As T = Find(Of T)(c, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ' Pumps messages until the form's black square is on screen again, for at most ten seconds.
    Private Sub WaitUntilTheScreenShowsTheBlackSquare()
        Dim deadline As Date = Date.Now.AddSeconds(10)
        Using pixel As New Bitmap(1, 1)
            Do
                Application.DoEvents()
                Threading.Thread.Sleep(25)
                Using g As Graphics = Graphics.FromImage(pixel)
                    g.CopyFromScreen(form.PointToScreen(New Point(10, 10)), Point.Empty, New Size(1, 1))
                End Using
            Loop Until pixel.GetPixel(0, 0).ToArgb() = Color.Black.ToArgb() OrElse Date.Now > deadline
        End Using
    End Sub

    Private Function Screenshot(ByVal printer As PrintForm) As Bitmap
        Return CType(screenshotField.GetValue(printer), Bitmap)
    End Function

    <Fact>
    Public Sub PrintWithDefaultSettingsPrintsEachModeToTheDefaultPrinter()
        Dim before As Integer = PdfCount()
        Dim printer As New PrintForm(form)
        printer.Print(True, printMode:=PrintForm.PrintMode_ENUM.FitToPageIfLarger)
        printer.Print(True, printMode:=PrintForm.PrintMode_ENUM.FitToPage, invertBlackAndWhite:=True)
        printer.Print(True, printMode:=PrintForm.PrintMode_ENUM.AsIs, includeFormCaption:=False)
        Assert.Equal(before + 3, WaitForPdfs(before + 3))
    End Sub

    <Fact>
    Public Sub PrintDialogOkPrintsAndKeepsTheSettingsAndCancelPrintsNothing()
        Dim printer As New PrintForm(form)
        Dim before As Integer = PdfCount()
        WhenDialogOpens(Of Form)(Sub(dialog)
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
        Assert.Equal(printed, WaitForPdfs(printed))
    End Sub

    <Fact>
    Public Sub PreviewShowsTheCaptureAndRecapturesWhenASettingChanges()
        Dim printer As New PrintForm(form)
        Dim shown, changed As Color
        Dim pages As Integer
        WhenDialogOpens(Of PrintPreviewDialogSelectSettings)(Sub(preview)
                            Application.DoEvents()
                            shown = Screenshot(printer).GetPixel(10, 10)
                            ' The dialog opens over the form; moved aside, it leaves the form to be captured again.
                            preview.Location = New Point(300, 200)
                            WaitUntilTheScreenShowsTheBlackSquare()
                            Dim counter As PrintPageEventHandler = Sub(s, e) pages += 1
                            AddHandler preview.Document.PrintPage, counter
                            preview.invertCheckBox.Checked = False
                            Application.DoEvents()
                            changed = Screenshot(printer).GetPixel(10, 10)
                            preview.Close()
                        End Sub)
        ' Without the caption the capture is the client area, so (10, 10) lies in the black square.
        printer.PrintPreview(invertBlackAndWhite:=True, includeFormCaption:=False)
        Assert.Equal(Color.White.ToArgb(), shown.ToArgb())
        Assert.Equal(Color.Black.ToArgb(), changed.ToArgb())
        Assert.True(pages > 0)
    End Sub

    Private Function LogbookEntry(ByVal act As Action(Of PrintForm)) As XElement
        Dim spool As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Environment.SetEnvironmentVariable("WINSPOOL_DIR", spool)
        act(New PrintForm(form))
        Dim document As String = Assert.Single(Directory.GetFiles(spool))
        Assert.StartsWith("__logbook-printer.example_lb-", Path.GetFileName(document))
        Return XDocument.Load(document).Root
    End Function

    <Fact>
    Public Sub PrintToLogBookSendsOneXmlEntryToTheNamedPrinter()
        Dim entry As XElement = LogbookEntry(Sub(p) p.PrintToLogBook("\\logbook-printer.example\lb", "tester", PrintForm.LogbookSeverity_ENUM.Warning, "Title", "Message"))
        Assert.Equal({"author", "title", "keywords", "severity", "image", "text"}, entry.Elements().Select(Function(e) e.Name.LocalName))
        Assert.Equal("tester|Title|Software|WARN|Message", String.Join("|", entry.Element("author").Value, entry.Element("title").Value,
            entry.Element("keywords").Value, entry.Element("severity").Value, entry.Element("text").Value))
        Using image As Image = Image.FromStream(New MemoryStream(Convert.FromBase64String(entry.Element("image").Value)))
            Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, image.RawFormat.Guid)
        End Using
    End Sub

    <Fact>
    Public Sub LogbookEntryLeavesOutUnknownSeverityMissingTextAndUnwantedImage()
        Dim entry As XElement = LogbookEntry(Sub(p) p.PrintToLogBook("\\logbook-printer.example\lb", severity:=CType(7, PrintForm.LogbookSeverity_ENUM), includeScreenshot:=False))
        Assert.Equal({"author", "title", "keywords"}, entry.Elements().Select(Function(e) e.Name.LocalName))
        Assert.Equal(form.Text, entry.Element("title").Value)
    End Sub

    ' Draws a black bitmap of the given size through PrintPage into 650x900 margin bounds at (100, 100).
    Private Function PrintedPage(ByVal width As Integer, ByVal height As Integer, ByVal mode As PrintForm.PrintMode_ENUM) As Bitmap
        Dim printer As New PrintForm(form)
        Dim capture As New Bitmap(width, height)
        Using g As Graphics = Graphics.FromImage(capture)
            g.Clear(Color.Black)
        End Using
        screenshotField.SetValue(printer, capture)
        GetType(PrintForm).GetField("selectedPrintMode", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(printer, mode)
        Dim page As New Bitmap(1000, 1200)
        Dim pageGraphics As Graphics = Graphics.FromImage(page)
        pageGraphics.Clear(Color.White)
        Dim args As New PrintPageEventArgs(pageGraphics, New Rectangle(100, 100, 650, 900), New Rectangle(0, 0, 1000, 1200), Nothing)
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
        Assert.True(IsBlack(wide, 745, 584) AndAlso Not IsBlack(wide, 745, 592) AndAlso Not IsBlack(wide, 755, 300))
        ' Tall: 400x1000 becomes 360x900.
        Dim tall As Bitmap = PrintedPage(400, 1000, PrintForm.PrintMode_ENUM.FitToPage)
        Assert.True(IsBlack(tall, 455, 995) AndAlso Not IsBlack(tall, 465, 500))
        ' FitToPageIfLarger prints a small capture at its own size.
        Dim small As Bitmap = PrintedPage(200, 100, PrintForm.PrintMode_ENUM.FitToPageIfLarger)
        Assert.True(IsBlack(small, 295, 195) AndAlso Not IsBlack(small, 305, 150) AndAlso Not IsBlack(small, 150, 205))
    End Sub

    <Fact>
    Public Sub InvertSwapsOnlyExactBlackAndWhite()
        Dim printer As New PrintForm(form)
        Dim colors As Color() = {Color.Black, Color.White, Color.FromArgb(128, 128, 128), Color.FromArgb(255, 255, 254), Color.Red}
        Dim capture As New Bitmap(colors.Length, 1)
        For i As Integer = 0 To colors.Length - 1
            capture.SetPixel(i, 0, colors(i))
        Next
        screenshotField.SetValue(printer, capture)
        printer.InvertBlackAndWhitePixels()
        Dim expected As Color() = {Color.White, Color.Black, colors(2), colors(3), colors(4)}
        Assert.Equal(expected.Select(Function(c) c.ToArgb()), Enumerable.Range(0, colors.Length).Select(Function(i) capture.GetPixel(i, 0).ToArgb()))
    End Sub

End Class
