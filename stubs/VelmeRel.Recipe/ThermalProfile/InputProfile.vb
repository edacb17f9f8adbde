' Stand-in for the maker's VelmeRel.ThermalProfile input profiles (not served by any registry): a
' thermal profile (.akx_profile) is a list of temperature setpoints at profile steps, linearly ramped
' between them, with actions (SET_TEMPERATURE acquisitions, exhaust power, pauses ...) at given
' steps. It loads from and saves to the XML form described in InputProfile.Load.
Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports VelmeRel.Utility

Namespace VelmeRel.ThermalProfile

    ''' <summary>What the oven does at a step, or what a step's curve on the graph shows.</summary>
    Public Enum ProfileActionValue
        Start_Profile
        Temperature
        SET_TEMPERATURE
        PAUSE
        EXHAUST_POWER
        CommandControllerConfiguration
        CommandWaitForTemperature
        LowerSearchArea
        RaiseSearchArea
        ReturnSearchArea
        MoveSearchArea
        MethodAcquisition
        SetCoolingValvePercent
        SetExternalHeaterPercent
        ExecuteTensileTest
        LaunchNotepad
        TrainVibrationSensor
        ScheduleLongtermMethods
        WaitForVibrationsToSettle
    End Enum

    ''' <summary>How the controller groups thermocouples that stop responding.</summary>
    Public Enum ThermocoupleResponseModeValue
        ManifoldByRegion
        Individual
    End Enum

    ''' <summary>When the blower's exhaust gate opens during a profile.</summary>
    Public Enum BlowerExhaustGateBehaviorValue
        Automatic
        CloseOnlyWhenExhaustCommanded
        OpenAfterFirstExhaustCommand
        OpenAfterFirstExhaustCommandIfUnresponsiveTcIsAnAlarm
        OpenImmediately
    End Enum

    ''' <summary>A setpoint of the profile: the temperature to reach at step _Step.</summary>
    Public Class InputProfilePoint
        Public Sub New(StepIndex As Integer, Setpoint As Single_w_temperature)
            _Step = StepIndex
            Me.Setpoint = Setpoint
        End Sub

        Public Property _Step As Integer
        Public Property Setpoint As Single_w_temperature
    End Class

    ''' <summary>An action of the profile at step _Step, with its value (a temperature, a percentage, a distance ...) and parameters.</summary>
    Public Class ProfileAction

        ''' <summary>Names of the parameters of CommandWaitForTemperature (and other commands).</summary>
        Public Enum ProfileActionPropertyName
            Logic
            UpperBand
            LowerBand
        End Enum

        Public Enum WaitForTemperatureLogic
            CROSSOVER
            ENCLOSE
        End Enum

        Public Sub New(StepIndex As Integer, Action As ProfileActionValue)
            Me.New(StepIndex, Action, Nothing)
        End Sub

        Public Sub New(StepIndex As Integer, Action As ProfileActionValue, Value As Single_w_unit)
            _Step = StepIndex
            Me.Action = Action
            Me.Value = Value
        End Sub

        Public Sub New(Other As ProfileAction)
            Me.New(Other._Step, Other.Action, Other.Value)
            Parameters = Other.Parameters
        End Sub

        Public Property _Step As Integer
        Public Property Action As ProfileActionValue
        Public Property Value As Single_w_unit
        ''' <summary>Named parameters of command actions (controller configuration, wait-for-temperature bands), or Nothing.</summary>
        Public Property Parameters As property_set

        ''' <summary>One "name: value" line per parameter of a controller configuration, for a tool tip or table cell.</summary>
        Public Shared Function ControllerParametersSummary(Parameters As property_set, SingleLine As Boolean) As String
            Dim lines As New List(Of String)
            If Parameters IsNot Nothing Then
                For Each item As property_item In Parameters
                    lines.Add(item.name & ": " & CStr(item.val))
                Next
            End If
            Return String.Join(If(SingleLine, ", ", vbLf), lines)
        End Function

        Public Overrides Function ToString() As String
            Return _Step.ToString(CultureInfo.InvariantCulture) & " " & Action.ToString() & If(Value Is Nothing, "", " " & Value.ToString())
        End Function
    End Class

    Public Class ProfileActionList
        Inherits List(Of ProfileAction)

        Public Sub New()
        End Sub

        Public Sub New(Other As IEnumerable(Of ProfileAction))
            For Each a As ProfileAction In Other
                Add(New ProfileAction(a))
            Next
        End Sub
    End Class

    ''' <summary>One step of a processed profile: when it comes, its setpoint(s) and the actions at it.</summary>
    Public Class InputProfileStep

        ''' <summary>Which thermocouple the top heater follows: Mode follows the controller's own choice.</summary>
        Public Enum FeedbackThermocoupleValue
            Mode
            TC1
            TC2
            TC3
            TC4
            TC5
            TC6
            TC7
            TC8
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(Other As InputProfileStep)
            StepIndex = Other.StepIndex
            ElapsedTime = Other.ElapsedTime
            Setpoints.AddRange(Other.Setpoints)
            ProfileActions.AddRange(Other.ProfileActions)
            TopHeaterFeedbackTC = Other.TopHeaterFeedbackTC
        End Sub

        Public Property StepIndex As Integer
        Public Property ElapsedTime As Single_w_time = New Single_w_time(0, units.time.second())
        ''' <summary>The setpoint of each controlled zone; zone 0 is the profile's setpoint.</summary>
        Public ReadOnly Property Setpoints As New List(Of Single_w_temperature)
        Public ReadOnly Property ProfileActions As New List(Of ProfileAction)
        Public Property TopHeaterFeedbackTC As FeedbackThermocoupleValue?
    End Class

    ''' <summary>A thermal profile: setpoints at steps, actions, profile gauges and the oven settings it asks for.</summary>
    Public Class InputProfile

        ''' <summary>How two profiles differ (Compare).</summary>
        Public Enum ComparisonResult
            Same = 0
            DifferentSourceFilename = 1
            DifferentSettings = 2
            DifferentActions = 3
            DifferentPoints = 4
        End Enum

        Private Shared ReadOnly mSupportedFileType As New List(Of FileType) From {New FileType("akx_profile", "Thermal Profile")}

        Public Sub New()
        End Sub

        Public Sub New(Other As InputProfile)
            For Each p As InputProfilePoint In Other.Points
                Points.Add(New InputProfilePoint(p._Step, p.Setpoint))
            Next
            ProfileActions = New ProfileActionList(Other.ProfileActions)
            For Each g As ProfileGauge In Other.ProfileGauges
                ProfileGauges.Add(New ProfileGauge(g))
            Next
            StepDuration = Other.StepDuration
            InitialHeight = Other.InitialHeight
            TopHeaterFeedbackTC = Other.TopHeaterFeedbackTC
            ThermocoupleResponseMode = Other.ThermocoupleResponseMode
            BlowerExhaustGateBehavior = Other.BlowerExhaustGateBehavior
            GaugeCalculationFrequency = Other.GaugeCalculationFrequency
            SourceFilename = Other.SourceFilename
        End Sub

        ''' <summary>Loads a profile file (see Load).</summary>
        Public Sub New(Filename As String)
            Load(Filename)
        End Sub

        Public Shared ReadOnly Property SupportedFileType As List(Of FileType)
            Get
                Return mSupportedFileType
            End Get
        End Property

        Public ReadOnly Property Points As New List(Of InputProfilePoint)
        Public Property ProfileActions As New ProfileActionList
        Public ReadOnly Property ProfileGauges As New ProfileGaugeList
        ''' <summary>The time from one step to the next.</summary>
        Public Property StepDuration As Single_w_time = New Single_w_time(1, units.time.second())
        ''' <summary>The stage height the profile expects at its start, or Nothing.</summary>
        Public Property InitialHeight As Single_w_length
        Public Property TopHeaterFeedbackTC As InputProfileStep.FeedbackThermocoupleValue?
        Public Property ThermocoupleResponseMode As ThermocoupleResponseModeValue?
        Public Property BlowerExhaustGateBehavior As BlowerExhaustGateBehaviorValue?
        ''' <summary>Seconds between profile gauge calculations during a run.</summary>
        Public Property GaugeCalculationFrequency As Integer = 20
        Public Property SourceFilename As String = ""

        ''' <summary>The last step of the profile (its end).</summary>
        Public ReadOnly Property LastStep As Integer
            Get
                Dim result As Integer = If(Points.Count = 0, 0, Points.Max(Function(p) p._Step))
                If ProfileActions.Count > 0 Then result = Math.Max(result, ProfileActions.Max(Function(a) a._Step))
                Return result
            End Get
        End Property

        ''' <summary>The setpoint at a step: linear between the points around it, held before the first and after the last.</summary>
        Public Function SetpointAt(StepIndex As Double) As Single_w_temperature
            If Points.Count = 0 Then Return New Single_w_temperature(0, units.temperature.celsius())
            Dim sorted As List(Of InputProfilePoint) = Points.OrderBy(Function(p) p._Step).ToList()
            If StepIndex <= sorted(0)._Step Then Return sorted(0).Setpoint
            For i As Integer = 1 To sorted.Count - 1
                If StepIndex <= sorted(i)._Step Then
                    Dim a As InputProfilePoint = sorted(i - 1), b As InputProfilePoint = sorted(i)
                    Dim unit As units.temperature = b.Setpoint.unit
                    Dim ta As Single = a.Setpoint.val_as(unit), tb As Single = b.Setpoint.val
                    Dim f As Single = CSng(StepIndex - a._Step) / CSng(b._Step - a._Step)
                    Return New Single_w_temperature(ta + (tb - ta) * f, unit)
                End If
            Next
            Return sorted(sorted.Count - 1).Setpoint
        End Function

        ''' <summary>
        ''' The profile as it runs: one step per TickSeconds from step 0 to LastStep (StepDuration
        ''' apart), each with the setpoint at its time and the actions of the profile steps that fall on it.
        ''' </summary>
        Public Function ProcessSteps(TickSeconds As Double) As List(Of InputProfileStep)
            Dim result As New List(Of InputProfileStep)
            Dim ticks As Double = StepDuration.val_as(units.time.second()) / TickSeconds
            For i As Integer = 0 To CInt(Math.Round(LastStep * ticks))
                Dim s As New InputProfileStep With {.StepIndex = i, .ElapsedTime = New Single_w_time(CSng(i * TickSeconds), units.time.second())}
                s.Setpoints.Add(SetpointAt(i / ticks))
                Dim index As Integer = i
                s.ProfileActions.AddRange(ProfileActions.Where(Function(a) CInt(Math.Round(a._Step * ticks)) = index))
                If i = 0 Then s.TopHeaterFeedbackTC = TopHeaterFeedbackTC
                result.Add(s)
            Next
            Return result
        End Function

        ''' <summary>The steps at which an acquisition runs (Start_Profile, SET_TEMPERATURE and MethodAcquisition actions), in order.</summary>
        Public Function AcquisitionSteps() As List(Of Integer)
            Return ProfileActions.Where(Function(a) a.Action = ProfileActionValue.Start_Profile OrElse a.Action = ProfileActionValue.SET_TEMPERATURE OrElse a.Action = ProfileActionValue.MethodAcquisition).
                Select(Function(a) a._Step).Distinct().OrderBy(Function(s) s).ToList()
        End Function

        ''' <summary>How this profile differs from Other (the biggest difference); ComparisonResult values as Integer.</summary>
        Public Function Compare(Other As InputProfile) As Integer
            If Other Is Nothing Then Return ComparisonResult.DifferentPoints
            If ToXml(False) = Other.ToXml(False) Then
                If String.Equals(SourceFilename, Other.SourceFilename, StringComparison.OrdinalIgnoreCase) Then Return ComparisonResult.Same
                Return ComparisonResult.DifferentSourceFilename
            End If
            Dim mine As New InputProfile(Me), theirs As New InputProfile(Other)
            If PointsText(mine) <> PointsText(theirs) Then Return ComparisonResult.DifferentPoints
            If String.Join("|", mine.ProfileActions) <> String.Join("|", theirs.ProfileActions) Then Return ComparisonResult.DifferentActions
            Return ComparisonResult.DifferentSettings
        End Function

        Private Shared Function PointsText(Profile As InputProfile) As String
            Return String.Join("|", Profile.Points.Select(Function(p) p._Step & "=" & p.Setpoint.ToString()))
        End Function

        ' ---- file form ----
        ' <InputProfile StepDuration="1 s" InitialHeight="2.5 mm" TopHeaterFeedbackTC="Mode"
        '               ThermocoupleResponseMode="ManifoldByRegion" BlowerExhaustGateBehavior="Automatic"
        '               GaugeCalculationFrequency="20">
        '   <Point Step="0" Setpoint="25 C" />
        '   <Action Step="120" Action="SET_TEMPERATURE" Value="150 C" />
        '   <Action Step="130" Action="CommandWaitForTemperature"><Parameter Name="Logic">CROSSOVER</Parameter></Action>
        '   <ProfileGauge Thermocouple="1" Gauge="MaximumTemperature" ... />
        ' </InputProfile>

        ''' <summary>Reads a profile file in the XML form above; every attribute but Step / Action / Setpoint may be left out.</summary>
        Public Sub Load(Filename As String)
            Dim doc As New XmlDocument
            doc.Load(Filename)
            FromXml(doc.DocumentElement)
            SourceFilename = Filename
        End Sub

        ''' <summary>Writes the profile file and makes it this profile's source.</summary>
        Public Sub Save(Filename As String)
            Dim dir As String = Path.GetDirectoryName(Path.GetFullPath(Filename))
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            File.WriteAllText(Filename, ToXml(True))
            SourceFilename = Filename
        End Sub

        Public Function ToXml(Indent As Boolean) As String
            Dim doc As New XmlDocument
            doc.AppendChild(ToXmlElement(doc, False))
            Using sw As New StringWriter(CultureInfo.InvariantCulture)
                Using xw As XmlWriter = XmlWriter.Create(sw, New XmlWriterSettings With {.Indent = Indent, .OmitXmlDeclaration = True})
                    doc.Save(xw)
                End Using
                Return sw.ToString()
            End Using
        End Function

        ''' <summary>The profile as an element; WithSource adds the file it came from (for a profile kept in a recipe).</summary>
        Friend Function ToXmlElement(Doc As XmlDocument, WithSource As Boolean) As XmlElement
            Dim root As XmlElement = Doc.CreateElement("InputProfile")
            If WithSource AndAlso Not String.IsNullOrEmpty(SourceFilename) Then root.SetAttribute("SourceFilename", SourceFilename)
            root.SetAttribute("StepDuration", StepDuration.ToString())
            If InitialHeight IsNot Nothing Then root.SetAttribute("InitialHeight", InitialHeight.ToString())
            If TopHeaterFeedbackTC.HasValue Then root.SetAttribute("TopHeaterFeedbackTC", TopHeaterFeedbackTC.Value.ToString())
            If ThermocoupleResponseMode.HasValue Then root.SetAttribute("ThermocoupleResponseMode", ThermocoupleResponseMode.Value.ToString())
            If BlowerExhaustGateBehavior.HasValue Then root.SetAttribute("BlowerExhaustGateBehavior", BlowerExhaustGateBehavior.Value.ToString())
            root.SetAttribute("GaugeCalculationFrequency", GaugeCalculationFrequency.ToString(CultureInfo.InvariantCulture))
            For Each p As InputProfilePoint In Points
                Dim e As XmlElement = Doc.CreateElement("Point")
                e.SetAttribute("Step", p._Step.ToString(CultureInfo.InvariantCulture))
                e.SetAttribute("Setpoint", p.Setpoint.ToString())
                root.AppendChild(e)
            Next
            For Each a As ProfileAction In ProfileActions
                Dim e As XmlElement = Doc.CreateElement("Action")
                e.SetAttribute("Step", a._Step.ToString(CultureInfo.InvariantCulture))
                e.SetAttribute("Action", a.Action.ToString())
                If a.Value IsNot Nothing Then e.SetAttribute("Value", a.Value.ToString())
                If a.Parameters IsNot Nothing Then
                    For Each item As property_item In a.Parameters
                        Dim pe As XmlElement = Doc.CreateElement("Parameter")
                        pe.SetAttribute("Name", item.name)
                        pe.InnerText = CStr(item.val)
                        e.AppendChild(pe)
                    Next
                End If
                root.AppendChild(e)
            Next
            For Each g As ProfileGauge In ProfileGauges
                root.AppendChild(g.ToXmlElement(Doc))
            Next
            Return root
        End Function

        Friend Sub FromXml(Root As XmlElement)
            If Root Is Nothing OrElse Root.Name <> "InputProfile" Then Throw New FormatException("Not a thermal profile: the root element must be <InputProfile>.")
            Points.Clear()
            ProfileActions.Clear()
            ProfileGauges.Clear()
            SourceFilename = Root.GetAttribute("SourceFilename")
            If Root.HasAttribute("StepDuration") Then StepDuration = New Single_w_time(Root.GetAttribute("StepDuration"))
            If Root.HasAttribute("InitialHeight") Then InitialHeight = New Single_w_length(Root.GetAttribute("InitialHeight"))
            If Root.HasAttribute("TopHeaterFeedbackTC") Then TopHeaterFeedbackTC = ParseEnum(Of InputProfileStep.FeedbackThermocoupleValue)(Root.GetAttribute("TopHeaterFeedbackTC"))
            If Root.HasAttribute("ThermocoupleResponseMode") Then ThermocoupleResponseMode = ParseEnum(Of ThermocoupleResponseModeValue)(Root.GetAttribute("ThermocoupleResponseMode"))
            If Root.HasAttribute("BlowerExhaustGateBehavior") Then BlowerExhaustGateBehavior = ParseEnum(Of BlowerExhaustGateBehaviorValue)(Root.GetAttribute("BlowerExhaustGateBehavior"))
            If Root.HasAttribute("GaugeCalculationFrequency") Then GaugeCalculationFrequency = Integer.Parse(Root.GetAttribute("GaugeCalculationFrequency"), CultureInfo.InvariantCulture)
            For Each e As XmlElement In Root.SelectNodes("Point")
                Points.Add(New InputProfilePoint(Integer.Parse(e.GetAttribute("Step"), CultureInfo.InvariantCulture), New Single_w_temperature(e.GetAttribute("Setpoint"))))
            Next
            For Each e As XmlElement In Root.SelectNodes("Action")
                Dim value As Single_w_unit = Nothing
                If e.HasAttribute("Value") Then value = ParseValue(e.GetAttribute("Value"))
                Dim a As New ProfileAction(Integer.Parse(e.GetAttribute("Step"), CultureInfo.InvariantCulture), ParseEnum(Of ProfileActionValue)(e.GetAttribute("Action")), value)
                Dim parameters As XmlNodeList = e.SelectNodes("Parameter")
                If parameters.Count > 0 Then
                    a.Parameters = New property_set
                    For Each pe As XmlElement In parameters
                        a.Parameters.add(New property_item(pe.GetAttribute("Name"), pe.InnerText))
                    Next
                End If
                ProfileActions.Add(a)
            Next
            For Each e As XmlElement In Root.SelectNodes("ProfileGauge")
                ProfileGauges.Add(ProfileGauge.FromXmlElement(e))
            Next
            If Points.Count = 0 Then Throw New FormatException("A thermal profile needs at least one <Point>.")
        End Sub

        Friend Shared Function ParseEnum(Of T As Structure)(Text As String) As T
            Return CType([Enum].Parse(GetType(T), Text.Trim(), True), T)
        End Function

        ''' <summary>A value with its unit ("150 °C", "2.5 mm", "30 s"), or a plain number ("50" or "50 %").</summary>
        Friend Shared Function ParseValue(Text As String) As Single_w_unit
            Return New Single_w_unit(Text.Trim().TrimEnd("%"c))
        End Function
    End Class

End Namespace
