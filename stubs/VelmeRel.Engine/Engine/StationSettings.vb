' Stand-in for the station configuration of the maker's analysis engine (not served by any
' registry): the simulated station is described by Engine.xml in the program's folder, or by the
' file named in the environment variable VELMEREL_ENGINE_CONFIG. Every element is optional:
'   <Engine>
'     <Equipment>EQUIPMENT_DFP</Equipment>          an AnalysisEngine.Equipment_t name
'     <BasePlatform>...</BasePlatform>              default: the Equipment
'     <SerialNumber>17</SerialNumber>
'     <ThermalSource>Radiant</ThermalSource>        AnalysisEngine.ThermalSource_t name
'     <Camera Datafile="Sample.akx_phase" Model="Simulated camera" Width="" Height=""
'             DICCameraGroup="All" Noise="2" FringeHeight="10 mil"/>  the simulated camera (DIC: 2 or 4
'                                                   cameras by group)
'     <Stage Name="fringe" Travel="1000 mil" Position="500 mil" Speed="400 mil"/>   repeatable
'     <TemperatureController Thermocouples="4" Ambient="25" RatePerSecond="2"/>
'     <Device Type="MisumiStage" Port="COM2"/>       other simulated devices on a port / serial number
'     <Device Type="PylonCamera" Model="acA4112-20um" Serial="40000001" Image="frame.png"/>  a Basler camera
'   </Engine>
' Relative file names are taken from the folder of the settings file.
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq
Imports VelmeRel.Utility

Namespace VelmeRel.Engine

    Public Class StationSettings

        Public Const EnvironmentVariable As String = "VELMEREL_ENGINE_CONFIG"
        Public Const DefaultFilename As String = "Engine.xml"

        Public Property Equipment As AnalysisEngine.Equipment_t = AnalysisEngine.Equipment_t.Thermoire
        Public Property BasePlatform As AnalysisEngine.Equipment_t = AnalysisEngine.Equipment_t.Thermoire
        Public Property SerialNumber As Integer = 1
        Public Property ThermalSource As AnalysisEngine.ThermalSource_t = AnalysisEngine.ThermalSource_t.NONE
        Public Property SourceDescription As String = "built-in defaults"
        Public Property Folder As String = AppDomain.CurrentDomain.BaseDirectory

        ' Camera
        Public Property CameraDatafile As String = ""
        Public Property CameraModel As String = "Simulated camera"
        Public Property CameraResolution As Size = Size.Empty
        Public Property DICCameraGroup As Drivers.ICameraDriver.DICCameraGroupEnum = Drivers.ICameraDriver.DICCameraGroupEnum.LeftRight
        Public Property CameraNoise As Single = 1.0F
        ''' <summary>The fringe height of the simulated optics (Nothing: the data file's fringe value).</summary>
        Public Property CameraFringeHeight As Single_w_length

        ' Stages: name (fringe, part, ...) -> travel, start position, speed (Single_w_length text)
        Public ReadOnly Property Stages As New Dictionary(Of String, StageSettings)(StringComparer.OrdinalIgnoreCase)

        ' Temperature controller (Nothing: the station has none)
        Public Property TemperatureController As TemperatureControllerSettings

        ' Other simulated devices (lens controllers, PLCs, stages on serial ports ...)
        Public ReadOnly Property Devices As New List(Of DeviceSettings)

        Public Class StageSettings
            Public Property Name As String
            Public Property Travel As New Single_w_length(1000, units.length.mil)
            Public Property Position As New Single_w_length(500, units.length.mil)
            Public Property Speed As New Single_w_length(400, units.length.mil)
        End Class

        Public Class TemperatureControllerSettings
            Public Property Thermocouples As Integer = 4
            Public Property Ambient As Single = 25.0F
            Public Property RatePerSecond As Single = 2.0F
        End Class

        ''' <summary>A simulated device: its type, and the port / serial number / model it answers on.</summary>
        Public Class DeviceSettings
            Public Property Type As String
            Public ReadOnly Property Attributes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            Public Function Attribute(Name As String, Optional DefaultValue As String = "") As String
                Dim value As String = Nothing
                If Attributes.TryGetValue(Name, value) Then Return value
                Return DefaultValue
            End Function
        End Class

        ''' <summary>The simulated devices of one type (case-insensitive).</summary>
        Public Function DevicesOfType(Type As String) As List(Of DeviceSettings)
            Return Devices.Where(Function(d) String.Equals(d.Type, Type, StringComparison.OrdinalIgnoreCase)).ToList()
        End Function

        ''' <summary>The settings file in use: VELMEREL_ENGINE_CONFIG, else Engine.xml in the program's folder.</summary>
        Public Shared Function SettingsFilename() As String
            Dim named As String = Environment.GetEnvironmentVariable(EnvironmentVariable)
            If Not String.IsNullOrWhiteSpace(named) Then Return Path.GetFullPath(named)
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DefaultFilename)
        End Function

        Public Shared Function Load() As StationSettings
            Dim filename As String = SettingsFilename()
            If Not File.Exists(filename) Then
                If Not String.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable(EnvironmentVariable)) Then
                    Throw New FileNotFoundException("The engine settings file named by " & EnvironmentVariable & " does not exist.", filename)
                End If
                Dim defaults As New StationSettings
                defaults.TemperatureController = New TemperatureControllerSettings
                defaults.AddDefaultDevices()
                Return defaults
            End If
            Return Parse(XDocument.Load(filename), filename)
        End Function

        Public Shared Function Parse(Document As XDocument, Filename As String) As StationSettings
            Dim s As New StationSettings
            s.SourceDescription = Filename
            s.Folder = Path.GetDirectoryName(Path.GetFullPath(Filename))
            Dim root As XElement = Document.Root
            Dim text As Func(Of String, String) = Function(name) root.Elements().FirstOrDefault(Function(x) String.Equals(x.Name.LocalName, name, StringComparison.OrdinalIgnoreCase))?.Value.Trim()

            Dim equipment As String = text("Equipment")
            If Not String.IsNullOrEmpty(equipment) Then s.Equipment = ParseEnum(Of AnalysisEngine.Equipment_t)(equipment, "Equipment")
            Dim base As String = text("BasePlatform")
            s.BasePlatform = If(String.IsNullOrEmpty(base), s.Equipment, ParseEnum(Of AnalysisEngine.Equipment_t)(base, "BasePlatform"))
            Dim serial As String = text("SerialNumber")
            If Not String.IsNullOrEmpty(serial) Then s.SerialNumber = Integer.Parse(serial, CultureInfo.InvariantCulture)
            Dim source As String = text("ThermalSource")
            If Not String.IsNullOrEmpty(source) Then s.ThermalSource = ParseEnum(Of AnalysisEngine.ThermalSource_t)(source, "ThermalSource")

            For Each element As XElement In root.Elements()
                Dim attr As Func(Of String, String) = Function(name) element.Attributes().FirstOrDefault(Function(a) String.Equals(a.Name.LocalName, name, StringComparison.OrdinalIgnoreCase))?.Value
                Select Case element.Name.LocalName.ToLowerInvariant()
                    Case "camera"
                        If attr("Datafile") IsNot Nothing Then s.CameraDatafile = s.ResolvePath(attr("Datafile"))
                        If attr("Model") IsNot Nothing Then s.CameraModel = attr("Model")
                        If attr("Width") IsNot Nothing AndAlso attr("Height") IsNot Nothing Then
                            s.CameraResolution = New Size(Integer.Parse(attr("Width"), CultureInfo.InvariantCulture), Integer.Parse(attr("Height"), CultureInfo.InvariantCulture))
                        End If
                        If attr("DICCameraGroup") IsNot Nothing Then s.DICCameraGroup = ParseEnum(Of Drivers.ICameraDriver.DICCameraGroupEnum)(attr("DICCameraGroup"), "DICCameraGroup")
                        If attr("Noise") IsNot Nothing Then s.CameraNoise = Single.Parse(attr("Noise"), CultureInfo.InvariantCulture)
                        If attr("FringeHeight") IsNot Nothing Then s.CameraFringeHeight = New Single_w_length(attr("FringeHeight"))
                    Case "stage"
                        Dim stage As New StageSettings With {.Name = If(attr("Name"), "fringe")}
                        If attr("Travel") IsNot Nothing Then stage.Travel = New Single_w_length(attr("Travel"))
                        If attr("Position") IsNot Nothing Then stage.Position = New Single_w_length(attr("Position"))
                        If attr("Speed") IsNot Nothing Then stage.Speed = New Single_w_length(attr("Speed"))
                        s.Stages(stage.Name) = stage
                    Case "temperaturecontroller"
                        Dim tc As New TemperatureControllerSettings
                        If attr("Thermocouples") IsNot Nothing Then tc.Thermocouples = Integer.Parse(attr("Thermocouples"), CultureInfo.InvariantCulture)
                        If attr("Ambient") IsNot Nothing Then tc.Ambient = Single.Parse(attr("Ambient"), CultureInfo.InvariantCulture)
                        If attr("RatePerSecond") IsNot Nothing Then tc.RatePerSecond = Single.Parse(attr("RatePerSecond"), CultureInfo.InvariantCulture)
                        s.TemperatureController = tc
                    Case "device"
                        Dim device As New DeviceSettings With {.Type = attr("Type")}
                        For Each a As XAttribute In element.Attributes()
                            device.Attributes(a.Name.LocalName) = a.Value
                        Next
                        s.Devices.Add(device)
                End Select
            Next
            s.AddDefaultDevices()
            Return s
        End Function

        ''' <summary>
        ''' Every station has a fringe (grating / optics) stage and a part (sample) stage; the camera
        ''' station without settings file an oven; the DFP station a Misumi stage on COM2 (its
        ''' calibration moves it); the TTSM-JS station its PLC on COM1, sample loader on COM5 and
        ''' scanning camera (a pylon camera); the ISM station its PLC on COM1, its grating at the top
        ''' and its external inspection camera (a pylon camera). A device type the file names is not added.
        ''' </summary>
        Private Sub AddDefaultDevices()
            If Equipment = AnalysisEngine.Equipment_t.ISM AndAlso Not Stages.ContainsKey("fringe") Then Stages("fringe") = New StageSettings With {.Name = "fringe", .Position = New Single_w_length(0, units.length.mil)}
            For Each name As String In {"fringe", "part"}
                If Not Stages.ContainsKey(name) Then Stages(name) = New StageSettings With {.Name = name}
            Next
            Select Case Equipment
                Case AnalysisEngine.Equipment_t.EQUIPMENT_DFP
                    AddDevice("MisumiStage", "COM2")
                Case AnalysisEngine.Equipment_t.EQUIPMENT_TTSM_JS
                    AddDevice("TtsmPlc", "COM1")
                    AddDevice("AnimaticsStage", "COM5")
                    AddDevice("PylonCamera", "")
                Case AnalysisEngine.Equipment_t.EQUIPMENT_IN_SITU_HIGH_TEMP_STRESS_MEASUREMENT
                    AddDevice("IsmPlc", "COM1")
                    AddDevice("PylonCamera", "")
            End Select
        End Sub

        Private Sub AddDevice(Type As String, Port As String)
            If DevicesOfType(Type).Count > 0 Then Return
            Dim d As New DeviceSettings With {.Type = Type}
            d.Attributes("Type") = Type
            d.Attributes("Port") = Port
            Devices.Add(d)
        End Sub

        Public Function ResolvePath(Name As String) As String
            If String.IsNullOrWhiteSpace(Name) Then Return Name
            Dim normalized As String = Name.Replace("\"c, Path.DirectorySeparatorChar)
            If Path.IsPathRooted(normalized) Then Return normalized
            Return Path.GetFullPath(Path.Combine(Folder, normalized))
        End Function

        Private Shared Function ParseEnum(Of T As Structure)(Value As String, Setting As String) As T
            Dim result As T
            If [Enum].TryParse(Of T)(Value.Trim(), True, result) AndAlso [Enum].IsDefined(GetType(T), result) Then Return result
            Throw New FormatException("Engine settings: '" & Value & "' is not a valid " & Setting & ".")
        End Function

    End Class

End Namespace
