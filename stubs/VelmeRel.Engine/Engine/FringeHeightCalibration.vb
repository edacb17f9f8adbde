' Stand-in for the fringe-height calibration of the maker's analysis engine (not served by any
' registry): the grating is moved by test heights around the theoretical fringe height; at each the
' camera image is compared with the image at the start height. The fringes look the same again
' when the grating has moved by one fringe height, so the calibrated fringe height is where the
' standard deviation of the difference is least (vertex of a parabola fitted to the points around
' the least one).
Imports System.Threading
Imports VelmeRel.Algorithms
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Utility

Namespace VelmeRel.Engine

    Friend NotInheritable Class FringeHeightCalibration

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Count test heights from 80 % to 120 % of the theoretical height; the FitPoints test heights
        ''' nearest the least deviation are fitted.
        ''' </summary>
        Public Shared Sub Run(Theoretical As Single_w_length, Count As Integer, FitPoints As Integer, Area As Rectangle, Cancelled As Func(Of Boolean))
            Dim camera As SimulatedCamera = DirectCast(DriverMgr.singleton.drv_camera(), SimulatedCamera)
            Dim fringe As IMotionDriver = DriverMgr.singleton.drv_fringe_motion()
            Dim stage As VelmeRel.MotionSystems.IMotionSystem = fringe.Driver
            Dim size As Size = camera.resolution
            If Area.Width <= 0 OrElse Area.Height <= 0 Then Area = New Rectangle(Point.Empty, size)
            Area.Intersect(New Rectangle(Point.Empty, size))
            If Count < 3 Then Throw New ArgumentOutOfRangeException(NameOf(Count), "A fringe-height calibration needs at least 3 test heights.")
            Dim theoreticalMils As Double = Theoretical.val_as(units.length.mil())
            Dim start As Single_w_length = fringe.abs_pos()
            Dim speed As New Single_w_length(400, units.length.mil())
            Dim heights As New List(Of Double)
            Dim deviations As New List(Of Double)
            EventMgr.singleton.RaiseDAQ_START(New EventNoData)
            Try
                Dim reference As UShort() = camera.Frame(0)
                For i As Integer = 0 To Count - 1
                    If Cancelled() Then
                        MoveAndWait(fringe, stage, start, speed)
                        EventMgr.singleton.RaiseFH_CAL_CANCELED(New EventNoData)
                        Return
                    End If
                    Dim h As Double = theoreticalMils * (0.8 + 0.4 * i / (Count - 1))
                    AnalysisEngine.singleton.SetState(AnalysisEngine.State_t.DAQ_MOVING)
                    MoveAndWait(fringe, stage, New Single_w_length(CSng(start.val_as(units.length.mil()) + h), units.length.mil()), speed)
                    AnalysisEngine.singleton.SetState(AnalysisEngine.State_t.DAQ_ACTIVE)
                    Dim frame As UShort() = camera.Frame(0)
                    Dim deviation As Double = DifferenceDeviation(reference, frame, size, Area)
                    heights.Add(h)
                    deviations.Add(deviation)
                    Dim image As Intensity16 = SimulatedDataFile.ToIntensity(frame, size)
                    EventMgr.singleton.RaiseDAQ_IMAGE(New EventImage(image))
                    EventMgr.singleton.RaiseFH_CAL_STATUS(New EventFHCal With {.img_no = i + 1, .img_total = Count, .test_height = h, .stddev = deviation, .image = image})
                Next
                MoveAndWait(fringe, stage, start, speed)
                Dim result As EventFHCal = Fit(heights, deviations, Math.Max(3, Math.Min(FitPoints, Count)))
                If result Is Nothing Then
                    EventMgr.singleton.RaiseFH_CAL_ERROR(New EventFHCal With {.Msg = "The brightness deviation has no minimum between the test heights."})
                Else
                    EventMgr.singleton.RaiseFH_CAL_COMPLETE(result)
                End If
            Catch ex As Exception
                EventMgr.singleton.RaiseFH_CAL_ERROR(New EventFHCal With {.Msg = ex.Message})
            End Try
        End Sub

        Private Shared Sub MoveAndWait(Fringe As IMotionDriver, Stage As VelmeRel.MotionSystems.IMotionSystem, Target As Single_w_length, Speed As Single_w_length)
            Fringe.abs_pos(Target, Speed)
            Thread.Sleep(30)
            Do While Stage IsNot Nothing AndAlso Stage.IsMoving
                Thread.Sleep(20)
            Loop
        End Sub

        ''' <summary>The standard deviation of B - A over Area.</summary>
        Private Shared Function DifferenceDeviation(A As UShort(), B As UShort(), Size As Size, Area As Rectangle) As Double
            Dim n As Long = 0
            Dim sum As Double = 0, sum2 As Double = 0
            For y As Integer = Area.Top To Area.Bottom - 1
                For x As Integer = Area.Left To Area.Right - 1
                    Dim d As Double = CDbl(B(y * Size.Width + x)) - A(y * Size.Width + x)
                    sum += d
                    sum2 += d * d
                    n += 1
                Next
            Next
            If n = 0 Then Return 0
            Dim mean As Double = sum / n
            Return Math.Sqrt(Math.Max(0, sum2 / n - mean * mean))
        End Function

        ''' <summary>
        ''' The fringe height: the vertex of a parabola fitted to the variance (which is quadratic about
        ''' the fringe height) of the FitPoints points nearest the least deviation; the curve shown is
        ''' the parabola fitted to the deviations. Nothing when there is no minimum.
        ''' </summary>
        Private Shared Function Fit(Heights As List(Of Double), Deviations As List(Of Double), FitPoints As Integer) As EventFHCal
            Dim best As Integer = Deviations.IndexOf(Deviations.Min())
            Dim chosen As List(Of Integer) = Enumerable.Range(0, Heights.Count).OrderBy(Function(i) Math.Abs(i - best)).Take(FitPoints).ToList()
            Dim variance As Double() = Parabola(Heights, Deviations.Select(Function(d) d * d).ToList(), chosen)
            Dim curve As Double() = Parabola(Heights, Deviations, chosen)
            If variance Is Nothing OrElse curve Is Nothing OrElse variance(0) <= 0 Then Return Nothing
            Dim vertex As Double = -variance(1) / (2 * variance(0))
            If vertex < Heights.Min() OrElse vertex > Heights.Max() Then vertex = Heights(best)
            Return New EventFHCal With {.fringe_height = CSng(vertex), .curve = New EventFHCal.CurveFit(curve(0), curve(1), curve(2)), .img_total = Heights.Count, .img_no = Heights.Count}
        End Function

        ''' <summary>The least-squares a, b, c of v = a h^2 + b h + c over the points Chosen; Nothing when singular.</summary>
        Private Shared Function Parabola(Heights As List(Of Double), Values As List(Of Double), Chosen As List(Of Integer)) As Double()
            ' Least squares of d = a h^2 + b h + c.
            Dim s(4) As Double, t(2) As Double
            For Each i As Integer In Chosen
                Dim h As Double = Heights(i), d As Double = Values(i)
                Dim p As Double = 1
                For k As Integer = 0 To 4
                    s(k) += p
                    If k <= 2 Then t(k) += d * p
                    p *= h
                Next
            Next
            Dim m(,) As Double = {{s(4), s(3), s(2), t(2)}, {s(3), s(2), s(1), t(1)}, {s(2), s(1), s(0), t(0)}}
            Return Solve3(m)
        End Function

        ''' <summary>Gaussian elimination of a 3 x 4 augmented matrix; Nothing when singular.</summary>
        Private Shared Function Solve3(M As Double(,)) As Double()
            For col As Integer = 0 To 2
                Dim pivot As Integer = col
                For r As Integer = col + 1 To 2
                    If Math.Abs(M(r, col)) > Math.Abs(M(pivot, col)) Then pivot = r
                Next
                If Math.Abs(M(pivot, col)) < 1.0E-12 Then Return Nothing
                For c As Integer = 0 To 3
                    Dim tmp As Double = M(col, c) : M(col, c) = M(pivot, c) : M(pivot, c) = tmp
                Next
                For r As Integer = 0 To 2
                    If r = col Then Continue For
                    Dim f As Double = M(r, col) / M(col, col)
                    For c As Integer = col To 3
                        M(r, c) -= f * M(col, c)
                    Next
                Next
            Next
            Return {M(0, 3) / M(0, 0), M(1, 3) / M(1, 1), M(2, 3) / M(2, 2)}
        End Function

    End Class

End Namespace
