' Stand-in support for the simulated camera of the maker's analysis engine (not served by any
' registry): the fringes as background A, modulation B and phase phi per pixel, so that a frame can
' be made for any shift of the grating: I = A + B cos(phi + shift).
Namespace VelmeRel.Engine.Drivers

    Public Class FringeModel

        Private ReadOnly mA As Single()
        Private ReadOnly mB As Single()
        Private ReadOnly mPhi As Single()

        Private Sub New(Count As Integer)
            ReDim mA(Count - 1)
            ReDim mB(Count - 1)
            ReDim mPhi(Count - 1)
        End Sub

        ''' <summary>
        ''' The model of N >= 3 frames taken at equal phase steps of 2 pi / N (the N-step algorithm);
        ''' Nothing for fewer frames.
        ''' </summary>
        Public Shared Function FromFrames(Frames As List(Of UShort()), Size As Size) As FringeModel
            Dim n As Integer = Frames.Count
            If n < 3 Then Return Nothing
            Dim count As Integer = Size.Width * Size.Height
            Dim model As New FringeModel(count)
            Dim cosines(n - 1) As Double, sines(n - 1) As Double
            For k As Integer = 0 To n - 1
                cosines(k) = Math.Cos(2 * Math.PI * k / n)
                sines(k) = Math.Sin(2 * Math.PI * k / n)
            Next
            For i As Integer = 0 To count - 1
                Dim sum As Double = 0, c As Double = 0, s As Double = 0
                For k As Integer = 0 To n - 1
                    Dim v As Double = Frames(k)(i)
                    sum += v
                    c += v * cosines(k)
                    s += v * sines(k)
                Next
                model.mA(i) = CSng(sum / n)
                model.mB(i) = CSng(2 / n * Math.Sqrt(c * c + s * s))
                model.mPhi(i) = CSng(Math.Atan2(-s, c))
            Next
            Return model
        End Function

        ''' <summary>The fringes of a flat part: straight fringes 32 pixels apart on a light that falls off to the edges.</summary>
        Public Shared Function FlatPart(Size As Size) As FringeModel
            Dim model As New FringeModel(Size.Width * Size.Height)
            Dim cx As Double = Size.Width / 2.0, cy As Double = Size.Height / 2.0
            Dim r As Double = Math.Sqrt(cx * cx + cy * cy)
            For y As Integer = 0 To Size.Height - 1
                For x As Integer = 0 To Size.Width - 1
                    Dim d As Double = Math.Sqrt((x - cx) ^ 2 + (y - cy) ^ 2) / r
                    Dim light As Double = 1500 * (1 - 0.35 * d * d)
                    Dim i As Integer = y * Size.Width + x
                    model.mA(i) = CSng(200 + light)
                    model.mB(i) = CSng(light * 0.7)
                    model.mPhi(i) = CSng(2 * Math.PI * x / 32.0)
                Next
            Next
            Return model
        End Function

        ''' <summary>
        ''' The frame (12-bit values) with the fringes shifted by Shift radians, Scale times as many
        ''' fringes (Scale 0 and Shift 0: the light of a white pattern).
        ''' </summary>
        Public Function Frame(Shift As Double, Optional Scale As Double = 1) As UShort()
            Dim result(mA.Length - 1) As UShort
            For i As Integer = 0 To mA.Length - 1
                result(i) = CUShort(Math.Max(0, Math.Min(4095, mA(i) + mB(i) * Math.Cos(mPhi(i) * Scale + Shift))))
            Next
            Return result
        End Function

    End Class

End Namespace
