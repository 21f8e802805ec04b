' Shows an 80-point bunch profile that follows live data arriving over a tine link. On load, the
' plot surface gets a grid and a green line plot bound to two lists: a fixed axis 0..79 and a
' curve that starts at zero. A button click attaches the link so incoming values land in
' currBuffer. Each callback then runs updatePlot on the UI thread, which copies the buffer into
' the curve list and redraws.
Imports tine
Imports NPlot
Imports NPlot.Windows

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class Form1

    Dim tdt As TDataType
    Dim tnull As TDataType
    ''' <summary>
    ''' Filled by the link; its 80 slots match the 0 To 79 loops.
    ''' </summary>
    Dim currBuffer(79) As System.Single
    Dim dataX(79) As Double
    Dim dataY(79) As Double

    Dim currLink As TLink
    Dim bunProfAxis As New Generic.List(Of Double)
    Dim bunProfCurve As New Generic.List(Of Double)

    ''' <summary>
    ''' Held in a field so the delegate stays referenced while the link can call it.
    ''' </summary>
    Dim cb As tine.TLink.TLinkCallback

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim rightGrid As New NPlot.Grid
        rightGrid.VerticalGridType = Grid.GridType.Coarse
        rightGrid.HorizontalGridType = Grid.GridType.Coarse
        rightGrid.MajorGridPen = New Pen(Color.LightGray, 1)
        bunchProfile.Add(rightGrid)

        Dim lpProfile As New LinePlot
        lpProfile.Pen = New Pen(Color.Green, 2)
        For x As Integer = 0 To 79
            dataX(x) = x
            bunProfAxis.Add(dataX(x))
            ' dataY is still all zeros here, so the curve starts flat.
            bunProfCurve.Add(dataY(x))
        Next
        lpProfile.AbscissaData = bunProfAxis
        lpProfile.DataSource = bunProfCurve

        bunchProfile.Add(lpProfile)
        bunchProfile.ShowCoordinates = True

        bunchProfile.YAxis1.Label = "Bunch Profile"
        bunchProfile.YAxis1.LabelOffsetAbsolute = True
        bunchProfile.YAxis1.WorldMax = 10
        bunchProfile.YAxis1.WorldMin = 0
        bunchProfile.YAxis1.LabelOffset = 40
        bunchProfile.XAxis1.HideTickText = True
        bunchProfile.Padding = 5
        bunchProfile.Refresh()

    End Sub

    ' Update Plot
    Public Sub updatePlot()

        ' Clearing before refilling keeps the curve at exactly 80 points, aligned with the axis
        ' list.
        bunProfCurve.Clear()
        For x As Integer = 0 To 79
            dataY(x) = currBuffer(x)
            bunProfCurve.Add(dataY(x))
        Next
        bunchProfile.Refresh()

    End Sub

    ' Link-callback
    Sub lcb(ByVal lnk As tine.TLink)
        ' Callbacks can arrive off the UI thread, and Invoke runs updatePlot on the control's
        ' thread before returning.
        If bunchProfile.InvokeRequired Then
            bunchProfile.Invoke(New MethodInvoker(AddressOf updatePlot))
        Else
            updatePlot()
        End If
    End Sub

    ' test: linking
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        cb = AddressOf lcb

        ' Wraps currBuffer so received values are written straight into it.
        tdt = New TDataType(currBuffer)
        tnull = New TDataType(IntPtr.Zero)

        ' Each click builds a new link and replaces currLink.
        currLink = New TLink()
        currLink.Attach("/PETRA/BunchScope/Bunch-1", "BunchTrace.SCH", tdt, tnull, 1, 1000, cb, 2, 0, IntPtr.Zero)

    End Sub

End Class
