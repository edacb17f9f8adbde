Imports VelmeRel.Algorithms
Imports VelmeRel.Utility

''' <summary>
''' Progress and result window of the DAQ fringe height calibration: for each test grating height,
''' the image taken and the standard deviation of its brightness over the calibration area, plotted
''' against the height. ShowDataPlot marks the fringe height found; the camera window then offers
''' it as the grating's new DAQ fringe height.
''' </summary>
Public Class frmBrightnessStdDev
    Inherits System.Windows.Forms.Form

    Private zgcPlot As ZedGraph.ZedGraphControl
    Private mPoints As ZedGraph.PointPairList
    Private picImage As PictureBox
    Private lblImage As Label
    Private pbProgress As ProgressBar
    Private lblStatus As Label

    Public Sub New()
        Me.Text = "DAQ Fringe Height Calibration"
        Me.ClientSize = New Size(820, 420)

        Dim pnlRight As New Panel With {.Dock = DockStyle.Right, .Width = 300}
        lblStatus = New Label With {.Dock = DockStyle.Bottom, .Height = 40, .Text = "Calibrating... (Press ESC to cancel)"}
        pbProgress = New ProgressBar With {.Dock = DockStyle.Bottom, .Height = 16}
        lblImage = New Label With {.Dock = DockStyle.Top, .Height = 20}
        picImage = New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.Black}
        pnlRight.Controls.Add(picImage)
        pnlRight.Controls.Add(lblImage)
        pnlRight.Controls.Add(pbProgress)
        pnlRight.Controls.Add(lblStatus)

        zgcPlot = New ZedGraph.ZedGraphControl With {.Dock = DockStyle.Fill}
        With zgcPlot.GraphPane
            .Title.Text = "Brightness Standard Deviation"
            .XAxis.Title.Text = "Test Fringe Height (mils)"
            .YAxis.Title.Text = "Brightness Std. Dev."
        End With
        mPoints = New ZedGraph.PointPairList
        zgcPlot.GraphPane.AddCurve("Measured", mPoints, Color.Blue, ZedGraph.SymbolType.Circle).Line.IsVisible = False

        Me.Controls.Add(zgcPlot)
        Me.Controls.Add(pnlRight)
    End Sub

    ''' <summary>Adds one measured point: X the test fringe height (mils), Y the brightness standard deviation.</summary>
    Public Sub AddPoint(ByVal Point As PointF)
        mPoints.Add(Point.X, Point.Y)
        zgcPlot.AxisChange()
        zgcPlot.Invalidate()
    End Sub

    ''' <summary>Shows image ImageNumber of ImageTotal, taken at TestHeight.</summary>
    Public Sub AddMeasurement(ByVal ImageNumber As Integer, ByVal ImageTotal As Integer, ByVal Image As Bitmap, ByVal TestHeight As Single_w_length)
        Dim previous As Image = picImage.Image
        picImage.Image = Image
        If previous IsNot Nothing Then previous.Dispose()
        lblImage.Text = "Image " & ImageNumber & " of " & ImageTotal & " at " & TestHeight.val_as(units.length.mil()).ToString("F3") & " mils"
        pbProgress.Maximum = Math.Max(ImageTotal, 1)
        pbProgress.Value = Math.Min(Math.Max(ImageNumber, 0), pbProgress.Maximum)
    End Sub

    ''' <summary>
    ''' Marks the fringe height found (X, with the fitted deviation at it as Y) and lists the
    ''' grating, the exposure (-1 when the camera has none) and the calibration area.
    ''' </summary>
    Public Sub ShowDataPlot(ByVal FringeHeight As PointF, ByVal Grating As Grating, ByVal Exposure As Integer, ByVal CalibrationArea As Rectangle)
        Dim found As New ZedGraph.PointPairList
        found.Add(FringeHeight.X, FringeHeight.Y)
        Dim curve As ZedGraph.LineItem = zgcPlot.GraphPane.AddCurve("DAQ Fringe Height " & FringeHeight.X.ToString("F3") & " mils", found, Color.Red, ZedGraph.SymbolType.Diamond)
        curve.Line.IsVisible = False
        curve.Symbol.Size = 12
        curve.Symbol.Fill = New ZedGraph.Fill(Color.Red)
        zgcPlot.AxisChange()
        zgcPlot.Invalidate()

        pbProgress.Value = pbProgress.Maximum
        lblStatus.Text = "Grating " & Grating.LineFrequency.val & " lpi (S/N " & Grating.SerialNumber & ")" & vbLf &
            If(Exposure < 0, "", "Exposure " & Exposure & ",  ") & "Area " & CalibrationArea.X & ", " & CalibrationArea.Y & "  " & CalibrationArea.Width & " x " & CalibrationArea.Height
    End Sub

    ''' <summary>ESC was pressed: the engine is asked to stop.</summary>
    Public Sub Canceling()
        lblStatus.Text = "Canceling..."
    End Sub

    Public Sub Canceled()
        lblStatus.Text = "Calibration canceled."
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso picImage IsNot Nothing AndAlso picImage.Image IsNot Nothing Then picImage.Image.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
