' Stand-in for the maker's VelmeRel.Algorithms data files (not served by any registry). An AKM file is
' a ZIP archive of named entries; the measurement files are AKM files with these entries (all
' optional except as noted, names case-insensitive):
'   intensity0.png, intensity1.png ...  camera frames (grey PNG, or .jpg/.bmp)
'   phase.csv          the unwrapped phase in radians (akx_phase)
'   displacement.csv   the heights (akx_disp; required there), in DisplacementUnit
'   amplitude.csv      the phase amplitude (fringe contrast)
'   DisplacementUnit   text: the unit of displacement.csv, e.g. "um" (microns when absent)
'   FringeValue        text: the height of one fringe, e.g. "25 um" (phase to height)
'   PhaseAmplitudeThreshold  text: the relative amplitude (0..1) below which pixels are left out
'   ROI                text: "x,y,w,h" in pixels, the measured region
'   LateralResolution  text: the pixel size on the part, e.g. "0.05 x 0.05 mm"
'   metadata.xml       the acquisition metadata (property set XML)
' A .csv grid is one line per image row of comma-separated numbers (invariant culture); an empty cell
' or NaN is a pixel without data.
Imports System.Globalization
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports VelmeRel.Utility

Namespace VelmeRel.Algorithms

    ''' <summary>A container of named entries, kept in memory and written as a ZIP archive.</summary>
    Public Class AKMFile
        Public Const MetadataEntry As String = "metadata.xml"

        Public Class content_item_t
            Public Sub New(Name As String, Size As Integer)
                Me.name = Name
                Me.size = Size
            End Sub
            Public ReadOnly Property name As String
            Public ReadOnly Property size As Integer
        End Class

        Private ReadOnly mEntries As New List(Of KeyValuePair(Of String, Byte()))

        Public Sub New()
        End Sub

        ''' <summary>The entries of a ZIP archive held in Data.</summary>
        Public Sub New(Data As Byte())
            Using stream As New MemoryStream(Data)
                Read(stream)
            End Using
        End Sub

        ''' <summary>The entries of the AKM (ZIP) file Filename.</summary>
        Public Sub New(Filename As String)
            Using stream As FileStream = File.OpenRead(Filename)
                Read(stream)
            End Using
        End Sub

        Private Sub Read(Stream As Stream)
            Using zip As New ZipArchive(Stream, ZipArchiveMode.Read)
                For Each e As ZipArchiveEntry In zip.Entries
                    If e.FullName.EndsWith("/") Then Continue For
                    Using s As Stream = e.Open(), m As New MemoryStream
                        s.CopyTo(m)
                        add(m.ToArray(), e.FullName)
                    End Using
                Next
            End Using
            If exists(MetadataEntry) Then
                ' Every element of the set is a metadata value, also names the program does not know.
                Dim doc As New Xml.XmlDocument
                doc.LoadXml(extract_data_as_string(MetadataEntry))
                Dim root As Xml.XmlElement = doc.DocumentElement
                Dim setElement As Xml.XmlElement = If(root.LocalName = "property_sets", root.ChildNodes.OfType(Of Xml.XmlElement)().FirstOrDefault(), root)
                If setElement IsNot Nothing Then
                    For Each e As Xml.XmlElement In setElement.ChildNodes.OfType(Of Xml.XmlElement)()
                        metadata(Xml.XmlConvert.DecodeName(e.LocalName)).set(e.InnerText)
                    Next
                End If
                remove(MetadataEntry)
            End If
        End Sub

        ''' <summary>Name and value pairs describing the file (written as metadata.xml).</summary>
        Public Property metadata As New AcquisitionInfo

        Public ReadOnly Property contents As List(Of content_item_t)
            Get
                Return mEntries.Select(Function(e) New content_item_t(e.Key, e.Value.Length)).ToList()
            End Get
        End Property

        Public Function exists(Name As String) As Boolean
            Return IndexOf(Name) >= 0
        End Function

        Public Sub remove(Name As String)
            Dim i As Integer = IndexOf(Name)
            If i >= 0 Then mEntries.RemoveAt(i)
        End Sub

        ''' <summary>
        ''' Adds (or replaces) the entry Name: bytes as they are, text as UTF-8, a height map or other
        ''' Single grid as CSV, an image as PNG, a property set as its XML.
        ''' </summary>
        Public Sub add(Data As Object, Name As String)
            Dim bytes As Byte()
            Select Case True
                Case TypeOf Data Is Byte()
                    bytes = DirectCast(Data, Byte())
                Case TypeOf Data Is String
                    bytes = Encoding.UTF8.GetBytes(DirectCast(Data, String))
                Case TypeOf Data Is MatrixSingle
                    bytes = Encoding.UTF8.GetBytes(Csv.Write(DirectCast(Data, MatrixSingle).values))
                Case TypeOf Data Is Matrix16
                    bytes = ImageBytes(DirectCast(Data, Matrix16).make_bitmap(), ImageFormat.Png)
                Case TypeOf Data Is Image
                    bytes = ImageBytes(DirectCast(Data, Image), ImageFormat.Png)
                Case TypeOf Data Is property_set
                    Dim path As String = IO.Path.GetTempFileName()
                    Try
                        property_set.to_xml_file(DirectCast(Data, property_set), path)
                        bytes = File.ReadAllBytes(path)
                    Finally
                        File.Delete(path)
                    End Try
                Case Else
                    Throw New ArgumentException("Cannot store a " & If(Data Is Nothing, "Nothing", Data.GetType().Name) & " in an AKM file.")
            End Select
            Dim i As Integer = IndexOf(Name)
            If i >= 0 Then mEntries(i) = New KeyValuePair(Of String, Byte())(mEntries(i).Key, bytes) Else mEntries.Add(New KeyValuePair(Of String, Byte())(Name, bytes))
        End Sub

        Public Function extract_data(Name As String) As Byte()
            Dim i As Integer = IndexOf(Name)
            If i < 0 Then Throw New KeyNotFoundException("The AKM file has no entry '" & Name & "'.")
            Return mEntries(i).Value
        End Function

        Public Function extract_data_as_string(Name As String) As String
            Using reader As New StreamReader(New MemoryStream(extract_data(Name)), Encoding.UTF8, True)
                Return reader.ReadToEnd()
            End Using
        End Function

        ''' <summary>The height map of a CSV entry, in Unit (microns when not given).</summary>
        Public Function extract_Displacement(Name As String, Optional Unit As units.length = Nothing) As Displacement
            Return New Displacement(Csv.Read(extract_data_as_string(Name)), If(Unit, units.length.micron()))
        End Function

        Public Function extract_Image(Name As String) As Bitmap
            Using stream As New MemoryStream(extract_data(Name))
                Using image As New Bitmap(stream)
                    Return New Bitmap(image)
                End Using
            End Using
        End Function

        ''' <summary>The file as the bytes of a ZIP archive.</summary>
        Public Function save_to_byte_array() As Byte()
            Using stream As New MemoryStream
                Using zip As New ZipArchive(stream, ZipArchiveMode.Create, True)
                    For Each e In mEntries
                        Using s As Stream = zip.CreateEntry(e.Key).Open()
                            s.Write(e.Value, 0, e.Value.Length)
                        End Using
                    Next
                    If metadata.Count > 0 Then
                        Dim bytes As Byte() = Encoding.UTF8.GetBytes(MetadataXml(metadata))
                        Using s As Stream = zip.CreateEntry(MetadataEntry).Open()
                            s.Write(bytes, 0, bytes.Length)
                        End Using
                    End If
                End Using
                Return stream.ToArray()
            End Using
        End Function

        Public Sub save(Filename As String)
            Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(Filename))
            If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            File.WriteAllBytes(Filename, save_to_byte_array())
        End Sub

        Private Function IndexOf(Name As String) As Integer
            Return mEntries.FindIndex(Function(e) String.Equals(e.Key, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Shared Function ImageBytes(Image As Image, Format As ImageFormat, Optional Quality As Integer = 90) As Byte()
            Using stream As New MemoryStream
                If Format.Equals(ImageFormat.Jpeg) Then
                    Dim codec As ImageCodecInfo = ImageCodecInfo.GetImageEncoders().First(Function(c) c.FormatID = ImageFormat.Jpeg.Guid)
                    Dim parameters As New EncoderParameters(1)
                    parameters.Param(0) = New EncoderParameter(Imaging.Encoder.Quality, CLng(Math.Max(0, Math.Min(100, Quality))))
                    Image.Save(stream, codec, parameters)
                Else
                    Image.Save(stream, Format)
                End If
                Return stream.ToArray()
            End Using
        End Function

        Private Shared Function MetadataXml(Metadata As property_set) As String
            Dim copy As property_set = Metadata.clone()
            copy.name = "metadata"
            Dim path As String = IO.Path.GetTempFileName()
            Try
                property_set.to_xml_file(copy, path)
                Return File.ReadAllText(path)
            Finally
                File.Delete(path)
            End Try
        End Function
    End Class

    ''' <summary>What the measurement files write besides the heights.</summary>
    Public Class AKMSaveOptions
        Public Enum IntensitySaveOptions
            None
            Lossless
            Lossy
        End Enum

        Public Enum AmplitudeSaveOptions
            None
            No
            Yes
            RelativeAmplitude
        End Enum

        Public Enum IntensityCompressionOptions
            StandardOneFileEachFrame
            Lossless
        End Enum

        Public Property SaveIntensity As IntensitySaveOptions = IntensitySaveOptions.Lossless
        Public Property SaveAmplitude As AmplitudeSaveOptions = AmplitudeSaveOptions.Yes
        Public Property BinaryIntensityCompression As IntensityCompressionOptions = IntensityCompressionOptions.Lossless
        Public Property GraycodeIntensityCompression As IntensityCompressionOptions = IntensityCompressionOptions.Lossless
        Public Property SinusoidalIntensityCompression As IntensityCompressionOptions = IntensityCompressionOptions.Lossless
        Public Property BlankIntensityCompression As IntensityCompressionOptions = IntensityCompressionOptions.Lossless
        ''' <summary>The JPEG quality (0..100) of lossy intensity frames.</summary>
        Public Property LossyCompressionQuality As Integer = 90

        ''' <summary>The format a frame of this fringe type is written in.</summary>
        Friend Function FrameFormat(Type As FringeType_t) As ImageFormat
            If SaveIntensity <> IntensitySaveOptions.Lossy Then Return ImageFormat.Png
            Dim compression As IntensityCompressionOptions
            Select Case Type
                Case FringeType_t.binary : compression = BinaryIntensityCompression
                Case FringeType_t.graycode : compression = GraycodeIntensityCompression
                Case FringeType_t.blank : compression = BlankIntensityCompression
                Case Else : compression = SinusoidalIntensityCompression
            End Select
            Return If(compression = IntensityCompressionOptions.Lossless, ImageFormat.Png, ImageFormat.Jpeg)
        End Function
    End Class

    ''' <summary>
    ''' The metadata of an acquisition or a file: named text values. Reading a name that is not set
    ''' gives an empty value.
    ''' </summary>
    Public Class AcquisitionInfo
        Inherits property_set

        Public Enum PropertyName
            AcquireTimestamp
            ProfileRuntime
            TemperatureReading
            SampleHeight
            ExposureTime
            Gain
            SerialNumberId
            LotId
            OperatorId
            ProductId
            TestId
            CameraLensModel
            CameraLensIris
            CameraLensZoom
            CameraLensFocus
            DfpProjectorLensModel
            DfpProjectorLensIris
            DfpProjectorLensZoom
            DfpProjectorLensFocus
            DfpProjectorPositionAbsoluteAngle
            ApplicationVersion
            EquipmentSerialNumber
        End Enum

        ''' <summary>The ids a user enters for each acquisition.</summary>
        Public Enum UserMetadataProperty
            LotId
            OperatorId
            ProductId
            SerialNumberId
            TestId
        End Enum

        Public Sub New()
            MyBase.New("metadata")
        End Sub

        Public Sub New(Other As property_set)
            Me.New()
            If Other Is Nothing Then Return
            For Each i As property_item In Other
                add(New property_item(i))
            Next
        End Sub

        Default Public Shadows ReadOnly Property Item(Name As String) As property_item
            Get
                If Not exists(Name) Then add(New property_item(Name, String.Empty))
                Return MyBase.Item(Name)
            End Get
        End Property

        Default Public Shadows ReadOnly Property Item(Name As [Enum]) As property_item
            Get
                Return Item(Name.ToString())
            End Get
        End Property
    End Class

    ''' <summary>The text grids of the data files.</summary>
    Friend NotInheritable Class Csv
        Private Sub New()
        End Sub

        Public Shared Function Write(Values As Single(,)) As String
            Dim sb As New StringBuilder
            For r As Integer = 0 To Values.GetLength(0) - 1
                For c As Integer = 0 To Values.GetLength(1) - 1
                    If c > 0 Then sb.Append(","c)
                    Dim v As Single = Values(r, c)
                    If Not Single.IsNaN(v) Then sb.Append(v.ToString("R", CultureInfo.InvariantCulture))
                Next
                sb.Append(ControlChars.Lf)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Reads a grid; short rows are padded with NaN.</summary>
        Public Shared Function Read(Text As String) As Single(,)
            Dim lines As List(Of String()) = Text.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).
                Where(Function(l) l.Trim() <> "").Select(Function(l) l.Split(","c, ";"c, ControlChars.Tab)).ToList()
            Dim width As Integer = If(lines.Count = 0, 0, lines.Max(Function(l) l.Length))
            Dim result(lines.Count - 1, width - 1) As Single
            For r As Integer = 0 To lines.Count - 1
                For c As Integer = 0 To width - 1
                    Dim cell As String = If(c < lines(r).Length, lines(r)(c).Trim(), "")
                    If cell = "" OrElse cell.Equals("NaN", StringComparison.OrdinalIgnoreCase) Then
                        result(r, c) = Single.NaN
                    Else
                        result(r, c) = Single.Parse(cell, NumberStyles.Float, CultureInfo.InvariantCulture)
                    End If
                Next
            Next
            Return result
        End Function
    End Class

End Namespace
