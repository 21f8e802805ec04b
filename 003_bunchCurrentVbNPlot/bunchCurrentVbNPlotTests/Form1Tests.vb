Imports System.IO

''' <summary>
''' The bunch-current client as the program joins it: Form1 shown, and Button1 linking to the
''' bunch-scope stand-in server, which runs as its own program, as README starts it.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly form As New Form1()

    Public Sub New()
        form.Show()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
    End Sub

    Private ReadOnly Property Trace As LinePlot
        Get
            Return form.bunchProfile.Drawables.OfType(Of LinePlot)().Single()
        End Get
    End Property

    Private Function TraceValues() As Double()
        Return CType(Trace.DataSource, IEnumerable(Of Double)).ToArray()
    End Function

    ' Pumps the form's messages until the condition holds, for at most ten seconds.
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(10)
        While Not condition() AndAlso Date.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    <Fact>
    Public Sub StartShowsTheEmptyPlotWithItsGridAndLabelledAxis()
        Dim plot As Windows.PlotSurface2D = form.bunchProfile
        Assert.True(form.Button1.Visible)
        Assert.Equal("Bunch Profile", plot.YAxis1.Label)
        Assert.Equal({0.0, 10.0}, {plot.YAxis1.WorldMin, plot.YAxis1.WorldMax})
        Assert.True(plot.XAxis1.HideTickText)
        Assert.All(TraceValues(), Sub(v) Assert.Equal(0.0, v))
        Using image As New Bitmap(plot.Width, plot.Height)
            plot.DrawToBitmap(image, New Rectangle(0, 0, plot.Width, plot.Height))
            Dim area As Rectangle = plot.PlotArea()
            ' A horizontal grid line at 5 runs halfway up the plot area in the grid's light grey.
            Assert.Equal(Color.LightGray.ToArgb(), image.GetPixel(area.Left + area.Width \ 3, area.Top + area.Height \ 2).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub Button1LinksAndPlotsAll80SamplesEverySecond()
        Environment.SetEnvironmentVariable("TINE_REGISTRY", Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
        ' The server's threads stay out of the test process, whose domain Mono can't always unload with them.
        Dim start As New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BunchScope.exe")) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using server As Process = Process.Start(start)
            Try
                ' It prints its line once its registry entry is written.
                Assert.StartsWith("BunchScope serving", server.StandardOutput.ReadLine())
                form.Button1.PerformClick()
                Assert.True(WaitFor(Function() TraceValues().Length = 80 AndAlso TraceValues().All(Function(v) v > 0)))
                Dim first As Double() = TraceValues()
                Assert.All(first, Sub(v) Assert.InRange(v, 0.0, 10.0))
                Assert.True(WaitFor(Function() Not TraceValues().SequenceEqual(first)))
                Assert.Equal(80, TraceValues().Length)
            Finally
                server.Kill()
                server.WaitForExit()
            End Try
        End Using
    End Sub

End Class
