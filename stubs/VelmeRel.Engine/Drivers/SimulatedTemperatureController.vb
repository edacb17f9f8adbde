' Stand-in for the oven / temperature-controller driver of the maker's analysis engine (not served by
' any registry): a simulated oven whose temperature moves toward the setpoint at its rate (the heater
' power limited by OutputLimit), read by thermocouples that follow it with a lag; thermocouple 1
' reads with the SimulatedThermocouple1Gain / Offset of its settings, and every reading gets the
' SimulatedThermocoupleRandomness when enabled. A thermocouple can be made unresponsive, which
' raises the unresponsive-sensor warning; Engine.xml can make one fail once:
' <Device Type="ThermocoupleFault" Thermocouple="2" Above="35" For="15"/> (thermocouple 2 stops
' responding the first time the oven passes 35 °C, and responds again 15 s later; For="0": never).
Imports System.Threading
Imports VelmeRel.Utility

Namespace VelmeRel.Engine.Drivers

    Public Class SimulatedTemperatureController
        Inherits ITemperatureController

        Private Const TickMilliseconds As Integer = 250

        Private ReadOnly mLock As New Object
        Private ReadOnly mRandom As New Random()
        Private ReadOnly mSettings As StationSettings.TemperatureControllerSettings
        Private ReadOnly mTimer As Timer
        Private ReadOnly mNames As New List(Of String)
        Private ReadOnly mPowerNames As New List(Of String) From {"Bottom heater", "Top heater", "Blower", "Exhaust"}
        Private mOvenTemperature As Double
        Private mLagging As Double()
        Private mUnresponsive As Boolean()
        Private mSetpoint As Single
        Private mPower As Single()
        Private mTcCountUser As Integer
        Private mMsg As String = ""
        Private mFault As SimulatedDevice
        Private mFaultState As Integer ' 0 waiting, 1 failed, 2 over (or no fault)
        Private mFaultEnd As DateTime

        Public Sub New(Settings As StationSettings.TemperatureControllerSettings)
            MyBase.New("Simulated temperature controller")
            mSettings = Settings
            mOvenTemperature = Settings.Ambient
            mSetpoint = Settings.Ambient
            ReDim mLagging(Settings.Thermocouples - 1)
            ReDim mUnresponsive(Settings.Thermocouples - 1)
            For i As Integer = 0 To Settings.Thermocouples - 1
                mLagging(i) = Settings.Ambient
                mNames.Add("TC" & (i + 1).ToString())
            Next
            mTcCountUser = Settings.Thermocouples
            ReDim mPower(mPowerNames.Count - 1)
            Dim p As DriverProperties = global_properties
            p.define(PropertyName.SimulatedThermocouple1Gain.ToString(), 0.0F)
            p.define(PropertyName.SimulatedThermocouple1Offset.ToString(), 0.0F)
            p.define(PropertyName.SimulatedThermocoupleRandomnessEnabled.ToString(), False)
            p.define(PropertyName.SimulatedThermocoupleRandomnessMagnitude.ToString(), 1.0F)
            p.define(PropertyName.ThermocoupleResponseMode.ToString(), "ManifoldByRegion")
            p.define(PropertyName.UnresponsiveThermocoupleIsAnAlarm.ToString(), False)
            p.define(PropertyName.TopHeaterEnabled.ToString(), True)
            p.define(PropertyName.TopHeaterSetpointOffset.ToString(), 0.0F)
            p.define(PropertyName.BottomInnerHeaterMaxPower.ToString(), 100)
            p.define(PropertyName.BottomOuterHeaterMaxPower.ToString(), 100)
            p.define(PropertyName.AllowExhaustOnWhileHeatingLimit.ToString(), 60.0F)
            p.define(PropertyName.BlowerExhaustGateBehavior.ToString(), "Automatic")
            p.define(PropertyName.PLC_Output3_Exhaust.ToString(), False)
            p.define(PropertyName.ErrorBand.ToString(), 2.0F)
            mTimer = New Timer(AddressOf Tick, Nothing, TickMilliseconds, TickMilliseconds)
        End Sub

        Public Overrides Property setpoint As Single
            Get
                Return mSetpoint
            End Get
            Set(value As Single)
                mSetpoint = value
            End Set
        End Property

        ''' <summary>One step of the oven model.</summary>
        Private Sub Tick(State As Object)
            SyncLock mLock
                Dim dt As Double = TickMilliseconds / 1000.0
                Dim rate As Double = mSettings.RatePerSecond
                Dim errorC As Double = mSetpoint - mOvenTemperature
                Dim heating As Double = Math.Max(0, Math.Min(1, errorC / 5.0)) * OutputLimit / 100.0
                Dim cooling As Double = Math.Max(0, Math.Min(1, -errorC / 5.0))
                If blower OrElse exhaust Then cooling = Math.Min(1, cooling * 1.5)
                mOvenTemperature += (heating - cooling) * rate * dt
                If heating = 0 AndAlso cooling = 0 Then mOvenTemperature += errorC * 0.1
                For i As Integer = 0 To mLagging.Length - 1
                    Dim k As Double = 0.5 / (1 + i * 0.25)
                    mLagging(i) += (mOvenTemperature - mLagging(i)) * Math.Min(1, k * dt * 4)
                Next
                mPower(0) = CSng(heating * 100)
                mPower(1) = If(CBool(global_properties.RawItem(PropertyName.TopHeaterEnabled.ToString()).val_obj), CSng(heating * 100), 0)
                mPower(2) = If(blower, 100, 0)
                mPower(3) = If(exhaust, exhaust_power, 0)
            End SyncLock
            SimulateFault()
        End Sub

        ''' <summary>The Engine.xml thermocouple fault: once above its temperature the thermocouple fails, For seconds later it responds again.</summary>
        Private Sub SimulateFault()
            If mFaultState = 0 AndAlso mFault Is Nothing Then
                mFault = SimulatedDevice.OfType("ThermocoupleFault").FirstOrDefault()
                If mFault Is Nothing Then mFaultState = 2
            End If
            If mFaultState = 2 Then Return
            Dim index As Integer = Integer.Parse(mFault.Setting("Thermocouple", "1")) - 1
            Dim seconds As Double = Double.Parse(mFault.Setting("For", "0"), Globalization.CultureInfo.InvariantCulture)
            If mFaultState = 0 AndAlso mOvenTemperature > Double.Parse(mFault.Setting("Above", "0"), Globalization.CultureInfo.InvariantCulture) Then
                mFaultState = 1
                mFaultEnd = DateTime.Now.AddSeconds(seconds)
                SimulateUnresponsiveThermocouple(index, True)
            ElseIf mFaultState = 1 AndAlso seconds > 0 AndAlso DateTime.Now >= mFaultEnd Then
                mFaultState = 2
                SimulateUnresponsiveThermocouple(index, False)
            End If
        End Sub

        ''' <summary>The thermocouple readings (°C); NaN for an unresponsive one.</summary>
        Public Overrides Function temperatures() As Single()
            Dim result(mLagging.Length - 1) As Single
            Dim gain As Double = CDbl(global_properties.RawItem(PropertyName.SimulatedThermocouple1Gain.ToString()).val_obj)
            Dim offset As Double = CDbl(global_properties.RawItem(PropertyName.SimulatedThermocouple1Offset.ToString()).val_obj)
            Dim random As Boolean = CBool(global_properties.RawItem(PropertyName.SimulatedThermocoupleRandomnessEnabled.ToString()).val_obj)
            Dim magnitude As Double = CDbl(global_properties.RawItem(PropertyName.SimulatedThermocoupleRandomnessMagnitude.ToString()).val_obj)
            SyncLock mLock
                For i As Integer = 0 To result.Length - 1
                    If mUnresponsive(i) Then
                        result(i) = Single.NaN
                        Continue For
                    End If
                    Dim t As Double = mLagging(i)
                    If i = 0 Then t += gain * (t - mSettings.Ambient) + offset
                    If random Then t += magnitude * (mRandom.NextDouble() * 2 - 1)
                    result(i) = CSng(Math.Round(t, 2))
                Next
            End SyncLock
            Return result
        End Function

        Public Overrides Function power_out() As Single()
            SyncLock mLock
                Return CType(mPower.Clone(), Single())
            End SyncLock
        End Function

        ''' <summary>Makes thermocouple Index (0-based) stop (or resume) responding.</summary>
        Public Sub SimulateUnresponsiveThermocouple(Index As Integer, Unresponsive As Boolean)
            mUnresponsive(Index) = Unresponsive
            Dim text As String = "Thermocouple " & mNames(Index) & " is not responding."
            If mUnresponsive.Any(Function(u) u) Then
                ' The sensor warning first, then the profile-disabling reason (that the profiler acts on) ...
                SetMessage(DriverMessage.MESSAGE_t.unresponsive_temp_sensor, text, True)
                SetMessage(IDriver.EnableDisableReasons_t.DISABLE_FRONT_OVEN_CONFIG_THERMOCOUPLE_UNRESPONSIVE, text, True)
            Else
                UnresponsiveThermocoupleWarningAcknowledge()
            End If
        End Sub

        Public Overrides Property blower As Boolean
        Public Overrides Property exhaust As Boolean

        Public Overrides ReadOnly Property ExhaustPowerSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Property exhaust_power As Integer = 100

        Public Overrides ReadOnly Property power_out_names As List(Of String)
            Get
                Return mPowerNames
            End Get
        End Property

        Public Overrides ReadOnly Property tc_count As Integer
            Get
                Return mLagging.Length
            End Get
        End Property

        ''' <summary>The number of thermocouples the user has connected (shown).</summary>
        Public Overrides Property tc_count_user As Integer
            Get
                Return mTcCountUser
            End Get
            Set(value As Integer)
                mTcCountUser = Math.Max(0, Math.Min(tc_count, value))
            End Set
        End Property

        Public Overrides ReadOnly Property tc_names As List(Of String)
            Get
                Return mNames
            End Get
        End Property

        Public Overrides ReadOnly Property msg As String
            Get
                Return mMsg
            End Get
        End Property

        Public Overrides ReadOnly Property OutputLimitSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Property OutputLimit As Integer = 100

        Public Overrides ReadOnly Property GateBehaviorSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property PidPowerModeSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Property PidPowerMode As VelmeRel.Devices.AXP_PLC.PidPowerModeEnum

        Public Overrides ReadOnly Property TopHeaterFeedbackThermocoupleSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Property TopHeaterFeedbackThermocouple As Integer?

        ''' <summary>The user has seen the unresponsive-thermocouple warning: it is cleared until a thermocouple fails again.</summary>
        Public Overrides Sub UnresponsiveThermocoupleWarningAcknowledge()
            ' ... cleared in the other order, so the last change is the one that ends the warning.
            SetMessage(IDriver.EnableDisableReasons_t.DISABLE_FRONT_OVEN_CONFIG_THERMOCOUPLE_UNRESPONSIVE, "", False)
            SetMessage(DriverMessage.MESSAGE_t.unresponsive_temp_sensor, "", False)
        End Sub

        Public Property LoaderAuxPower As Boolean

        Public Overrides Sub loader_aux_power(Enable As Boolean)
            LoaderAuxPower = Enable
        End Sub

        Public Overrides Sub shutdown()
            mTimer.Dispose()
        End Sub

    End Class

End Namespace
