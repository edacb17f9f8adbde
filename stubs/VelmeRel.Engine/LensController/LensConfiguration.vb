' Stand-in for the maker's lens-controller configuration library (VelmeRel.LensController, not
' served by any registry): lens presets (name, iris, zoom, focus), the settings of each lens
' controller of a station (location, manufacturers, serial numbers, presets, last state) and the
' configuration file that holds them (.akxLensConfiguration, plain XML):
'   <LensControllerConfiguration Definition="Camera" Description="12-96mm Zoom">
'     <LensController Location="CameraLens" Manufacturer1="Computar" SerialNumber1="C123"
'                     Manufacturer2="" SerialNumber2="" BirgerLens="" Description="">
'       <Presets>Wide,10,0,500|Close,20,800,4000</Presets>
'       <LastState>,10,0,500</LastState>
'     </LensController>
'   </LensControllerConfiguration>
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq

Namespace VelmeRel.LensController

    ''' <summary>Lens presets and their text forms.</summary>
    Public Class PresetManager

        ''' <summary>A lens setting: iris, zoom and focus positions (each optional), under a name.</summary>
        Public Class Preset
            Public Property Name As String = ""
            Public Property Iris As Integer?
            Public Property Zoom As Integer?
            Public Property Focus As Integer?

            Public Sub New()
            End Sub

            ''' <summary>Reads "Name,Iris,Zoom,Focus" (NIZF_as_CSV); an empty field has no value.</summary>
            Public Sub New(NIZF As String)
                If NIZF Is Nothing Then Throw New ArgumentNullException(NameOf(NIZF))
                Dim parts As String() = NIZF.Split(","c)
                If parts.Length <> 4 Then Throw New FormatException("A lens preset is 'Name,Iris,Zoom,Focus': '" & NIZF & "'.")
                Name = parts(0).Trim()
                Iris = ParseValue(parts(1), NIZF)
                Zoom = ParseValue(parts(2), NIZF)
                Focus = ParseValue(parts(3), NIZF)
            End Sub

            Public Sub New(Other As Preset)
                If Other Is Nothing Then Throw New ArgumentNullException(NameOf(Other))
                Name = Other.Name
                Iris = Other.Iris
                Zoom = Other.Zoom
                Focus = Other.Focus
            End Sub

            Private Shared Function ParseValue(Text As String, Whole As String) As Integer?
                If String.IsNullOrWhiteSpace(Text) Then Return Nothing
                Dim v As Integer
                If Not Integer.TryParse(Text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, v) Then Throw New FormatException("Invalid lens preset value in '" & Whole & "'.")
                Return v
            End Function

            Public ReadOnly Property NIZF_as_CSV As String
                Get
                    Return String.Join(",", {Name, Text(Iris), Text(Zoom), Text(Focus)})
                End Get
            End Property

            Private Shared Function Text(Value As Integer?) As String
                Return If(Value.HasValue, Value.Value.ToString(CultureInfo.InvariantCulture), "")
            End Function

            Public Overrides Function ToString() As String
                Return Name
            End Function
        End Class

        ''' <summary>Presets written NIZF_as_CSV and joined by Separator.</summary>
        Public Shared Function PresetListFromString(Text As String, Separator As String) As List(Of Preset)
            Dim result As New List(Of Preset)
            If String.IsNullOrWhiteSpace(Text) Then Return result
            For Each part As String In Text.Split({Separator}, StringSplitOptions.RemoveEmptyEntries)
                result.Add(New Preset(part))
            Next
            Return result
        End Function

        Public Shared Function PresetListToString(Presets As IEnumerable(Of Preset), Separator As String) As String
            Return String.Join(Separator, Presets.Select(Function(p) p.NIZF_as_CSV))
        End Function

    End Class

    ''' <summary>Some preset descriptions could not be read; ValidPresets holds the others.</summary>
    Public Class InvalidPresetDescriptionsException
        Inherits Exception

        Public Sub New(Message As String, ValidPresets As List(Of PresetManager.Preset))
            MyBase.New(Message)
            Me.ValidPresets = ValidPresets
        End Sub

        Public ReadOnly Property ValidPresets As List(Of PresetManager.Preset)
    End Class

    Public Class LensControllerNotFoundException
        Inherits Exception
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class LensControllerConnectionException
        Inherits Exception
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class UnsupportedLensControllerVendorException
        Inherits Exception
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    ''' <summary>The settings of one lens controller of a station.</summary>
    Public Class LensControllerProperties

        ' Where the lens is. Generations of names: Top / CameraLens / DfpCameraLens are the (DFP)
        ' camera lens, Bottom / ProjectorLens / DfpProjectorLens the DFP projector lens, Left /
        ' LeftDicCameraLens ... the DIC camera lenses.
        Public Enum LensLocation
            CameraLens = 0
            Top = 0
            DfpCameraLens = 0
            ProjectorLens = 1
            Bottom = 1
            DfpProjectorLens = 1
            Left = 2
            LeftDicCameraLens = 2
            Right = 3
            RightDicCameraLens = 3
            Front = 4
            FrontDicCameraLens = 4
            Back = 5
            BackDicCameraLens = 5
        End Enum

        Public Enum SupportedManufacturer
            Velmerel = 1
            Birger = 2
            Computar = 3
        End Enum

        ''' <summary>The lenses a Birger EF232 adapter is known to drive.</summary>
        Public Shared ReadOnly Property SupportedBirgerLens As IEnumerable(Of String)
            Get
                Return {"Canon EF 100mm f/2.8 Macro USM", "Canon EF 24-70mm f/2.8L USM"}
            End Get
        End Property

        Public Property Location As LensLocation
        Public Property Manufacturer1 As SupportedManufacturer?
        Public Property Manufacturer2 As SupportedManufacturer?
        Public Property SerialNumber1 As String = ""
        Public Property SerialNumber2 As String = ""
        Public Property BirgerLens As String = ""
        Public Property Description As String = ""
        Public Property LastState As PresetManager.Preset

        Private mPresets As New List(Of PresetManager.Preset)
        Private mPresetsText As String

        Public Sub New()
        End Sub

        Public Sub New(Other As LensControllerProperties)
            Location = Other.Location
            Manufacturer1 = Other.Manufacturer1
            Manufacturer2 = Other.Manufacturer2
            SerialNumber1 = Other.SerialNumber1
            SerialNumber2 = Other.SerialNumber2
            BirgerLens = Other.BirgerLens
            Description = Other.Description
            mPresetsText = Other.mPresetsText
            mPresets = Other.mPresets.Select(Function(p) New PresetManager.Preset(p)).ToList()
            If Other.LastState IsNot Nothing Then LastState = New PresetManager.Preset(Other.LastState)
        End Sub

        ''' <summary>The presets; reading throws InvalidPresetDescriptionsException when some of the stored ones are malformed.</summary>
        Public Property Presets As List(Of PresetManager.Preset)
            Get
                If mPresetsText IsNot Nothing Then
                    Dim valid As New List(Of PresetManager.Preset)
                    Dim bad As New List(Of String)
                    For Each part As String In mPresetsText.Split({"|"}, StringSplitOptions.RemoveEmptyEntries)
                        Try
                            valid.Add(New PresetManager.Preset(part))
                        Catch ex As FormatException
                            bad.Add(part)
                        End Try
                    Next
                    If bad.Count > 0 Then Throw New InvalidPresetDescriptionsException("Invalid lens preset descriptions: " & String.Join(" | ", bad), valid)
                    Return valid
                End If
                Return mPresets
            End Get
            Set(value As List(Of PresetManager.Preset))
                mPresets = If(value, New List(Of PresetManager.Preset))
                mPresetsText = Nothing
            End Set
        End Property

        ''' <summary>Throws when the settings cannot describe a controller.</summary>
        Public Sub Validate()
            If Not Manufacturer1.HasValue Then Throw New Exception("The " & Location.ToString() & " lens controller has no manufacturer.")
            If String.IsNullOrWhiteSpace(SerialNumber1) Then Throw New Exception("The " & Location.ToString() & " lens controller has no serial number.")
            If Manufacturer2.HasValue Then
                If String.IsNullOrWhiteSpace(SerialNumber2) Then Throw New Exception("The " & Location.ToString() & " lens controller has no second serial number.")
                Dim pair As New HashSet(Of SupportedManufacturer) From {Manufacturer1.Value, Manufacturer2.Value}
                If Not (pair.Contains(SupportedManufacturer.Velmerel) AndAlso pair.Contains(SupportedManufacturer.Birger)) Then Throw New Exception("The " & Location.ToString() & " lens controller pair must be a Velmerel and a Birger controller.")
            End If
            If (Manufacturer1 = SupportedManufacturer.Birger OrElse Manufacturer2 = SupportedManufacturer.Birger) AndAlso Not String.IsNullOrWhiteSpace(BirgerLens) AndAlso Not SupportedBirgerLens.Contains(BirgerLens) Then
                Throw New Exception("The Birger lens '" & BirgerLens & "' is not supported.")
            End If
        End Sub

        Friend Function ToXml() As XElement
            Dim e As New XElement("LensController",
                New XAttribute("Location", Location.ToString()),
                New XAttribute("Manufacturer1", If(Manufacturer1.HasValue, Manufacturer1.Value.ToString(), "")),
                New XAttribute("SerialNumber1", SerialNumber1),
                New XAttribute("Manufacturer2", If(Manufacturer2.HasValue, Manufacturer2.Value.ToString(), "")),
                New XAttribute("SerialNumber2", SerialNumber2),
                New XAttribute("BirgerLens", BirgerLens),
                New XAttribute("Description", Description))
            e.Add(New XElement("Presets", If(mPresetsText, PresetManager.PresetListToString(mPresets, "|"))))
            e.Add(New XElement("LastState", If(LastState Is Nothing, "", LastState.NIZF_as_CSV)))
            Return e
        End Function

        Friend Shared Function FromXml(E As XElement) As LensControllerProperties
            Dim p As New LensControllerProperties
            Dim attr As Func(Of String, String) = Function(n) If(E.Attribute(n) Is Nothing, "", E.Attribute(n).Value)
            p.Location = CType([Enum].Parse(GetType(LensLocation), attr("Location"), True), LensLocation)
            If attr("Manufacturer1") <> "" Then p.Manufacturer1 = CType([Enum].Parse(GetType(SupportedManufacturer), attr("Manufacturer1"), True), SupportedManufacturer)
            If attr("Manufacturer2") <> "" Then p.Manufacturer2 = CType([Enum].Parse(GetType(SupportedManufacturer), attr("Manufacturer2"), True), SupportedManufacturer)
            p.SerialNumber1 = attr("SerialNumber1")
            p.SerialNumber2 = attr("SerialNumber2")
            p.BirgerLens = attr("BirgerLens")
            p.Description = attr("Description")
            Dim presets As String = If(E.Element("Presets") Is Nothing, "", E.Element("Presets").Value)
            p.mPresetsText = presets
            Dim last As String = If(E.Element("LastState") Is Nothing, "", E.Element("LastState").Value)
            If Not String.IsNullOrWhiteSpace(last) Then p.LastState = New PresetManager.Preset(last)
            Return p
        End Function

    End Class

    ''' <summary>The lens controllers of a station and the file they are kept in.</summary>
    Public Class LensControllerConfiguration

        ' What the configuration is for. Generations of names: Camera / NotDefined is a single
        ' camera lens; TwoCamerasLeftRight / DIC3Left, TwoCamerasFrontBack / DIC3Front and
        ' FourCamerasLeftRightFrontBack / DIC3LeftRightFrontBack the DIC module's camera lenses.
        Public Enum DefinitionValue
            NotDefined = 0
            Camera = 0
            Left_Or_Front_Or_CameraOrProjector = 1
            Right_Or_Back_Or_CameraOrProjector = 2
            ProjectorAndCamera = 3
            TwoCamerasLeftRight = 4
            DIC3Left = 4
            TwoCamerasFrontBack = 5
            DIC3Front = 5
            FourCamerasLeftRightFrontBack = 6
            DIC3LeftRightFrontBack = 6
        End Enum

        Public Const FileExtension As String = "akxLensConfiguration"

        Public Property Definition As DefinitionValue
        Public Property SourceFilename As String = ""
        Public Property Name As String = ""
        Public Property LensController1 As LensControllerProperties
        Public Property LensController2 As LensControllerProperties
        Public Property LensController3 As LensControllerProperties
        Public Property LensController4 As LensControllerProperties

        Public Sub New()
            Me.New(DefinitionValue.NotDefined)
        End Sub

        ''' <summary>A new configuration with the controllers (and their default locations) the definition needs.</summary>
        Public Sub New(Definition As DefinitionValue)
            Me.Definition = Definition
            Dim locations As LensControllerProperties.LensLocation()
            Select Case Definition
                Case DefinitionValue.ProjectorAndCamera
                    locations = {LensControllerProperties.LensLocation.CameraLens, LensControllerProperties.LensLocation.ProjectorLens}
                Case DefinitionValue.TwoCamerasLeftRight
                    locations = {LensControllerProperties.LensLocation.Left, LensControllerProperties.LensLocation.Right}
                Case DefinitionValue.TwoCamerasFrontBack
                    locations = {LensControllerProperties.LensLocation.Front, LensControllerProperties.LensLocation.Back}
                Case DefinitionValue.FourCamerasLeftRightFrontBack
                    locations = {LensControllerProperties.LensLocation.Left, LensControllerProperties.LensLocation.Right, LensControllerProperties.LensLocation.Front, LensControllerProperties.LensLocation.Back}
                Case Else
                    locations = {LensControllerProperties.LensLocation.CameraLens}
            End Select
            Dim controllers As LensControllerProperties() = locations.Select(Function(l) New LensControllerProperties With {.Location = l}).ToArray()
            SetControllers(controllers)
        End Sub

        Public Sub New(Other As LensControllerConfiguration)
            Definition = Other.Definition
            SourceFilename = Other.SourceFilename
            Name = Other.Name
            SetControllers(Other.Controllers.Select(Function(c) New LensControllerProperties(c)).ToArray())
        End Sub

        ''' <summary>Reads a configuration file.</summary>
        Public Sub New(Filename As String)
            Dim root As XElement = XDocument.Load(Filename).Root
            Definition = CType([Enum].Parse(GetType(DefinitionValue), If(root.Attribute("Definition")?.Value, "NotDefined"), True), DefinitionValue)
            Name = If(root.Attribute("Description")?.Value, Path.GetFileNameWithoutExtension(Filename))
            SourceFilename = Filename
            SetControllers(root.Elements("LensController").Select(Function(e) LensControllerProperties.FromXml(e)).ToArray())
        End Sub

        Private Sub SetControllers(Controllers As LensControllerProperties())
            LensController1 = If(Controllers.Length > 0, Controllers(0), Nothing)
            LensController2 = If(Controllers.Length > 1, Controllers(1), Nothing)
            LensController3 = If(Controllers.Length > 2, Controllers(2), Nothing)
            LensController4 = If(Controllers.Length > 3, Controllers(3), Nothing)
        End Sub

        Public ReadOnly Property Controllers As List(Of LensControllerProperties)
            Get
                Return {LensController1, LensController2, LensController3, LensController4}.Where(Function(c) c IsNot Nothing).ToList()
            End Get
        End Property

        ''' <summary>The controller of the lens at Location, or Nothing.</summary>
        Public Function OwnerController(Location As LensControllerProperties.LensLocation) As LensControllerProperties
            Return Controllers.FirstOrDefault(Function(c) c.Location = Location)
        End Function

        ''' <summary>The name of the configuration, with the controllers when Detailed.</summary>
        Public Function Description(Detailed As Boolean) As String
            Dim text As String = If(String.IsNullOrWhiteSpace(Name), If(String.IsNullOrWhiteSpace(SourceFilename), Definition.ToString(), Path.GetFileNameWithoutExtension(SourceFilename)), Name)
            If Not Detailed Then Return text
            Return text & " (" & String.Join(", ", Controllers.Select(Function(c) c.Location.ToString() & ": " & If(c.Manufacturer1.HasValue, c.Manufacturer1.Value.ToString(), "?") & " SN " & c.SerialNumber1)) & ")"
        End Function

        ''' <summary>Keeps only the left/right controllers.</summary>
        Public Sub RemoveFrontBack()
            SetControllers(Controllers.Where(Function(c) c.Location <> LensControllerProperties.LensLocation.Front AndAlso c.Location <> LensControllerProperties.LensLocation.Back).ToArray())
            Definition = DefinitionValue.TwoCamerasLeftRight
        End Sub

        ''' <summary>Keeps only the front/back controllers.</summary>
        Public Sub RemoveLeftRight()
            SetControllers(Controllers.Where(Function(c) c.Location <> LensControllerProperties.LensLocation.Left AndAlso c.Location <> LensControllerProperties.LensLocation.Right).ToArray())
            Definition = DefinitionValue.TwoCamerasFrontBack
        End Sub

        ''' <summary>Saves to the file it was read from (or last saved to).</summary>
        Public Sub Save()
            If String.IsNullOrWhiteSpace(SourceFilename) Then Throw New InvalidOperationException("The lens controller configuration has no file name.")
            Save(SourceFilename)
        End Sub

        Public Sub Save(Filename As String)
            Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(Filename))
            If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            Dim root As New XElement("LensControllerConfiguration", New XAttribute("Definition", Definition.ToString()), New XAttribute("Description", Name))
            For Each c As LensControllerProperties In Controllers
                root.Add(c.ToXml())
            Next
            Call New XDocument(root).Save(Filename)
            SourceFilename = Filename
        End Sub

    End Class

End Namespace
