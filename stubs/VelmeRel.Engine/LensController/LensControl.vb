' Stand-in for the maker's lens-control panel and lens-controller devices (VelmeRel.LensController,
' not served by any registry). LensControl is the panel (presets, iris / zoom / focus, focus
' indicator) of a lens without a controller; its subclasses drive a simulated controller found
' among the station's devices (Engine.xml):
'   <Device Type="ComputarLens" Serial="C123" Model="M12Z0918"/>
'   <Device Type="TelrovexLens" Port="COM6" Serial="T1"/>     (Velmerel controller)
'   <Device Type="AkroLens" Port="COM7" Serial="A1"/>         (Velmerel controller of an Akro/Birger pair)
'   <Device Type="BirgerEF232" Port="COM8" Serial="B1" Lens="Canon EF 100mm f/2.8 Macro USM"/>
' A simulated controller keeps its iris, zoom and focus positions on the device, so they survive
' the program's restarts within the process.
Imports System.Globalization
Imports VelmeRel.LensController.PresetManager

Namespace VelmeRel.LensController

    ''' <summary>The focus adjustment buttons of the lens control panel (colour, size of step).</summary>
    Public Class ControlPanel
        Public Enum FocusAmountValue
            YellowCoarse1
            OrangeFine2
            RedFine1
            GreenFine1
            BlueFine2
            CyanCoarse1
        End Enum
    End Class

    Public Class LensControl
        Inherits UserControl

        ''' <summary>The user asks for the focus indicator: the host grabs ExposureCount frames and sets FocusValue.</summary>
        Public Event CalculateFocusIndicatorValue(sender As Object, ExposureCount As Integer)

        Private ReadOnly mDescription As String
        Private mPresets As New List(Of Preset)
        Private mCurrent As Preset
        Private mFocusValue As Integer = -1
        Private ReadOnly lblTitle As New Label
        Private ReadOnly cmbPresets As New ComboBox
        Private ReadOnly nudIris As New NumericUpDown
        Private ReadOnly nudZoom As New NumericUpDown
        Private ReadOnly nudFocus As New NumericUpDown
        Private ReadOnly btnApply As New Button
        Private ReadOnly btnSavePreset As New Button
        Private ReadOnly btnConfigureFromFile As New Button
        Private ReadOnly btnFocus As New Button
        Private ReadOnly lblFocusValue As New Label

        ''' <summary>A panel for a lens without a controller (nothing moves).</summary>
        Public Sub New(Description As String)
            mDescription = Description
            Size = New Size(260, 200)
            lblTitle.Text = Description & " Lens"
            lblTitle.SetBounds(4, 4, 250, 18)
            cmbPresets.DropDownStyle = ComboBoxStyle.DropDownList
            cmbPresets.SetBounds(4, 26, 160, 21)
            AddHandler cmbPresets.SelectionChangeCommitted, Sub() If cmbPresets.SelectedItem IsNot Nothing Then ConfigureLens(DirectCast(cmbPresets.SelectedItem, Preset))
            btnSavePreset.Text = "Save..."
            btnSavePreset.SetBounds(170, 25, 80, 23)
            AddHandler btnSavePreset.Click, AddressOf btnSavePreset_Click
            Dim y As Integer = 54
            For Each item As Tuple(Of String, NumericUpDown) In {Tuple.Create("Iris", nudIris), Tuple.Create("Zoom", nudZoom), Tuple.Create("Focus", nudFocus)}
                Dim label As New Label With {.Text = item.Item1, .AutoSize = False}
                label.SetBounds(4, y + 2, 50, 18)
                item.Item2.SetBounds(60, y, 100, 20)
                Controls.Add(label)
                Controls.Add(item.Item2)
                y += 26
            Next
            btnApply.Text = "Move"
            btnApply.SetBounds(170, 54, 80, 23)
            AddHandler btnApply.Click, Sub() ConfigureLens(New Preset With {.Iris = CInt(nudIris.Value), .Zoom = CInt(nudZoom.Value), .Focus = CInt(nudFocus.Value)})
            btnFocus.Text = "Focus value"
            btnFocus.SetBounds(4, y + 4, 100, 23)
            AddHandler btnFocus.Click, Sub() RaiseEvent CalculateFocusIndicatorValue(Me, 3)
            lblFocusValue.SetBounds(110, y + 8, 145, 18)
            btnConfigureFromFile.Text = "Configure from file..."
            btnConfigureFromFile.SetBounds(4, y + 32, 150, 23)
            AddHandler btnConfigureFromFile.Click, AddressOf btnConfigureFromFile_Click
            Controls.AddRange(New Control() {lblTitle, cmbPresets, btnSavePreset, btnApply, btnFocus, lblFocusValue, btnConfigureFromFile})
            SetRanges()
            ShowFocusValue()
        End Sub

        Public ReadOnly Property Description As String
            Get
                Return mDescription
            End Get
        End Property

        ''' <summary>The lens model (of its controller); empty without one.</summary>
        Public Overridable ReadOnly Property Model As String
            Get
                Return ""
            End Get
        End Property

        Public Overridable ReadOnly Property LensDescription As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>The position ranges the lens accepts (iris, zoom, focus).</summary>
        Public Overridable ReadOnly Property IrisRange As Point
            Get
                Return New Point(0, 100)
            End Get
        End Property

        Public Overridable ReadOnly Property ZoomRange As Point
            Get
                Return New Point(0, 1000)
            End Get
        End Property

        Public Overridable ReadOnly Property FocusRange As Point
            Get
                Return New Point(0, 10000)
            End Get
        End Property

        Private Sub SetRanges()
            nudIris.Minimum = IrisRange.X : nudIris.Maximum = IrisRange.Y
            nudZoom.Minimum = ZoomRange.X : nudZoom.Maximum = ZoomRange.Y
            nudFocus.Minimum = FocusRange.X : nudFocus.Maximum = FocusRange.Y
        End Sub

        Public Property CalculateFocusEnabled As Boolean
            Get
                Return btnFocus.Enabled
            End Get
            Set(value As Boolean)
                btnFocus.Enabled = value
            End Set
        End Property

        Public Property FocusValueControlsVisible As Boolean
            Get
                Return btnFocus.Visible
            End Get
            Set(value As Boolean)
                btnFocus.Visible = value
                lblFocusValue.Visible = value
            End Set
        End Property

        Public Property ConfigureFromFileButtonVisible As Boolean
            Get
                Return btnConfigureFromFile.Visible
            End Get
            Set(value As Boolean)
                btnConfigureFromFile.Visible = value
            End Set
        End Property

        ''' <summary>The last focus indicator value (-1: none).</summary>
        Public Property FocusValue As Integer
            Get
                Return mFocusValue
            End Get
            Set(value As Integer)
                mFocusValue = value
                ShowFocusValue()
            End Set
        End Property

        ''' <summary>The spread of the focus indicator values of the last calculation.</summary>
        Public Property FocusValueRange As Integer

        Private Sub ShowFocusValue()
            lblFocusValue.Text = If(mFocusValue < 0, "", mFocusValue.ToString(CultureInfo.InvariantCulture) & If(FocusValueRange > 0, " ± " & (FocusValueRange / 2).ToString("F0", CultureInfo.InvariantCulture), ""))
        End Sub

        Public Property Presets As List(Of Preset)
            Get
                Return mPresets
            End Get
            Set(value As List(Of Preset))
                mPresets = If(value, New List(Of Preset))
                RefreshPresets()
            End Set
        End Property

        Private Sub RefreshPresets()
            cmbPresets.Items.Clear()
            For Each p As Preset In mPresets
                cmbPresets.Items.Add(p)
            Next
        End Sub

        ''' <summary>The lens setting now (a preset, or the positions without a name).</summary>
        Public Property CurrentPreset As Preset
            Get
                Return mCurrent
            End Get
            Set(value As Preset)
                If value IsNot Nothing Then ConfigureLens(value) Else mCurrent = Nothing
            End Set
        End Property

        ''' <summary>True when every value the preset sets is inside the lens's range.</summary>
        Public Function ValidatePresetValues(Preset As Preset) As Boolean
            If Preset Is Nothing Then Return False
            Return InRange(Preset.Iris, IrisRange) AndAlso InRange(Preset.Zoom, ZoomRange) AndAlso InRange(Preset.Focus, FocusRange)
        End Function

        Private Shared Function InRange(Value As Integer?, Range As Point) As Boolean
            Return Not Value.HasValue OrElse (Value.Value >= Range.X AndAlso Value.Value <= Range.Y)
        End Function

        Public Sub AddPreset(Preset As Preset)
            If mPresets.Any(Function(p) p.Name.Equals(Preset.Name)) Then Throw New ArgumentException("A preset named '" & Preset.Name & "' exists.")
            mPresets.Add(Preset)
            RefreshPresets()
        End Sub

        Public Sub OverwritePreset(Preset As Preset)
            Dim index As Integer = mPresets.FindIndex(Function(p) p.Name.Equals(Preset.Name))
            If index < 0 Then
                mPresets.Add(Preset)
            Else
                mPresets(index) = Preset
            End If
            RefreshPresets()
        End Sub

        ''' <summary>Moves the lens to the values the preset sets (the others stay) and makes it current.</summary>
        Public Sub ConfigureLens(Preset As Preset)
            If Not ValidatePresetValues(Preset) Then Throw New ArgumentOutOfRangeException(NameOf(Preset), "The lens preset '" & Preset.NIZF_as_CSV & "' is out of the lens's range.")
            Dim now As Preset = ReadPositions()
            Dim target As New Preset With {.Name = Preset.Name,
                .Iris = If(Preset.Iris, now.Iris), .Zoom = If(Preset.Zoom, now.Zoom), .Focus = If(Preset.Focus, now.Focus)}
            MoveTo(target)
            mCurrent = target
            If target.Iris.HasValue Then nudIris.Value = target.Iris.Value
            If target.Zoom.HasValue Then nudZoom.Value = target.Zoom.Value
            If target.Focus.HasValue Then nudFocus.Value = target.Focus.Value
        End Sub

        ''' <summary>The controller's positions (a lens without a controller keeps what it was set to).</summary>
        Protected Overridable Function ReadPositions() As Preset
            Return If(mCurrent, New Preset)
        End Function

        Protected Overridable Sub MoveTo(Target As Preset)
        End Sub

        ''' <summary>Releases the controller.</summary>
        Public Overridable Sub ShutDown()
        End Sub

        Private Sub btnSavePreset_Click(sender As Object, e As EventArgs)
            Dim name As String = InputBoxName()
            If String.IsNullOrWhiteSpace(name) Then Return
            OverwritePreset(New Preset With {.Name = name, .Iris = CInt(nudIris.Value), .Zoom = CInt(nudZoom.Value), .Focus = CInt(nudFocus.Value)})
        End Sub

        Private Function InputBoxName() As String
            Return Microsoft.VisualBasic.Interaction.InputBox("Preset name:", mDescription & " Lens", If(mCurrent Is Nothing, "", mCurrent.Name))
        End Function

        ''' <summary>Loads the presets of this lens from a lens configuration file.</summary>
        Private Sub btnConfigureFromFile_Click(sender As Object, e As EventArgs)
            Using dialog As New OpenFileDialog With {.Filter = "Lens configuration (*." & LensControllerConfiguration.FileExtension & ")|*." & LensControllerConfiguration.FileExtension}
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                Dim configuration As New LensControllerConfiguration(dialog.FileName)
                Dim first As LensControllerProperties = configuration.Controllers.FirstOrDefault()
                If first IsNot Nothing Then Presets = first.Presets.Where(Function(p) ValidatePresetValues(p)).ToList()
            End Using
        End Sub

    End Class

    ''' <summary>A lens control over a simulated controller device of the station.</summary>
    Public MustInherit Class SimulatedLensControl
        Inherits LensControl

        Private ReadOnly mDevice As VelmeRel.Engine.SimulatedDevice

        Protected Sub New(Description As String, Device As VelmeRel.Engine.SimulatedDevice)
            MyBase.New(Description)
            If Device Is Nothing Then Throw New LensControllerNotFoundException("No lens controller answers for the " & Description & " lens.")
            mDevice = Device
        End Sub

        Protected ReadOnly Property Device As VelmeRel.Engine.SimulatedDevice
            Get
                Return mDevice
            End Get
        End Property

        Public Overrides ReadOnly Property Model As String
            Get
                Return mDevice.Setting("Model", mDevice.Type)
            End Get
        End Property

        Public Overrides ReadOnly Property LensDescription As String
            Get
                Return mDevice.Setting("Lens", mDevice.Setting("Model", mDevice.Type))
            End Get
        End Property

        Protected Overrides Function ReadPositions() As Preset
            Dim p As New Preset
            Dim value As Object = Nothing
            If mDevice.State.TryGetValue("Iris", value) Then p.Iris = CInt(value)
            If mDevice.State.TryGetValue("Zoom", value) Then p.Zoom = CInt(value)
            If mDevice.State.TryGetValue("Focus", value) Then p.Focus = CInt(value)
            Return p
        End Function

        Protected Overrides Sub MoveTo(Target As Preset)
            If Target.Iris.HasValue Then mDevice.State("Iris") = Target.Iris.Value
            If Target.Zoom.HasValue Then mDevice.State("Zoom") = Target.Zoom.Value
            If Target.Focus.HasValue Then mDevice.State("Focus") = Target.Focus.Value
        End Sub

        ''' <summary>The device whose Serial setting is SerialNumber among the station's devices of Type.</summary>
        Friend Shared Function FindBySerial(Type As String, SerialNumber As String) As VelmeRel.Engine.SimulatedDevice
            Return VelmeRel.Engine.SimulatedDevice.OfType(Type).FirstOrDefault(Function(d) d.Setting("Serial") = SerialNumber)
        End Function

        Friend Shared Function FindOnPort(Type As String, Port As String) As VelmeRel.Engine.SimulatedDevice
            If Not VelmeRel.PortIO.SerialIO.ComPortExists(Port) Then Throw New VelmeRel.PortIO.SerialIO.Exceptions.PortDoesNotExist(Port)
            Return VelmeRel.Engine.SimulatedDevice.OnPort(Port, Type)
        End Function
    End Class

    Public Class ComputarLensControl
        Inherits SimulatedLensControl

        Public Class ConnectedComputarLens
            Public Property Serial As String
            Public Property Model As String
        End Class

        ''' <summary>The Computar lenses connected (USB, found by serial number).</summary>
        Public Shared Function ConnectedDevices() As List(Of ConnectedComputarLens)
            Return VelmeRel.Engine.SimulatedDevice.OfType("ComputarLens").Select(Function(d) New ConnectedComputarLens With {.Serial = d.Setting("Serial"), .Model = d.Setting("Model", "Computar")}).ToList()
        End Function

        Public Sub New(Description As String, SerialNumber As String)
            MyBase.New(Description, FindBySerial("ComputarLens", SerialNumber))
        End Sub
    End Class

    ''' <summary>The Velmerel (Telrovex) lens controller on a serial port.</summary>
    Public Class TelrovexLensControl
        Inherits SimulatedLensControl

        Public Sub New(Description As String, ComPort As String)
            MyBase.New(Description, FindOnPort("TelrovexLens", ComPort))
        End Sub
    End Class

    Public Class TelrovexLensController
        Public Class ConnectedTelrovexLensController
            Public Property Serial As String
            Public Property ComPort As String
        End Class

        Public Shared Function ConnectedDevices() As List(Of ConnectedTelrovexLensController)
            Return VelmeRel.Engine.SimulatedDevice.OfType("TelrovexLens").Select(Function(d) New ConnectedTelrovexLensController With {.Serial = d.Setting("Serial"), .ComPort = d.Port}).ToList()
        End Function
    End Class

    ''' <summary>The Velmerel (Akro) iris / zoom controller on a serial port.</summary>
    Public Class AkroLensControl
        Inherits SimulatedLensControl

        Public Sub New(Description As String, ComPort As String)
            MyBase.New(Description, FindOnPort("AkroLens", ComPort))
        End Sub
    End Class

    Public Class AkroLensController
        Public Class ConnectedAkroLensController
            Public Property SerialNumber As String
            Public Property ComPort As String
        End Class

        Public Shared Function ConnectedDevices() As List(Of ConnectedAkroLensController)
            Return VelmeRel.Engine.SimulatedDevice.OfType("AkroLens").Select(Function(d) New ConnectedAkroLensController With {.SerialNumber = d.Setting("Serial"), .ComPort = d.Port}).ToList()
        End Function
    End Class

    ''' <summary>The Birger EF232 adapter (focus of a Canon EF lens) on a serial port.</summary>
    Public Class BirgerCanonEF232
        ''' <summary>The port of the Birger adapter with this serial number, or "".</summary>
        Public Shared Function ComPortWithSerialNumber(SerialNumber As String) As String
            Dim d As VelmeRel.Engine.SimulatedDevice = VelmeRel.Engine.SimulatedDevice.OfType("BirgerEF232").FirstOrDefault(Function(x) x.Setting("Serial") = SerialNumber)
            Return If(d Is Nothing, "", d.Port)
        End Function
    End Class

    Public Class BirgerCanonEF232Control
        Inherits SimulatedLensControl

        Public Sub New(Description As String, ComPort As String)
            MyBase.New(Description, FindOnPort("BirgerEF232", ComPort))
        End Sub
    End Class

    ''' <summary>An Akro controller (iris, zoom) together with a Birger adapter (focus).</summary>
    Public Class AkroBirgerLensControl
        Inherits SimulatedLensControl

        Private ReadOnly mBirger As VelmeRel.Engine.SimulatedDevice

        Public Sub New(Description As String, AkroComPort As String, BirgerComPort As String)
            MyBase.New(Description, FindOnPort("AkroLens", AkroComPort))
            mBirger = FindOnPort("BirgerEF232", BirgerComPort)
            If mBirger Is Nothing Then Throw New LensControllerNotFoundException("No Birger EF232 adapter on " & BirgerComPort & ".")
        End Sub

        Public Overrides ReadOnly Property LensDescription As String
            Get
                Return mBirger.Setting("Lens", "Canon EF lens")
            End Get
        End Property

        Protected Overrides Function ReadPositions() As Preset
            Dim p As Preset = MyBase.ReadPositions()
            Dim value As Object = Nothing
            p.Focus = If(mBirger.State.TryGetValue("Focus", value), CType(CInt(value), Integer?), Nothing)
            Return p
        End Function

        Protected Overrides Sub MoveTo(Target As Preset)
            MyBase.MoveTo(New Preset With {.Iris = Target.Iris, .Zoom = Target.Zoom})
            If Target.Focus.HasValue Then mBirger.State("Focus") = Target.Focus.Value
        End Sub
    End Class

End Namespace
