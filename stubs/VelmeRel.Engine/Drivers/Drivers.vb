' Stand-in for the device-driver interfaces of the maker's analysis engine (VelmeRel.Engine.Drivers,
' not served by any registry): the kinds of driver the engine hands out (camera, camera trigger /
' projector, motion, temperature controller), each with its named settings in global_properties.
' The simulated drivers of this folder are the only implementations.
Imports VelmeRel.Utility

Namespace VelmeRel.Engine.Drivers

    ''' <summary>
    ''' A settings set whose items can also be named by the members of a driver's PropertyName enum
    ''' (the item is the one named like the enum member).
    ''' </summary>
    Public Class DriverProperties
        Inherits property_set

        Public Sub New(Name As String)
            MyBase.New(Name)
        End Sub

        ''' <summary>Called with the item's name before an item is handed out (lets a driver bring it up to date).</summary>
        Public Property BeforeAccess As Action(Of String)

        Default Public Shadows ReadOnly Property Item(Name As String) As property_item
            Get
                Dim hook As Action(Of String) = BeforeAccess
                If hook IsNot Nothing Then hook(Name)
                Return MyBase.Item(Name)
            End Get
        End Property

        Default Public Shadows ReadOnly Property Item(Name As [Enum]) As property_item
            Get
                Return Item(Name.ToString())
            End Get
        End Property

        ''' <summary>The item without calling BeforeAccess.</summary>
        Public Function RawItem(Name As String) As property_item
            Return MyBase.Item(Name)
        End Function

        Public Shadows Function prop(Name As String) As property_item
            Return Item(Name)
        End Function

        Public Shadows Function prop(Name As [Enum]) As property_item
            Return Item(Name.ToString())
        End Function

        Public Shadows Function exists(Name As String) As Boolean
            Return MyBase.exists(Name)
        End Function

        Public Shadows Function exists(Name As [Enum]) As Boolean
            Return MyBase.exists(Name.ToString())
        End Function

        ''' <summary>Adds an item named Name with the default value Value, unless it exists.</summary>
        Public Sub define(Name As String, Value As Object)
            If Not MyBase.exists(Name) Then add(New property_item(Name, Value))
        End Sub
    End Class

    ''' <summary>What every driver has: its name, settings and the messages (warnings) it raises.</summary>
    Public MustInherit Class IDriver

        ''' <summary>Codes of the reasons a driver enables or disables a device (DriverMessage.Code).</summary>
        Public Enum EnableDisableReasons_t As ULong
            DISABLE_FRONT_OVEN_CONFIG_DOOR_OPEN = &H1000UL
            DISABLE_FRONT_OVEN_CONFIG_THERMOCOUPLE_UNRESPONSIVE = &H2000UL
            DISABLE_REAR_OVEN_CONFIG_AUX_DOOR_CLOSED = &H4000UL
            DISABLE_REAR_OVEN_CONFIG_THERMOCOUPLE_UNRESPONSIVE = &H8000UL
            DEBUG_FRONT_OVEN_DOOR_OPEN_IR_TECH_UP = &H10000UL
            DEBUG_MOTION_ENABLED = &H20000UL
        End Enum

        Private ReadOnly mName As String
        Private ReadOnly mProperties As DriverProperties
        Private ReadOnly mMessages As New List(Of DriverMessage)

        Protected Sub New(Name As String)
            mName = Name
            mProperties = New DriverProperties(Name)
        End Sub

        Public ReadOnly Property name As String
            Get
                Return mName
            End Get
        End Property

        Public ReadOnly Property global_properties As DriverProperties
            Get
                Return mProperties
            End Get
        End Property

        ''' <summary>The driver's current messages (warnings and enable/disable reasons).</summary>
        Public ReadOnly Property Messages As List(Of DriverMessage)
            Get
                SyncLock mMessages
                    Return New List(Of DriverMessage)(mMessages)
                End SyncLock
            End Get
        End Property

        ''' <summary>Raises (Active) or clears a message; the engine passes the change on as WARNING / WARNING_CLEAR.</summary>
        Protected Sub SetMessage(Code As ULong, Text As String, Active As Boolean)
            Dim changed As Boolean
            SyncLock mMessages
                Dim present As DriverMessage = mMessages.FirstOrDefault(Function(m) m.Code = Code)
                If Active AndAlso present Is Nothing Then
                    mMessages.Add(New DriverMessage(Code, Text, mName))
                    changed = True
                ElseIf Not Active AndAlso present IsNot Nothing Then
                    mMessages.Remove(present)
                    changed = True
                End If
            End SyncLock
            If changed Then DriverMgr.singleton.DriverMessagesChanged(Me)
        End Sub

        ''' <summary>Stops the device's activity (threads, timers) at engine shutdown.</summary>
        Public Overridable Sub shutdown()
        End Sub
    End Class

    ''' <summary>A camera, or a group of cameras grabbed together (DIC).</summary>
    Public MustInherit Class ICameraDriver
        Inherits IDriver

        ''' <summary>The camera settings in global_properties, named like these members.</summary>
        Public Enum PropertyName
            ShutterSpeed
            ShutterSpeed2
            Gain
            AbsoluteExposureTime
            AbsoluteExposureTimeMin
            AbsoluteExposureTimeMax
            Datafile
            ROI
            FringeValue
            PhaseAmplitudeThreshold
            SimulateNoise
            NoiseMagnitude
        End Enum

        ' Generations of names for the same groups: Zero / Left / LeftRight / Left_Right / LeftRightPair
        ' are the left-right pair; One / Front / FrontBack / Top_Bottom / FrontBackPair the front-back
        ' pair; Two / All / All_Four / LeftRightFrontBack(Ring) / twoCamerasGroup (two pairs) all four.
        Public Enum DICCameraGroupEnum
            LeftRight = 0
            Left_Right = 0
            LeftRightPair = 0
            Left = 0
            Zero = 0
            FrontBack = 1
            Top_Bottom = 1
            FrontBackPair = 1
            Front = 1
            One = 1
            All = 2
            All_Four = 2
            LeftRightFrontBack = 2
            LeftRightFrontBackRing = 2
            twoCamerasGroup = 2
            Two = 2
        End Enum

        Public Enum DICCameraLocationEnum
            Left
            Right
            Front
            Back
        End Enum

        Protected Sub New(Name As String)
            MyBase.New(Name)
        End Sub

        Public MustOverride Property resolution As Size
        Public MustOverride ReadOnly Property Model As String
        Public MustOverride ReadOnly Property DICCameraGroup As DICCameraGroupEnum
        Public MustOverride Property RegionOfInterest As VelmeRel.Algorithms.NormalizedRectangleWithShapeList
        Public MustOverride ReadOnly Property GrabbingContinuously As Boolean
        Public MustOverride Property DesiredFrameRate As Single
        Public MustOverride ReadOnly Property MaxFrameRate As Single
        Public MustOverride ReadOnly Property MaxFrameRate2 As Single
        Public MustOverride Property ShowSaturatedPixels As Boolean
        Public MustOverride Property ShowDarkPixels As Boolean
        Public MustOverride Property Overlay As Object
        Public MustOverride Property OverlayEnabled As Boolean
        Public MustOverride Property ApplyCameraCalibration As Boolean
        Public MustOverride Property ApplyXYCalibration As Boolean
        Public MustOverride Property XYCalibration As XYCalibration

        ''' <summary>One frame of each camera of the group.</summary>
        Public MustOverride Function grab() As List(Of VelmeRel.Algorithms.Intensity16)
        ''' <summary>Grabs frames on a worker thread into the caller's pixel buffer (one per camera for a group).</summary>
        Public MustOverride Sub grabContinuous(PixelData As Object, RowStride As Integer, PixelFormat As Object)
        Public MustOverride Sub halt()
        Public MustOverride Sub pause()
        Public MustOverride Sub [resume]()
    End Class

    ''' <summary>The camera trigger board and the DFP projector it drives.</summary>
    Public MustInherit Class ICameraTriggerDriver
        Inherits IDriver

        Public Enum PropertyName
            ExposureTime
            PatternColor
            FringeShiftDirection
            FringeShift2Direction
            FringeSteps
            FringeSteps1
            FringeSteps2
            FringeSteps3
            FringeSteps4
            FringePeriod
            FringePeriod1
            FringePeriod2
            FringePeriod3
            FringePeriod4
            FringeShape
            UnwrappingMethod
            StandbyDelay
            VerticalLines
            HorizontalLines
            LineWidth
            VisibleWidth
            VisibleHeight
            FeedbackRectangleX
            FeedbackRectangleY
            FeedbackRectangleWidth
            FeedbackRectangleHeight
            ProjectorResolutionWidth
            ProjectorResolutionHeight
        End Enum

        Protected Sub New(Name As String)
            MyBase.New(Name)
        End Sub

        Public MustOverride Property ApplyXYCalibration As Boolean
        Public MustOverride Property calibration_properties As property_set
        Public MustOverride Property custom_live_view_bitmap As Bitmap
        Public MustOverride Function isUploading() As Boolean
        Public MustOverride Sub prepareForLiveView()
        Public MustOverride Sub startLiveView()
        Public MustOverride Sub endLiveView()
        Public MustOverride Sub prepareForMeasurement()
        Public MustOverride Sub standby(Enable As Boolean)
        Public MustOverride Sub reconnectProjector(Index As Integer)
    End Class

    ''' <summary>A motion axis of the engine (fringe / grating motion or part / sample motion).</summary>
    Public MustInherit Class IMotionDriver
        Inherits IDriver

        Public Enum PropertyName
            LeadScrewLength
        End Enum

        Protected Sub New(Name As String)
            MyBase.New(Name)
        End Sub

        ''' <summary>The motion system under this driver, or Nothing when the station has none.</summary>
        Public MustOverride ReadOnly Property Driver As VelmeRel.MotionSystems.IMotionSystem
        Public MustOverride Function homed() As Boolean
        Public MustOverride ReadOnly Property home_finished As Boolean
        Public MustOverride Sub home_async()
        Public MustOverride Sub home_abort()
        Public MustOverride ReadOnly Property near_limit_tripped As Boolean
        Public MustOverride ReadOnly Property far_limit_tripped As Boolean
        Public MustOverride Function abs_pos() As Single_w_length
        Public MustOverride Sub abs_pos(Position As Single_w_length, Speed As Single_w_length)
        Public MustOverride Function rel_pos() As Single_w_length
        Public MustOverride Sub reset_rel_pos()
        Public MustOverride Sub move_farther(Distance As Single_w_length, Speed As Single_w_length)
        Public MustOverride Sub move_nearer(Distance As Single_w_length, Speed As Single_w_length)
        Public MustOverride Sub start_jog_farther(Speed As Single_w_length)
        Public MustOverride Sub start_jog_nearer(Speed As Single_w_length)
        Public MustOverride Sub stop_jog()
    End Class

    ''' <summary>The oven / temperature controller and the thermocouples it reads.</summary>
    Public MustInherit Class ITemperatureController
        Inherits IDriver

        Public Enum PropertyName
            SimulatedThermocouple1Gain
            SimulatedThermocouple1Offset
            SimulatedThermocoupleRandomnessEnabled
            SimulatedThermocoupleRandomnessMagnitude
            ThermocoupleResponseMode
            UnresponsiveThermocoupleIsAnAlarm
            TopHeaterEnabled
            TopHeaterSetpointOffset
            BottomInnerHeaterMaxPower
            BottomOuterHeaterMaxPower
            AllowExhaustOnWhileHeatingLimit
            BlowerExhaustGateBehavior
            PLC_Output3_Exhaust
            ErrorBand
        End Enum

        Protected Sub New(Name As String)
            MyBase.New(Name)
        End Sub

        Public MustOverride Property blower As Boolean
        Public MustOverride Property exhaust As Boolean
        Public MustOverride ReadOnly Property ExhaustPowerSupported As Boolean
        Public MustOverride Property exhaust_power As Integer
        Public MustOverride ReadOnly Property power_out_names As List(Of String)
        Public MustOverride ReadOnly Property tc_count As Integer
        Public MustOverride Property tc_count_user As Integer
        Public MustOverride ReadOnly Property tc_names As List(Of String)
        Public MustOverride ReadOnly Property msg As String
        Public MustOverride ReadOnly Property OutputLimitSupported As Boolean
        Public MustOverride Property OutputLimit As Integer
        Public MustOverride ReadOnly Property GateBehaviorSupported As Boolean
        Public MustOverride ReadOnly Property PidPowerModeSupported As Boolean
        Public MustOverride Property PidPowerMode As VelmeRel.Devices.AXP_PLC.PidPowerModeEnum
        Public MustOverride ReadOnly Property TopHeaterFeedbackThermocoupleSupported As Boolean
        Public MustOverride Property TopHeaterFeedbackThermocouple As Integer?
        Public MustOverride Sub UnresponsiveThermocoupleWarningAcknowledge()
        Public MustOverride Sub loader_aux_power(Enable As Boolean)
        ''' <summary>The controlled (setpoint) temperature in degrees Celsius.</summary>
        Public MustOverride Property setpoint As Single
        ''' <summary>The thermocouple readings in degrees Celsius (NaN for one that does not respond).</summary>
        Public MustOverride Function temperatures() As Single()
        ''' <summary>The power outputs in percent.</summary>
        Public MustOverride Function power_out() As Single()
    End Class

End Namespace

Namespace VelmeRel.Engine

    ''' <summary>A message a driver raises: its code (warning, enable/disable reason) and text.</summary>
    Public Class DriverMessage

        ''' <summary>Message codes of the temperature controllers.</summary>
        Public Enum MESSAGE_t As ULong
            unresponsive_temp_sensor = &H100UL
            heating_board_over_temperature = &H200UL
        End Enum

        Public Sub New(Code As ULong, Text As String, Source As String)
            Me.Code = Code
            Me.Text = Text
            Me.Source = Source
        End Sub

        Public ReadOnly Property Code As ULong
        Public ReadOnly Property Text As String
        Public ReadOnly Property Source As String

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

End Namespace
