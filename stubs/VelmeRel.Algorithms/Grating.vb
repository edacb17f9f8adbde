' Stand-in for the maker's VelmeRel.Algorithms gratings and calibrations (not served by any
' registry): the shadow-moiré grating with its settings set, the per-pixel volumetric (height)
' calibration of the DFP stations, and the GPU switch of the algorithms.
Imports VelmeRel.Utility

Namespace VelmeRel.Algorithms

    ''' <summary>
    ''' A grating: its serial number, line frequency or pitch, the theoretical fringe height and the
    ''' calibrated fringe value (height per fringe), kept in a settings set that Gratings.xml holds.
    ''' </summary>
    Public Class Grating
        Public Enum GratingDefinition
            Frequency
            Pitch
            FringeHeight
            bySerialNum
        End Enum

        ''' <summary>A new settings set with the items of a grating and their defaults (100 lines per inch).</summary>
        Public Shared ReadOnly Property property_template As property_set
            Get
                Dim s As New property_set("Grating")
                s.add(New property_item("SerialNumber", String.Empty))
                s.add(New property_item("Name", String.Empty))
                s.add(New property_item("Description", String.Empty))
                s.add(New property_item("DefinedBy", GratingDefinition.Frequency))
                s.add(New property_item("LineFrequency", New Single_w_unit(100, units.length.none())))
                s.add(New property_item("Pitch", New Single_w_length(10, units.length.mil())))
                s.add(New property_item("FringeHeight", New Single_w_length(10, units.length.mil())))
                s.add(New property_item("FringeValue", New Single_w_length(10, units.length.mil())))
                s.add(New property_item("Id", Guid.NewGuid().ToString()))
                s.add(New property_item("CompensationArea", String.Empty))
                s.add(New property_item("CompensationSurface", String.Empty))
                Return s
            End Get
        End Property

        Private ReadOnly mProperties As property_set

        Public Sub New()
            Me.New(property_template)
        End Sub

        ''' <summary>A grating over a settings set such as property_template gives (the set is kept, not copied).</summary>
        Public Sub New(Properties As property_set)
            mProperties = Properties
        End Sub

        ''' <summary>A copy of Other (its own settings set, same Id).</summary>
        Public Sub New(Other As Grating)
            Me.New(Other.properties.clone())
        End Sub

        Public ReadOnly Property properties As property_set
            Get
                Return mProperties
            End Get
        End Property

        Public Property SerialNumber As String
            Get
                Return CStr(mProperties("SerialNumber").val_obj)
            End Get
            Set(value As String)
                mProperties("SerialNumber").set(value)
            End Set
        End Property

        Public Property Name As String
            Get
                Dim n As String = CStr(mProperties("Name").val_obj)
                Return If(String.IsNullOrEmpty(n), SerialNumber, n)
            End Get
            Set(value As String)
                mProperties("Name").set(value)
            End Set
        End Property

        Public Property Description As String
            Get
                Return CStr(mProperties("Description").val_obj)
            End Get
            Set(value As String)
                mProperties("Description").set(value)
            End Set
        End Property

        Public Property DefinedBy As GratingDefinition
            Get
                Return CType(mProperties("DefinedBy").val_obj, GratingDefinition)
            End Get
            Set(value As GratingDefinition)
                mProperties("DefinedBy").set(value)
            End Set
        End Property

        ''' <summary>Lines per inch.</summary>
        Public Property LineFrequency As Single_w_unit
            Get
                Return DirectCast(mProperties("LineFrequency").val_obj, Single_w_unit)
            End Get
            Set(value As Single_w_unit)
                mProperties("LineFrequency").set(value)
            End Set
        End Property

        Public Property Pitch As Single_w_length
            Get
                Return DirectCast(mProperties("Pitch").val_obj, Single_w_length)
            End Get
            Set(value As Single_w_length)
                mProperties("Pitch").set(value)
            End Set
        End Property

        ''' <summary>The theoretical height of one fringe.</summary>
        Public Property FringeHeight As Single_w_length
            Get
                Return DirectCast(mProperties("FringeHeight").val_obj, Single_w_length)
            End Get
            Set(value As Single_w_length)
                mProperties("FringeHeight").set(value)
            End Set
        End Property

        ''' <summary>The calibrated height of one fringe, which turns phase into height.</summary>
        Public Property FringeValue As Single_w_length
            Get
                Return DirectCast(mProperties("FringeValue").val_obj, Single_w_length)
            End Get
            Set(value As Single_w_length)
                mProperties("FringeValue").set(value)
            End Set
        End Property

        Public ReadOnly Property Id As Guid
            Get
                Return Guid.Parse(CStr(mProperties("Id").val_obj))
            End Get
        End Property

        ''' <summary>Gives the grating a new Id, so a changed copy is told apart from the original.</summary>
        Public Sub regen_id()
            mProperties("Id").set(Guid.NewGuid().ToString())
        End Sub

        ''' <summary>The area the compensation surface was measured over (Nothing when none).</summary>
        Public Property CompensationArea As RectF_w_length
            Get
                Dim text As String = CStr(mProperties("CompensationArea").val_obj)
                Return If(String.IsNullOrEmpty(text), Nothing, New RectF_w_length(text))
            End Get
            Set(value As RectF_w_length)
                mProperties("CompensationArea").set(If(value Is Nothing, String.Empty, value.ToString()))
            End Set
        End Property

        ''' <summary>The grating's own flatness error, subtracted from measurements (Nothing when none); written "order: c0 c1 ...".</summary>
        Public Property CompensationSurface As polysurf3d
            Get
                Dim text As String = CStr(mProperties("CompensationSurface").val_obj)
                If String.IsNullOrEmpty(text) Then Return Nothing
                Dim parts As String() = text.Split(":"c)
                Return New polysurf3d With {.Order = Integer.Parse(parts(0)), .Coefficients = parts(1).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(t) Double.Parse(t, Globalization.CultureInfo.InvariantCulture)).ToList()}
            End Get
            Set(value As polysurf3d)
                mProperties("CompensationSurface").set(If(value Is Nothing, String.Empty, value.Order.ToString() & ": " & String.Join(" ", value.Coefficients.Select(Function(c) c.ToString("R", Globalization.CultureInfo.InvariantCulture)))))
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return SerialNumber
        End Function
    End Class

    ''' <summary>
    ''' The per-pixel height calibration of a DFP station: measured displacement d at known stage
    ''' heights gives, for each pixel, a polynomial h = Σ coefficients(i) · d^i.
    ''' </summary>
    Public Class VolumetricCalibration
        Public Sub New()
        End Sub

        Public Sub New(Other As VolumetricCalibration)
            If Other.coefficients IsNot Nothing Then coefficients = Other.coefficients.Select(Function(c) New Displacement(c)).ToArray()
            If Other.domain_min IsNot Nothing Then domain_min = New Displacement(Other.domain_min)
            If Other.domain_max IsNot Nothing Then domain_max = New Displacement(Other.domain_max)
        End Sub

        Public Property coefficients As Displacement()
        ''' <summary>The smallest and largest displacement measured at each pixel (the range the fit holds for).</summary>
        Public Property domain_min As Displacement
        Public Property domain_max As Displacement

        ''' <summary>The second-order fit (three coefficients).</summary>
        Public Function calibrate2(Measurements As Displacement(), StageHeights As Single_w_length()) As Displacement()
            Return Fit(Measurements, StageHeights, 2, Nothing, Nothing)
        End Function

        ''' <summary>The fit of Order (Order + 1 coefficients); DomainMin and DomainMax receive the measured range.</summary>
        Public Function calibrate(Measurements As Displacement(), StageHeights As Single_w_length(), Order As Integer, ByRef DomainMin As Displacement, ByRef DomainMax As Displacement) As Displacement()
            Dim lo As Displacement = Nothing, hi As Displacement = Nothing
            Dim result As Displacement() = Fit(Measurements, StageHeights, Order, lo, hi)
            DomainMin = lo
            DomainMax = hi
            Return result
        End Function

        ''' <summary>The calibrated height of displacement D at pixel (Row, Col), in the unit of the coefficients; NaN outside the data.</summary>
        Public Function height(Row As Integer, Col As Integer, D As Single) As Single
            If coefficients Is Nothing OrElse coefficients.Length = 0 OrElse Single.IsNaN(D) Then Return Single.NaN
            If Row >= coefficients(0).rows OrElse Col >= coefficients(0).cols Then Return Single.NaN
            Dim h As Double = 0
            For i As Integer = coefficients.Length - 1 To 0 Step -1
                h = h * D + coefficients(i)(Row, Col)
            Next
            Return CSng(h)
        End Function

        Private Shared Function Fit(Measurements As Displacement(), StageHeights As Single_w_length(), Order As Integer, ByRef DomainMin As Displacement, ByRef DomainMax As Displacement) As Displacement()
            If Measurements.Length <> StageHeights.Length Then Throw New ArgumentException("One stage height is needed for each measurement.")
            If Measurements.Length < Order + 1 Then Throw New ArgumentException("A fit of order " & Order & " needs at least " & (Order + 1) & " measurements.")
            Dim unit As units.length = Measurements(0).unit
            Dim size As Size = Measurements(0).size
            Dim heights As Double() = StageHeights.Select(Function(h) CDbl(h.val_as(unit))).ToArray()
            Dim result(Order) As Displacement
            For i As Integer = 0 To Order
                result(i) = New Displacement(size.Width, size.Height, unit) With {.lres = Measurements(0).lres, .metadata = New AcquisitionInfo(Measurements(0).metadata)}
            Next
            DomainMin = New Displacement(size.Width, size.Height, unit) With {.lres = Measurements(0).lres}
            DomainMax = New Displacement(size.Width, size.Height, unit) With {.lres = Measurements(0).lres}
            For r As Integer = 0 To size.Height - 1
                For c As Integer = 0 To size.Width - 1
                    Dim rows As New List(Of Double())
                    Dim values As New List(Of Double)
                    Dim lo As Single = Single.NaN, hi As Single = Single.NaN
                    For k As Integer = 0 To Measurements.Length - 1
                        Dim d As Single = Measurements(k)(r, c)
                        If Single.IsNaN(d) Then Continue For
                        rows.Add(Enumerable.Range(0, Order + 1).Select(Function(p) CDbl(d) ^ p).ToArray())
                        values.Add(heights(k))
                        If Single.IsNaN(lo) OrElse d < lo Then lo = d
                        If Single.IsNaN(hi) OrElse d > hi Then hi = d
                    Next
                    Dim coefficients As Double() = If(rows.Count > Order, LeastSquares.Fit(rows, values), Nothing)
                    For i As Integer = 0 To Order
                        result(i)(r, c) = If(coefficients Is Nothing, Single.NaN, CSng(coefficients(i)))
                    Next
                    DomainMin(r, c) = lo
                    DomainMax(r, c) = hi
                Next
            Next
            Return result
        End Function
    End Class

    ''' <summary>Whether the algorithms may use the graphics processor (this stand-in always computes on the processor).</summary>
    Public NotInheritable Class GPUSettings
        Private Sub New()
        End Sub

        Public Shared Property EnableGPU As Boolean
    End Class

End Namespace
