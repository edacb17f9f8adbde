' Stand-in for the thermal profiler of the maker's analysis engine (VelmeRel.Engine.ThermalProfiler,
' not served by any registry): it runs the current recipe's temperature profile (or a manual
' setpoint) on the simulated temperature controller, one step per TIME_PER_STEP, raising
' PROFILE_STEP with the output step, acquiring at the profile's acquisition steps, and PROFILE_STOP
' with the output profile at the end.
Imports System.Threading
Imports VelmeRel.Recipe
Imports VelmeRel.ThermalProfile
Imports VelmeRel.Utility

Namespace VelmeRel.Engine

    Public Class ThermalProfiler

        ' Profiler states. The Thermal_* names of the older files: Thermal_Running is a profile
        ' running (heating or holding), Thermal_Paused paused, Thermal_Abort aborting.
        Public Enum State_t
            IDLE = 0
            INIT = 1
            CYCLING_HOT = 2
            Thermal_Running = 2
            CYCLING_COLD = 3
            PAUSED = 4
            Thermal_Paused = 4
            ABORTING = 5
            Thermal_Abort = 5
            DONE = 6
        End Enum

        ' How the profiler decides that a setpoint is reached. e_None / e_TemperatureBased are the
        ' older names of NONE / MANUAL (an error band around the setpoint).
        Public Enum ControlCriteria_t
            NONE = 0
            e_None = 0
            MANUAL = 1
            e_TemperatureBased = 1
            PID_AUTO_SFIV = 2
            StartOfDwell = 3
        End Enum

        Public Enum PropertyName
            CONTROL_CRITERIA
            ERROR_BAND
            TIME_PER_STEP
        End Enum

        Private Shared ReadOnly mSingleton As New ThermalProfiler

        Private ReadOnly mProperties As New Drivers.DriverProperties("ThermalProfiler")
        Private ReadOnly mLock As New Object
        Private mState As State_t = State_t.IDLE
        Private mThread As Thread
        Private mStopRequested As Boolean
        Private mPauseRequested As Boolean
        Private mManual As Boolean
        Private mManualSetpoint As Single_w_temperature
        Private mAcquisitionQueued As Boolean
        Private mAcquireNow As Boolean
        Private mSlopePerDegree As Single_w_length = New Single_w_length(0, units.length.mil)

        Public Shared Function singleton() As ThermalProfiler
            Return mSingleton
        End Function

        Private Sub New()
            mProperties.define(PropertyName.CONTROL_CRITERIA.ToString(), ControlCriteria_t.MANUAL)
            mProperties.define(PropertyName.ERROR_BAND.ToString(), New Single_w_temperature(2.0F, units.temperature.celsius))
            mProperties.define(PropertyName.TIME_PER_STEP.ToString(), New Single_w_time(1.0F, units.time.second))
        End Sub

        Public ReadOnly Property properties As Drivers.DriverProperties
            Get
                Return mProperties
            End Get
        End Property

        Public ReadOnly Property state As State_t
            Get
                Return mState
            End Get
        End Property

        Public ReadOnly Property IsRunning As Boolean
            Get
                Select Case mState
                    Case State_t.IDLE, State_t.DONE
                        Return False
                    Case Else
                        Return True
                End Select
            End Get
        End Property

        ''' <summary>Pause after each profile acquisition (the user resumes).</summary>
        Public Property AutoPauseAfterAcquisition As Boolean

        ''' <summary>The setpoint of manual mode.</summary>
        Public Property manual_setpoint As Single_w_temperature
            Get
                Return mManualSetpoint
            End Get
            Set(value As Single_w_temperature)
                mManualSetpoint = value
                Dim oven As Drivers.ITemperatureController = DriverMgr.singleton.drv_temperature_controller()
                If mManual AndAlso IsRunning AndAlso oven IsNot Nothing AndAlso value IsNot Nothing Then oven.setpoint = value.val_as(units.temperature.celsius)
            End Set
        End Property

        ''' <summary>Frame warpage compensation: the grating follows the frame by Slope per degree (Order 1).</summary>
        Public Sub SetThermalMotionCoefficients(Slope As Single_w_length, Order As Integer)
            mSlopePerDegree = Slope
        End Sub

        ''' <summary>Runs the current recipe's profile.</summary>
        Public Sub start()
            StartRun(False)
        End Sub

        ''' <summary>Manual mode: holds manual_setpoint until stopped; acquisitions on request.</summary>
        Public Sub start_manual()
            StartRun(True)
        End Sub

        Public Sub [stop]()
            If Not IsRunning Then Return
            mStopRequested = True
            SetState(State_t.ABORTING)
        End Sub

        Public Sub pause()
            If IsRunning Then mPauseRequested = True
        End Sub

        Public Sub [resume]()
            mPauseRequested = False
        End Sub

        ''' <summary>Manual mode: acquire at once.</summary>
        Public Sub InitManualMeasurement()
            mAcquireNow = True
        End Sub

        ''' <summary>Manual mode: acquire once the setpoint is reached.</summary>
        Public Sub QueueAcquisition()
            mAcquisitionQueued = True
        End Sub

        Public Sub ClearQueuedAcquisition()
            mAcquisitionQueued = False
        End Sub

        Friend Sub Shutdown()
            mStopRequested = True
            Dim t As Thread = mThread
            If t IsNot Nothing AndAlso t IsNot Thread.CurrentThread Then t.Join(5000)
        End Sub

        ''' <summary>The steps a profile runs (one per point of its temperature graph).</summary>
        Public Shared Function ProfileSteps(Profile As InputProfile) As List(Of InputProfileStep)
            Return ProfileRun.Steps(Profile)
        End Function

        Private Sub StartRun(Manual As Boolean)
            SyncLock mLock
                If IsRunning Then Throw New InvalidOperationException("A thermal profile is already running.")
                If DriverMgr.singleton.drv_temperature_controller() Is Nothing Then Throw New InvalidOperationException("The station has no temperature controller.")
                mManual = Manual
                mStopRequested = False
                mPauseRequested = False
                mAcquireNow = False
                mAcquisitionQueued = False
                SetState(State_t.INIT)
                Dim run As New ProfileRun(Me, Manual)
                mThread = New Thread(AddressOf run.Execute)
                mThread.IsBackground = True
                mThread.Name = "Thermal profiler"
                mThread.Start()
            End SyncLock
        End Sub

        Friend Sub SetState(Value As State_t)
            Dim last As State_t = mState
            If last = Value Then Return
            mState = Value
            EventMgr.singleton.RaisePROFILER_STATE_CHANGED(New EventProfilerStateChanged(Value, last))
        End Sub

        Friend ReadOnly Property StopRequested As Boolean
            Get
                Return mStopRequested
            End Get
        End Property

        Friend ReadOnly Property PauseRequested As Boolean
            Get
                Return mPauseRequested
            End Get
        End Property

        Friend Sub RequestPause()
            mPauseRequested = True
        End Sub

        ''' <summary>Takes (and clears) a pending manual acquisition request: at once, or queued once AtSetpoint.</summary>
        Friend Function TakeManualAcquisition(AtSetpoint As Boolean) As Boolean
            If mAcquireNow Then
                mAcquireNow = False
                Return True
            End If
            If mAcquisitionQueued AndAlso AtSetpoint Then
                mAcquisitionQueued = False
                Return True
            End If
            Return False
        End Function

        Friend ReadOnly Property SlopePerDegree As Single_w_length
            Get
                Return mSlopePerDegree
            End Get
        End Property

    End Class

End Namespace
