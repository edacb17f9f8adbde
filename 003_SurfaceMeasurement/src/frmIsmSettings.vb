Imports System.Globalization
Imports VelmeRel.Algorithms
Imports VelmeRel.Utility

''' <summary>
''' Edits a copy of the ISM settings; OK keeps the copy (Settings) and saves it to
''' IsmSettings.SettingsFilename, Cancel drops it.
''' </summary>
Public Class frmIsmSettings
    Inherits Form

#Region "IsmSettings"
    ''' <summary>
    ''' The settings of an ISM inspection. A new object starts from the defaults and takes the
    ''' values last saved to SettingsFilename. Part tracking settings and chuck reference data come
    ''' with the recipe and are not saved here.
    ''' </summary>
    Public Class IsmSettings
        ''' <summary>
        ''' Values are saved to XML and listed in the dialog by name, so renaming a value makes
        ''' older files and the combo box fail to parse it.
        ''' </summary>
        Public Enum WaferTypeValue
            _200mmCircle
            _300mmCircle
            _340mmSquare
        End Enum

        ''' <summary>
        ''' Like the wafer type, this is stored and shown by enum name.
        ''' </summary>
        Public Enum MeasurementConfigurationValue
            VacuumOff
            VacuumOn
            VacuumOffThenVacuumOn
            FourSpectra
        End Enum

        ''' <summary>
        ''' Property initializers set these defaults before a constructor body runs, so any value
        ''' absent from the saved file keeps its default.
        ''' </summary>
        Public Property WaferType As WaferTypeValue = WaferTypeValue._300mmCircle
        Public Property MeasurementConfiguration As MeasurementConfigurationValue = MeasurementConfigurationValue.VacuumOff
        Public Property AutoMode As Boolean
        ''' <summary>
        ''' The die size in pixels of the external camera for singulated wafers; Nothing for molded.
        ''' </summary>
        Public Property DieSize As Size?
        ''' <summary>
        ''' Neither ToXml nor FromXml writes or reads this list or ChuckReferenceData; only the copy
        ''' constructor carries them over.
        ''' </summary>
        Public Property PartTrackingSettings As New List(Of AKMFile)
        Public Property ChuckReferenceData As akx_disp
        ''' <summary>
        ''' Saved with ToString and read back through the string constructor of Single_w_length, so
        ''' those two must give back the same value.
        ''' </summary>
        Public Property Measurement1GratingPosition As New Single_w_length(500.0F, units.length.mil)
        Public Property Measurement2GratingPosition As New Single_w_length(500.0F, units.length.mil)
        Public Property ExternalCameraExposureCount As Integer = 4
        Public Property Measurement1CameraExposureCount As Integer = 1
        Public Property Measurement2CameraExposureCount As Integer = 1
        ''' <summary>
        ''' Microseconds.
        ''' </summary>
        Public Property ExternalCameraExposureTime As Integer = 5000
        ''' <summary>
        ''' Gray levels of the molded surface in the external camera image; others are defects.
        ''' </summary>
        Public Property EdgeDetectionBinarizationThresholds As New MinMax_t(40, 220, units.length.none())
        ''' <summary>
        ''' Pixels left out of the defect search along the wafer edge.
        ''' </summary>
        Public Property MoldedDefectDetectionTrim As Integer = 20
        ''' <summary>
        ''' FromXml always replaces this object with a new one rather than changing the existing
        ''' one.
        ''' </summary>
        Public Property MoldedDefectDetectionBlobAnalysisSettings As New BlobAnalysisSettings

        ''' <summary>
        ''' The file New reads and frmIsmSettings writes.
        ''' </summary>
        Public Shared Property SettingsFilename As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Velmerel", "Surface Measurement", "IsmSettings.xml")

        ''' <summary>
        ''' If the file exists but cannot be read or parsed, the exception leaves this constructor;
        ''' elements read before the failing one are already set.
        ''' </summary>
        Public Sub New()
            If IO.File.Exists(SettingsFilename) Then Load(SettingsFilename)
        End Sub

        ''' <summary>
        ''' Copies through ToXml and FromXml, so every saved field is taken over; this constructor
        ''' does not read the settings file. The new list holds the same AKMFile items as the other
        ''' one.
        ''' </summary>
        Public Sub New(ByVal Other As IsmSettings)
            FromXml(Other.ToXml)
            PartTrackingSettings = New List(Of AKMFile)(Other.PartTrackingSettings)
            ChuckReferenceData = Other.ChuckReferenceData
        End Sub

        ''' <summary>
        ''' One external camera image per wafer quadrant.
        ''' </summary>
        Public Shared Function RequiredInspectionImages(ByVal WaferType As WaferTypeValue) As Integer
            ' Each of the three wafer types gives 4, matching the four quadrant alignments; any
            ' other value, such as an integer cast to the enum, throws.
            Select Case WaferType
                Case WaferTypeValue._200mmCircle, WaferTypeValue._300mmCircle, WaferTypeValue._340mmSquare
                    Return 4
                Case Else
                    Throw New ArgumentException("Unknown wafer type " & WaferType.ToString)
            End Select
        End Function

        Public Sub Save(ByVal Filename As String)
            ' The folder is created first so that saving to a new location works; CreateDirectory
            ' does nothing if the folder already exists.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Filename))
            ToXml.Save(Filename)
        End Sub

        Public Sub Load(ByVal Filename As String)
            FromXml(XElement.Load(Filename))
        End Sub

        ''' <summary>
        ''' The element names here must match the names FromXml looks up; a missing DieSize is
        ''' written as an empty element, which ParseSize reads back as Nothing.
        ''' </summary>
        Private Function ToXml() As XElement
            Dim Blob As BlobAnalysisSettings = MoldedDefectDetectionBlobAnalysisSettings
            Return New XElement("IsmSettings",
                New XElement("WaferType", WaferType.ToString),
                New XElement("MeasurementConfiguration", MeasurementConfiguration.ToString),
                New XElement("AutoMode", AutoMode.ToString),
                New XElement("DieSize", If(DieSize.HasValue, DieSize.Value.Width & ", " & DieSize.Value.Height, String.Empty)),
                New XElement("Measurement1GratingPosition", Measurement1GratingPosition.ToString),
                New XElement("Measurement2GratingPosition", Measurement2GratingPosition.ToString),
                New XElement("ExternalCameraExposureCount", ExternalCameraExposureCount),
                New XElement("Measurement1CameraExposureCount", Measurement1CameraExposureCount),
                New XElement("Measurement2CameraExposureCount", Measurement2CameraExposureCount),
                New XElement("ExternalCameraExposureTime", ExternalCameraExposureTime),
                New XElement("EdgeDetectionBinarizationThresholds", EdgeDetectionBinarizationThresholds.ToString),
                New XElement("MoldedDefectDetectionTrim", MoldedDefectDetectionTrim),
                New XElement("BlobDiscontinuityDistance", Blob.BlobDiscontinuityDistance),
                New XElement("MinimumBlobHeight", Blob.MinimumBlobHeight),
                New XElement("MinimumBlobPixels", Blob.MinimumBlobPixels),
                New XElement("MinimumBlobWidth", Blob.MinimumBlobWidth))
        End Function

        ''' <summary>
        ''' Takes the elements present; missing ones keep their value.
        ''' </summary>
        Private Sub FromXml(ByVal Root As XElement)
            ' A missing element gives Nothing, while an empty element gives an empty string, so
            ' only missing elements are skipped.
            Dim Value = Function(Name As String) As String
                            Dim e As XElement = Root.Element(Name)
                            Return If(e Is Nothing, Nothing, e.Value)
                        End Function
            ' Enum.Parse returns an Object, and it is assigned here by implicit conversion because
            ' this file does not set Option Strict On.
            If Value("WaferType") IsNot Nothing Then WaferType = [Enum].Parse(GetType(WaferTypeValue), Value("WaferType"))
            If Value("MeasurementConfiguration") IsNot Nothing Then MeasurementConfiguration = [Enum].Parse(GetType(MeasurementConfigurationValue), Value("MeasurementConfiguration"))
            If Value("AutoMode") IsNot Nothing Then AutoMode = Boolean.Parse(Value("AutoMode"))
            If Value("DieSize") IsNot Nothing Then DieSize = ParseSize(Value("DieSize"))
            If Value("Measurement1GratingPosition") IsNot Nothing Then Measurement1GratingPosition = New Single_w_length(Value("Measurement1GratingPosition"))
            If Value("Measurement2GratingPosition") IsNot Nothing Then Measurement2GratingPosition = New Single_w_length(Value("Measurement2GratingPosition"))
            ' CInt reads the text with the current culture.
            If Value("ExternalCameraExposureCount") IsNot Nothing Then ExternalCameraExposureCount = CInt(Value("ExternalCameraExposureCount"))
            If Value("Measurement1CameraExposureCount") IsNot Nothing Then Measurement1CameraExposureCount = CInt(Value("Measurement1CameraExposureCount"))
            If Value("Measurement2CameraExposureCount") IsNot Nothing Then Measurement2CameraExposureCount = CInt(Value("Measurement2CameraExposureCount"))
            If Value("ExternalCameraExposureTime") IsNot Nothing Then ExternalCameraExposureTime = CInt(Value("ExternalCameraExposureTime"))
            If Value("EdgeDetectionBinarizationThresholds") IsNot Nothing Then EdgeDetectionBinarizationThresholds = New MinMax_t(Value("EdgeDetectionBinarizationThresholds"))
            If Value("MoldedDefectDetectionTrim") IsNot Nothing Then MoldedDefectDetectionTrim = CInt(Value("MoldedDefectDetectionTrim"))
            ' Starting from a new BlobAnalysisSettings means a blob value missing from the XML
            ' takes that class's own initial value, not the value currently held.
            Dim Blob As New BlobAnalysisSettings
            If Value("BlobDiscontinuityDistance") IsNot Nothing Then Blob.BlobDiscontinuityDistance = CInt(Value("BlobDiscontinuityDistance"))
            If Value("MinimumBlobHeight") IsNot Nothing Then Blob.MinimumBlobHeight = CInt(Value("MinimumBlobHeight"))
            If Value("MinimumBlobPixels") IsNot Nothing Then Blob.MinimumBlobPixels = CInt(Value("MinimumBlobPixels"))
            If Value("MinimumBlobWidth") IsNot Nothing Then Blob.MinimumBlobWidth = CInt(Value("MinimumBlobWidth"))
            MoldedDefectDetectionBlobAnalysisSettings = Blob
        End Sub

        ''' <summary>
        ''' "640, 480" gives that size; an empty text gives Nothing.
        ''' </summary>
        Friend Shared Function ParseSize(ByVal Text As String) As Size?
            ' Null, empty or blank text gives Nothing, which stands for a molded wafer.
            If String.IsNullOrWhiteSpace(Text) Then Return Nothing
            Dim Parts As String() = Text.Split(","c)
            ' "640, 480" splits into "640" and " 480"; each part is trimmed and read as an
            ' invariant integer, giving 640 by 480. "640" alone has one part and throws here, and
            ' a part that is not a number throws from Integer.Parse.
            If Parts.Length <> 2 Then Throw New FormatException("A die size is written as 'width, height': '" & Text & "'.")
            Return New Size(Integer.Parse(Parts(0).Trim, CultureInfo.InvariantCulture), Integer.Parse(Parts(1).Trim, CultureInfo.InvariantCulture))
        End Function
    End Class
#End Region

#Region "Form"
    ''' <summary>
    ''' Created with the parameterless constructor, so the dialog starts from the values last saved
    ''' to the settings file.
    ''' </summary>
    Private mSettings As New IsmSettings
    Private cboWaferType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private cboMeasurementConfiguration As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private chkAutoMode As New CheckBox With {.AutoSize = True}
    Private txtDieSize As New TextBox
    Private txtMeasurement1GratingPosition As New TextBox
    Private txtMeasurement2GratingPosition As New TextBox
    ''' <summary>
    ''' ShowSettings assigns Value directly, which throws for a number outside Minimum and Maximum,
    ''' so these ranges must hold every value the settings can carry.
    ''' </summary>
    Private nudExternalCameraExposureCount As New NumericUpDown With {.Minimum = 1, .Maximum = 99}
    Private nudMeasurement1CameraExposureCount As New NumericUpDown With {.Minimum = 1, .Maximum = 99}
    Private nudMeasurement2CameraExposureCount As New NumericUpDown With {.Minimum = 1, .Maximum = 99}
    Private nudExternalCameraExposureTime As New NumericUpDown With {.Minimum = 10, .Maximum = 10000000}
    ''' <summary>
    ''' Minimum is left at its default of 0, so each threshold ranges from 0 to 65535.
    ''' </summary>
    Private nudThresholdMin As New NumericUpDown With {.Maximum = 65535}
    Private nudThresholdMax As New NumericUpDown With {.Maximum = 65535}
    Private nudTrim As New NumericUpDown With {.Maximum = 10000}
    Private nudBlobDiscontinuityDistance As New NumericUpDown With {.Maximum = 10000}
    Private nudMinimumBlobHeight As New NumericUpDown With {.Maximum = 10000}
    Private nudMinimumBlobPixels As New NumericUpDown With {.Maximum = 100000000}
    Private nudMinimumBlobWidth As New NumericUpDown With {.Maximum = 10000}

    Public Sub New()
        Text = "ISM Settings"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' The items are enum names, so SelectedItem can be set from ToString and read back with
        ' Enum.Parse.
        cboWaferType.Items.AddRange([Enum].GetNames(GetType(IsmSettings.WaferTypeValue)))
        cboMeasurementConfiguration.Items.AddRange([Enum].GetNames(GetType(IsmSettings.MeasurementConfigurationValue)))
        Dim Table As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
        ' The two-column table fills row by row, so each call places a caption on the left and its
        ' editor on the right; every editor is widened to at least 140 pixels.
        Dim AddRow = Sub(Caption As String, Editor As Control)
                         Editor.Width = Math.Max(Editor.Width, 140)
                         Table.Controls.Add(New Label With {.Text = Caption, .AutoSize = True, .Anchor = AnchorStyles.Left})
                         Table.Controls.Add(Editor)
                     End Sub
        AddRow("Wafer type", cboWaferType)
        AddRow("Measurement configuration", cboMeasurementConfiguration)
        AddRow("Auto mode", chkAutoMode)
        AddRow("Die size (pixels, 'w, h'; empty: molded)", txtDieSize)
        AddRow("Measurement 1 grating position", txtMeasurement1GratingPosition)
        AddRow("Measurement 2 grating position", txtMeasurement2GratingPosition)
        AddRow("External camera exposure count", nudExternalCameraExposureCount)
        AddRow("Measurement 1 camera exposure count", nudMeasurement1CameraExposureCount)
        AddRow("Measurement 2 camera exposure count", nudMeasurement2CameraExposureCount)
        AddRow("External camera exposure time (usec)", nudExternalCameraExposureTime)
        AddRow("Edge detection threshold minimum", nudThresholdMin)
        AddRow("Edge detection threshold maximum", nudThresholdMax)
        AddRow("Molded defect detection trim (pixels)", nudTrim)
        AddRow("Blob discontinuity distance (pixels)", nudBlobDiscontinuityDistance)
        AddRow("Minimum blob height (pixels)", nudMinimumBlobHeight)
        AddRow("Minimum blob pixels", nudMinimumBlobPixels)
        AddRow("Minimum blob width (pixels)", nudMinimumBlobWidth)
        Dim OK_Button As New Button With {.Text = "OK"}
        ' Cancel closes the dialog through its DialogResult alone; OK has none, so its click
        ' handler decides whether the dialog closes.
        Dim Cancel_Button As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        AddHandler OK_Button.Click, AddressOf OK_Button_Click
        Dim Buttons As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.RightToLeft, .Anchor = AnchorStyles.Right}
        ' Right-to-left flow puts the first control, Cancel, at the right edge, with OK to its
        ' left.
        Buttons.Controls.AddRange(New Control() {Cancel_Button, OK_Button})
        ' The empty label fills the caption column so the buttons land in the editor column.
        Table.Controls.Add(New Label)
        Table.Controls.Add(Buttons)
        Controls.Add(Table)
        ' Enter clicks OK and Esc clicks Cancel.
        AcceptButton = OK_Button : CancelButton = Cancel_Button
        ShowSettings()
    End Sub

    ''' <summary>
    ''' A copy of the settings given is edited, so Cancel leaves the caller's object as it was.
    ''' </summary>
    Public Property Settings As IsmSettings
        Get
            Return mSettings
        End Get
        Set(value As IsmSettings)
            ' Only a copy is stored, and the getter returns that copy, which OK has changed and
            ' saved.
            mSettings = New IsmSettings(value)
            ShowSettings()
        End Set
    End Property

    Private Sub ShowSettings()
        cboWaferType.SelectedItem = mSettings.WaferType.ToString
        cboMeasurementConfiguration.SelectedItem = mSettings.MeasurementConfiguration.ToString
        chkAutoMode.Checked = mSettings.AutoMode
        ' Written in the same "width, height" form that ParseSize reads back on OK.
        txtDieSize.Text = If(mSettings.DieSize.HasValue, mSettings.DieSize.Value.Width & ", " & mSettings.DieSize.Value.Height, String.Empty)
        txtMeasurement1GratingPosition.Text = mSettings.Measurement1GratingPosition.ToString
        txtMeasurement2GratingPosition.Text = mSettings.Measurement2GratingPosition.ToString
        nudExternalCameraExposureCount.Value = mSettings.ExternalCameraExposureCount
        nudMeasurement1CameraExposureCount.Value = mSettings.Measurement1CameraExposureCount
        nudMeasurement2CameraExposureCount.Value = mSettings.Measurement2CameraExposureCount
        nudExternalCameraExposureTime.Value = mSettings.ExternalCameraExposureTime
        nudThresholdMin.Value = CDec(mSettings.EdgeDetectionBinarizationThresholds.Min.val)
        nudThresholdMax.Value = CDec(mSettings.EdgeDetectionBinarizationThresholds.Max.val)
        nudTrim.Value = mSettings.MoldedDefectDetectionTrim
        nudBlobDiscontinuityDistance.Value = mSettings.MoldedDefectDetectionBlobAnalysisSettings.BlobDiscontinuityDistance
        nudMinimumBlobHeight.Value = mSettings.MoldedDefectDetectionBlobAnalysisSettings.MinimumBlobHeight
        nudMinimumBlobPixels.Value = mSettings.MoldedDefectDetectionBlobAnalysisSettings.MinimumBlobPixels
        nudMinimumBlobWidth.Value = mSettings.MoldedDefectDetectionBlobAnalysisSettings.MinimumBlobWidth
    End Sub

    ''' <summary>
    ''' Entries that do not read (die size, grating positions, thresholds) keep the dialog open.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' The checks and the text parsing come first, so any failure keeps the dialog open
            ' with nothing saved. A failure at the second grating position leaves DieSize and the
            ' first position of the copy already changed.
            If nudThresholdMin.Value >= nudThresholdMax.Value Then Throw New FormatException("The edge detection threshold minimum must be below its maximum.")
            mSettings.DieSize = IsmSettings.ParseSize(txtDieSize.Text)
            mSettings.Measurement1GratingPosition = New Single_w_length(txtMeasurement1GratingPosition.Text)
            mSettings.Measurement2GratingPosition = New Single_w_length(txtMeasurement2GratingPosition.Text)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "ISM Settings", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        ' The combo boxes are drop-down lists filled with enum names, so Enum.Parse receives a
        ' valid name whenever an item is selected.
        mSettings.WaferType = [Enum].Parse(GetType(IsmSettings.WaferTypeValue), cboWaferType.SelectedItem)
        mSettings.MeasurementConfiguration = [Enum].Parse(GetType(IsmSettings.MeasurementConfigurationValue), cboMeasurementConfiguration.SelectedItem)
        mSettings.AutoMode = chkAutoMode.Checked
        ' The Decimal values of the up-down controls are whole numbers, because DecimalPlaces
        ' keeps its default of 0, and they are narrowed implicitly to Integer.
        mSettings.ExternalCameraExposureCount = nudExternalCameraExposureCount.Value
        mSettings.Measurement1CameraExposureCount = nudMeasurement1CameraExposureCount.Value
        mSettings.Measurement2CameraExposureCount = nudMeasurement2CameraExposureCount.Value
        mSettings.ExternalCameraExposureTime = nudExternalCameraExposureTime.Value
        mSettings.EdgeDetectionBinarizationThresholds = New MinMax_t(nudThresholdMin.Value, nudThresholdMax.Value, units.length.none())
        mSettings.MoldedDefectDetectionTrim = nudTrim.Value
        ' Each OK builds a new BlobAnalysisSettings rather than changing the one held in the copy.
        mSettings.MoldedDefectDetectionBlobAnalysisSettings = New BlobAnalysisSettings With {
            .BlobDiscontinuityDistance = nudBlobDiscontinuityDistance.Value, .MinimumBlobHeight = nudMinimumBlobHeight.Value,
            .MinimumBlobPixels = nudMinimumBlobPixels.Value, .MinimumBlobWidth = nudMinimumBlobWidth.Value}
        ' The file is written before DialogResult is set, and setting DialogResult is what closes
        ' the modal dialog.
        mSettings.Save(IsmSettings.SettingsFilename)
        DialogResult = DialogResult.OK
    End Sub
#End Region

End Class
