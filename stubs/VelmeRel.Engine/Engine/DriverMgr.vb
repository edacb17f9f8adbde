' Stand-in for the driver manager of the maker's analysis engine (VelmeRel.Engine.DriverMgr, not
' served by any registry): it builds the simulated drivers of the station that Engine.xml describes
' and passes their messages on as engine events.
Imports VelmeRel.Engine.Drivers

Namespace VelmeRel.Engine

    Public Class DriverMgr

        Private Shared ReadOnly mSingleton As New DriverMgr

        Private mCamera As ICameraDriver
        Private mCameraTrigger As ICameraTriggerDriver
        Private mFringeMotion As IMotionDriver
        Private mPartMotion As IMotionDriver
        Private mTemperatureController As ITemperatureController
        Private ReadOnly mDrivers As New List(Of IDriver)
        Private mReady As Boolean
        Private mEStop As Boolean
        Private mWarningsActive As Boolean

        Public Shared Function singleton() As DriverMgr
            Return mSingleton
        End Function

        ''' <summary>Builds the simulated drivers of the station.</summary>
        Friend Sub Start(Settings As StationSettings)
            SyncLock mDrivers
                If mReady Then Return
                mFringeMotion = New SimulatedMotionDriver("Fringe motion", Settings.Stages("fringe"))
                mPartMotion = New SimulatedMotionDriver("Part motion", Settings.Stages("part"))
                mCamera = New SimulatedCamera(Settings)
                mCameraTrigger = New SimulatedCameraTrigger(Settings)
                If Settings.TemperatureController IsNot Nothing Then mTemperatureController = New SimulatedTemperatureController(Settings.TemperatureController)
                mDrivers.AddRange(New IDriver() {mCamera, mCameraTrigger, mFringeMotion, mPartMotion})
                If mTemperatureController IsNot Nothing Then mDrivers.Add(mTemperatureController)
                mReady = True
            End SyncLock
        End Sub

        Friend Sub Shutdown()
            SyncLock mDrivers
                For Each d As IDriver In mDrivers
                    Try
                        d.shutdown()
                    Catch ex As Exception
                        VelmeRel.Algorithms.LogFile.error("DriverMgr", d.name & " shutdown: " & ex.Message)
                    End Try
                Next
                mReady = False
            End SyncLock
        End Sub

        Private Sub EnsureStarted()
            If Not mReady Then AnalysisEngine.singleton()
        End Sub

        Public Function drv_camera() As ICameraDriver
            EnsureStarted()
            Return mCamera
        End Function

        Public Function drv_camera_trigger() As ICameraTriggerDriver
            EnsureStarted()
            Return mCameraTrigger
        End Function

        Public Function drv_fringe_motion() As IMotionDriver
            EnsureStarted()
            Return mFringeMotion
        End Function

        ''' <summary>The fringe motion driver, or Nothing while the drivers are being built.</summary>
        Friend Function FringeMotionIfStarted() As IMotionDriver
            Return mFringeMotion
        End Function

        Public Function drv_part_motion() As IMotionDriver
            EnsureStarted()
            Return mPartMotion
        End Function

        ''' <summary>The oven / temperature controller, or Nothing when the station has none.</summary>
        Public Function drv_temperature_controller() As ITemperatureController
            EnsureStarted()
            Return mTemperatureController
        End Function

        Public ReadOnly Property drivers_ready As Boolean
            Get
                Return mReady
            End Get
        End Property

        ''' <summary>Every message of every driver.</summary>
        Public ReadOnly Property Messages As IEnumerable(Of DriverMessage)
            Get
                Dim all As New List(Of DriverMessage)
                SyncLock mDrivers
                    For Each d As IDriver In mDrivers
                        all.AddRange(d.Messages)
                    Next
                End SyncLock
                Return all
            End Get
        End Property

        Public ReadOnly Property WarningMessages As List(Of DriverMessage)
            Get
                Return Messages.ToList()
            End Get
        End Property

        Friend ReadOnly Property EStopActive As Boolean
            Get
                Return mEStop
            End Get
        End Property

        ''' <summary>
        ''' Simulates pressing (Active) or releasing the station's emergency stop: the engine raises
        ''' ESTOP with the message, or ESTOP_CLEAR.
        ''' </summary>
        Public Sub SimulateEStop(Active As Boolean, Optional Message As String = "Emergency stop pressed.")
            If mEStop = Active Then Return
            mEStop = Active
            If Active Then
                EventMgr.singleton.RaiseESTOP(New EventEStop({New DriverMessage(1UL, Message, "E-stop")}))
            Else
                EventMgr.singleton.RaiseESTOP_CLEAR(New EventNoData)
            End If
        End Sub

        ''' <summary>Simulates an engine failure (FAILURE event with the message).</summary>
        Public Sub SimulateFailure(Message As String)
            EventMgr.singleton.RaiseFAILURE(New EventFailure(Message))
        End Sub

        ''' <summary>A driver's messages changed: WARNING with all current messages, or WARNING_CLEAR when none is left.</summary>
        Friend Sub DriverMessagesChanged(Source As IDriver)
            Dim current As List(Of DriverMessage) = WarningMessages
            If current.Count > 0 Then
                mWarningsActive = True
                EventMgr.singleton.RaiseWARNING(New EventWarning(current))
            ElseIf mWarningsActive Then
                mWarningsActive = False
                EventMgr.singleton.RaiseWARNING_CLEAR(New EventNoData)
            End If
        End Sub

    End Class

End Namespace
