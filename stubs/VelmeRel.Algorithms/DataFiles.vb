' Stand-in for the maker's VelmeRel.Algorithms measurement files (not served by any registry): phase
' (.akx_phase), displacement (.akx_disp) and raw acquisition (.akx_daq) files, AKM (ZIP) files whose
' entries AKMFile.vb lists, and the pixel masks of the mask filter.
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports VelmeRel.Utility

Namespace VelmeRel.Algorithms

    ''' <summary>A phase measurement: the camera frames, the unwrapped phase and its amplitude, and the settings that turn phase into height.</summary>
    Public Class akx_phase
        Private Shared ReadOnly mFramePattern As New Regex("^intensity(\d*)\.(png|jpg|jpeg|bmp)$", RegexOptions.IgnoreCase)

        Public Sub New()
        End Sub

        ''' <summary>Reads the file Filename.</summary>
        Public Sub New(Filename As String)
            ReadEntries(New AKMFile(Filename))
        End Sub

        ''' <summary>A copy of Other.</summary>
        Public Sub New(Other As akx_phase)
            intensity = Other.intensity.Select(Function(i) New Intensity16(i)).ToList()
            phase = If(Other.phase Is Nothing, Nothing, New MatrixSingle(Other.phase))
            amplitude = If(Other.amplitude Is Nothing, Nothing, New MatrixSingle(Other.amplitude))
            FringeValue = If(Other.FringeValue Is Nothing, Nothing, New Single_w_length(Other.FringeValue))
            PhaseAmplitudeThreshold = Other.PhaseAmplitudeThreshold
            ROI = Other.ROI
            lres = If(Other.lres Is Nothing, Nothing, New SizeF_w_length(Other.lres))
            metadata = New AcquisitionInfo(Other.metadata)
        End Sub

        Public Property intensity As New List(Of Intensity16)
        ''' <summary>The unwrapped phase in radians (Nothing when the file has none).</summary>
        Public Property phase As MatrixSingle
        ''' <summary>The phase amplitude (fringe contrast) of each pixel (Nothing when the file has none).</summary>
        Public Property amplitude As MatrixSingle
        ''' <summary>The height of one fringe (2π of phase).</summary>
        Public Property FringeValue As Single_w_length
        ''' <summary>The relative amplitude (0..1 of the largest) below which pixels are left out; Nothing for none.</summary>
        Public Property PhaseAmplitudeThreshold As Single?
        ''' <summary>The measured region in pixels; Nothing for the whole image.</summary>
        Public Property ROI As Rectangle?
        Public Property lres As SizeF_w_length
        Public Property metadata As New AcquisitionInfo

        ''' <summary>The size of the data: of the phase, else of the frames.</summary>
        Public Overridable ReadOnly Property size As Size
            Get
                If phase IsNot Nothing Then Return phase.size
                If intensity.Count > 0 Then Return intensity(0).size
                Return Size.Empty
            End Get
        End Property

        ''' <summary>The mean of the camera frames (an empty image when there are none).</summary>
        Public Function brightness() As Intensity16
            If intensity.Count = 0 Then Return New Intensity16(size.Width, size.Height)
            Return Intensity16.matrix_mean(intensity)
        End Function

        ''' <summary>The heights: the phase in fringes times FringeValue; Nothing without phase or FringeValue.</summary>
        Public Overridable Function heights() As Displacement
            If phase Is Nothing OrElse FringeValue Is Nothing Then Return Nothing
            Dim result As New Displacement(phase.cols, phase.rows, FringeValue.unit) With {.lres = lres, .metadata = New AcquisitionInfo(metadata)}
            Dim perRadian As Double = FringeValue.val / (2 * Math.PI)
            For r As Integer = 0 To phase.rows - 1
                For c As Integer = 0 To phase.cols - 1
                    result(r, c) = CSng(phase(r, c) * perRadian)
                Next
            Next
            Return result
        End Function

        ''' <summary>The amplitude, or for a file without one the brightness of the frames, scaled to 0..1.</summary>
        Public Function relative_amplitude() As MatrixSingle
            Dim source As MatrixSingle = amplitude
            If source Is Nothing Then
                Dim b As Intensity16 = brightness()
                source = New MatrixSingle(b.cols, b.rows)
                For r As Integer = 0 To b.rows - 1
                    For c As Integer = 0 To b.cols - 1
                        source(r, c) = b(r, c)
                    Next
                Next
            End If
            Dim result As New MatrixSingle(source)
            Dim m As Single = source.valid_values().DefaultIfEmpty(0).Max()
            If m <= 0 Then Return result
            For r As Integer = 0 To result.rows - 1
                For c As Integer = 0 To result.cols - 1
                    result(r, c) = source(r, c) / m
                Next
            Next
            Return result
        End Function

        ''' <summary>Crops the data to the part inside Area (pixels), in place as its callers use it; returns it.</summary>
        Public Overridable Function crop(Area As Rectangle) As akx_phase
            CropInto(Me, Area)
            Return Me
        End Function

        ''' <summary>
        ''' A copy of the bounding box of Region (normalized to the size of this data) in which the
        ''' pixels outside Region's shape have no data (NaN).
        ''' </summary>
        Public Function crop(Region As NormalizedRectangleWithShape) As akx_phase
            Dim full As Size = size
            Dim area As Rectangle = Region.AbsoluteRectangle(full)
            If Region.Angle <> 0 Then
                ' A rotated shape reaches beyond its unrotated rectangle: take the box of its corners.
                Dim r As RectangleF = Region.AbsoluteRectangleF(full)
                Dim half As Double = Math.Sqrt(r.Width ^ 2 + r.Height ^ 2) / 2
                area = Rectangle.Round(RectangleF.FromLTRB(CSng(r.X + r.Width / 2 - half), CSng(r.Y + r.Height / 2 - half), CSng(r.X + r.Width / 2 + half), CSng(r.Y + r.Height / 2 + half)))
            End If
            area.Intersect(New Rectangle(Point.Empty, full))
            Dim result As akx_phase = DirectCast(MemberwiseClone(), akx_phase).crop(area)
            Dim inside As Func(Of Integer, Integer, Boolean) = Region.Contains(full)
            For Each grid As MatrixSingle In result.DataGrids()
                For row As Integer = 0 To grid.rows - 1
                    For col As Integer = 0 To grid.cols - 1
                        If Not inside(area.X + col, area.Y + row) Then grid(row, col) = Single.NaN
                    Next
                Next
            Next
            Return result
        End Function

        ''' <summary>The Single grids of the data (phase, amplitude, and the heights of a displacement file).</summary>
        Friend Overridable Function DataGrids() As List(Of MatrixSingle)
            Return New List(Of MatrixSingle) From {phase, amplitude}.Where(Function(g) g IsNot Nothing).ToList()
        End Function

        Protected Sub CropInto(Target As akx_phase, Area As Rectangle)
            Target.intensity = intensity.Select(Function(i) New Intensity16(i, Area)).ToList()
            Target.phase = If(phase Is Nothing, Nothing, phase.crop(Area))
            Target.amplitude = If(amplitude Is Nothing, Nothing, amplitude.crop(Area))
            Target.metadata = New AcquisitionInfo(metadata)
            Target.ROI = Nothing
        End Sub

        Public Sub save(Filename As String)
            save(Filename, New AKMSaveOptions)
        End Sub

        Public Sub save(Filename As String, Options As AKMSaveOptions)
            Dim file As New AKMFile
            WriteEntries(file, If(Options, New AKMSaveOptions))
            file.save(Filename)
        End Sub

        Protected Overridable Sub WriteEntries(File As AKMFile, Options As AKMSaveOptions)
            If Options.SaveIntensity <> AKMSaveOptions.IntensitySaveOptions.None Then
                For i As Integer = 0 To intensity.Count - 1
                    Dim format As ImageFormat = Options.FrameFormat(intensity(i).fringetype)
                    File.add(AKMFile.ImageBytes(intensity(i).make_bitmap(), format, Options.LossyCompressionQuality), "intensity" & i.ToString(CultureInfo.InvariantCulture) & If(format.Equals(ImageFormat.Jpeg), ".jpg", ".png"))
                Next
                If intensity.Any(Function(i) i.fringetype <> FringeType_t.FT_NONE) Then File.add(String.Join(",", intensity.Select(Function(i) i.fringetype.ToString())), "FringeTypes")
            End If
            If phase IsNot Nothing Then File.add(phase, "phase.csv")
            Select Case Options.SaveAmplitude
                Case AKMSaveOptions.AmplitudeSaveOptions.Yes
                    If amplitude IsNot Nothing Then File.add(amplitude, "amplitude.csv")
                Case AKMSaveOptions.AmplitudeSaveOptions.RelativeAmplitude
                    If amplitude IsNot Nothing OrElse intensity.Count > 0 Then File.add(relative_amplitude(), "amplitude.csv")
            End Select
            Dim ci As CultureInfo = CultureInfo.InvariantCulture
            If FringeValue IsNot Nothing Then File.add(FringeValue.ToString("R"), "FringeValue")
            If PhaseAmplitudeThreshold.HasValue Then File.add(PhaseAmplitudeThreshold.Value.ToString("R", ci), "PhaseAmplitudeThreshold")
            If ROI.HasValue Then File.add(String.Join(",", ROI.Value.X, ROI.Value.Y, ROI.Value.Width, ROI.Value.Height), "ROI")
            If lres IsNot Nothing Then File.add(lres.ToString(), "LateralResolution")
            File.metadata = New AcquisitionInfo(metadata)
        End Sub

        Protected Overridable Sub ReadEntries(File As AKMFile)
            Dim frames = File.contents.Select(Function(c) New With {.Name = c.name, .Match = mFramePattern.Match(c.name)}).Where(Function(f) f.Match.Success).
                OrderBy(Function(f) If(f.Match.Groups(1).Value = "", 0, Integer.Parse(f.Match.Groups(1).Value, CultureInfo.InvariantCulture))).ToList()
            Dim types As String() = If(File.exists("FringeTypes"), File.extract_data_as_string("FringeTypes").Split(","c), New String() {})
            intensity = New List(Of Intensity16)
            For i As Integer = 0 To frames.Count - 1
                Dim frame As New Intensity16(File.extract_Image(frames(i).Name))
                If i < types.Length Then frame.fringetype = CType([Enum].Parse(GetType(FringeType_t), types(i).Trim(), True), FringeType_t)
                intensity.Add(frame)
            Next
            If File.exists("phase.csv") Then phase = New MatrixSingle(Csv.Read(File.extract_data_as_string("phase.csv")))
            If File.exists("amplitude.csv") Then amplitude = New MatrixSingle(Csv.Read(File.extract_data_as_string("amplitude.csv")))
            If File.exists("FringeValue") Then FringeValue = New Single_w_length(File.extract_data_as_string("FringeValue").Trim())
            If File.exists("PhaseAmplitudeThreshold") Then PhaseAmplitudeThreshold = Single.Parse(File.extract_data_as_string("PhaseAmplitudeThreshold").Trim(), NumberStyles.Float, CultureInfo.InvariantCulture)
            If File.exists("ROI") Then
                Dim n As Integer() = File.extract_data_as_string("ROI").Split(","c).Select(Function(t) Integer.Parse(t.Trim(), CultureInfo.InvariantCulture)).ToArray()
                If n.Length <> 4 Then Throw New FormatException("ROI must be ""x,y,w,h"".")
                ROI = New Rectangle(n(0), n(1), n(2), n(3))
            End If
            If File.exists("LateralResolution") Then lres = New SizeF_w_length(File.extract_data_as_string("LateralResolution").Trim())
            metadata = File.metadata
            For Each m As MatrixSingle In {phase, amplitude}
                If m IsNot Nothing Then m.lres = lres : m.metadata = metadata
            Next
            For Each i As Intensity16 In intensity
                i.lres = lres
                i.metadata = New AcquisitionInfo(metadata)
            Next
        End Sub
    End Class

    ''' <summary>A displacement measurement: an akx_phase with its height map.</summary>
    Public Class akx_disp
        Inherits akx_phase

        Public Sub New()
        End Sub

        Public Sub New(Filename As String)
            ReadEntries(New AKMFile(Filename))
        End Sub

        ''' <summary>A file holding the height map Heights only (with its metadata).</summary>
        Public Sub New(Heights As Displacement)
            disp = Heights
            If Heights IsNot Nothing Then lres = Heights.lres : metadata = New AcquisitionInfo(Heights.metadata)
        End Sub

        ''' <summary>The displacement of measured data: a copy of an akx_disp, or an akx_phase with its heights.</summary>
        Public Sub New(Data As akx_phase)
            MyBase.New(Data)
            Dim other As akx_disp = TryCast(Data, akx_disp)
            disp = If(other IsNot Nothing, If(other.disp Is Nothing, Nothing, New Displacement(other.disp)), Data.heights())
        End Sub

        Public Property disp As Displacement

        Public Overrides ReadOnly Property size As Size
            Get
                If disp IsNot Nothing Then Return disp.size
                Return MyBase.size
            End Get
        End Property

        Public Overrides Function heights() As Displacement
            Return disp
        End Function

        Friend Overrides Function DataGrids() As List(Of MatrixSingle)
            Dim result As List(Of MatrixSingle) = MyBase.DataGrids()
            If disp IsNot Nothing Then result.Add(disp)
            Return result
        End Function

        Public Overrides Function crop(Area As Rectangle) As akx_phase
            CropInto(Me, Area)
            disp = If(disp Is Nothing, Nothing, DirectCast(disp.crop(Area), Displacement))
            Return Me
        End Function

        Protected Overrides Sub WriteEntries(File As AKMFile, Options As AKMSaveOptions)
            MyBase.WriteEntries(File, Options)
            If disp IsNot Nothing Then
                File.add(disp, "displacement.csv")
                File.add(disp.unit.abbr, "DisplacementUnit")
            End If
        End Sub

        Protected Overrides Sub ReadEntries(File As AKMFile)
            MyBase.ReadEntries(File)
            If Not File.exists("displacement.csv") Then Throw New FormatException("A displacement file needs a displacement.csv entry.")
            Dim unit As units.length = If(File.exists("DisplacementUnit"), units.length.create(File.extract_data_as_string("DisplacementUnit").Trim()), units.length.micron())
            disp = File.extract_Displacement("displacement.csv", unit)
            disp.lres = lres
            disp.metadata = metadata
        End Sub
    End Class

    ''' <summary>The raw frames of an acquisition.</summary>
    Public Class akx_daq
        Public Sub New()
        End Sub

        Public Sub New(Frames As List(Of Intensity16))
            intensity = New List(Of Intensity16)(Frames)
        End Sub

        Public Sub New(Filename As String)
            intensity = New akx_phase(Filename).intensity
        End Sub

        Public Property intensity As New List(Of Intensity16)

        Public Sub save(Filename As String)
            Dim data As New akx_phase With {.intensity = intensity}
            If intensity.Count > 0 Then data.metadata = New AcquisitionInfo(intensity(0).metadata)
            data.save(Filename, New AKMSaveOptions With {.SaveAmplitude = AKMSaveOptions.AmplitudeSaveOptions.No})
        End Sub
    End Class

    ''' <summary>Which pixels of an image a mask keeps.</summary>
    Public Class akx_mask
        ''' <summary>Black: pixels of the mask colour are left out; White: only they are kept.</summary>
        Public Enum ColorDef
            Black
            White
        End Enum

        Private ReadOnly mKeep As Boolean(,)

        ''' <summary>A mask from an image (a Bitmap or a Matrix16) whose pixels of colour MaskColor mark the area ColorDef names.</summary>
        Public Sub New(Image As Object, MaskColor As Color, Definition As ColorDef)
            Dim bmp As Bitmap = If(TypeOf Image Is Matrix16, DirectCast(Image, Matrix16).make_bitmap(), New Bitmap(DirectCast(Image, Image)))
            Dim bytes As Byte() = Grids.BGRAFromBitmap(bmp)
            mKeep = New Boolean(bmp.Height - 1, bmp.Width - 1) {}
            Dim i As Integer = 0
            For r As Integer = 0 To bmp.Height - 1
                For c As Integer = 0 To bmp.Width - 1
                    Dim marked As Boolean = bytes(i) = MaskColor.B AndAlso bytes(i + 1) = MaskColor.G AndAlso bytes(i + 2) = MaskColor.R
                    mKeep(r, c) = If(Definition = ColorDef.Black, Not marked, marked)
                    i += 4
                Next
            Next
        End Sub

        ''' <summary>True when the mask keeps pixel (Row, Col); pixels outside the mask are kept.</summary>
        Public Function keep(Row As Integer, Col As Integer) As Boolean
            If Row < 0 OrElse Col < 0 OrElse Row >= mKeep.GetLength(0) OrElse Col >= mKeep.GetLength(1) Then Return True
            Return mKeep(Row, Col)
        End Function
    End Class

End Namespace
