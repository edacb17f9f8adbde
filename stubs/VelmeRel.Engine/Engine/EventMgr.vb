' Stand-in for the event hub of the maker's analysis engine (VelmeRel.Engine.EventMgr and its event
' argument classes, not served by any registry). The engine, its drivers and the thermal profiler
' raise these events on their own threads; handlers that touch forms marshal with Invoke.
Imports VelmeRel.Algorithms
Imports VelmeRel.Recipe
Imports VelmeRel.ThermalProfile

Namespace VelmeRel.Engine

    ''' <summary>What every engine event carries.</summary>
    Public Interface IEvent
        ReadOnly Property Timestamp As DateTime
    End Interface

    Public MustInherit Class EventBase
        Implements IEvent

        Private ReadOnly mTimestamp As DateTime = DateTime.Now

        Public ReadOnly Property Timestamp As DateTime Implements IEvent.Timestamp
            Get
                Return mTimestamp
            End Get
        End Property
    End Class

    ''' <summary>An event without data.</summary>
    Public Class EventNoData
        Inherits EventBase
    End Class

    ''' <summary>A measurement (or a step of one): its recipe with results, frames and output writer.</summary>
    Public Class EventResult
        Inherits EventBase

        Public Sub New(RecipeResult As akx_recipe, ProfileAcqIndex As Integer, Intensity_FullField As List(Of Intensity16), OutputWriter As OutputWriter, AcquireTimestamp As String)
            Me.RecipeResult = RecipeResult
            Me.ProfileAcqIndex = ProfileAcqIndex
            Me.Intensity_FullField = Intensity_FullField
            Me.OutputWriter = OutputWriter
            Me.AcquireTimestamp = AcquireTimestamp
        End Sub

        ''' <summary>The recipe measured, its regions holding their data and calculated gauges.</summary>
        Public ReadOnly Property RecipeResult As akx_recipe
        ''' <summary>-1 for an on-demand measurement, else the index of the thermal profile acquisition.</summary>
        Public ReadOnly Property ProfileAcqIndex As Integer
        ''' <summary>The full-field frames the measurement was made from.</summary>
        Public ReadOnly Property Intensity_FullField As List(Of Intensity16)
        Public ReadOnly Property OutputWriter As OutputWriter
        Public ReadOnly Property AcquireTimestamp As String
    End Class

    ''' <summary>One region of a measurement analysed.</summary>
    Public Class EventRoiAnalyzed
        Inherits EventBase

        Public Sub New(Recipe As akx_recipe, ProfileAcqIndex As Integer, RoiCompleted As Integer, RoiTotal As Integer)
            Me.Recipe = Recipe
            Me.ProfileAcqIndex = ProfileAcqIndex
            Me.RoiCompleted = RoiCompleted
            Me.RoiTotal = RoiTotal
        End Sub

        Public ReadOnly Property Recipe As akx_recipe
        Public ReadOnly Property ProfileAcqIndex As Integer
        Public ReadOnly Property RoiCompleted As Integer
        Public ReadOnly Property RoiTotal As Integer
    End Class

    Public Class EventFailure
        Inherits EventBase

        Public Sub New(Msg As String)
            Me.Msg = Msg
        End Sub

        Public ReadOnly Property Msg As String
    End Class

    Public Class EventEngineStateChanged
        Inherits EventBase

        Public Sub New(State As AnalysisEngine.State_t)
            Me.state = State
        End Sub

        Public ReadOnly Property state As AnalysisEngine.State_t
    End Class

    ''' <summary>A new live frame is in the buffers given to grabContinuous.</summary>
    Public Class EventCameraImage
        Inherits EventBase
    End Class

    ''' <summary>A frame of a data acquisition series (fringe-height calibration).</summary>
    Public Class EventImage
        Inherits EventBase

        Public Sub New(Image As Intensity16)
            Me.image = Image
        End Sub

        Public ReadOnly Property image As Intensity16
    End Class

    ''' <summary>The drivers' current warnings.</summary>
    Public Class EventWarning
        Inherits EventBase

        Public Sub New(Messages As IEnumerable(Of DriverMessage))
            Me.Messages = Messages.ToList()
        End Sub

        Public ReadOnly Property Messages As IEnumerable(Of DriverMessage)
    End Class

    Public Class EventEStop
        Inherits EventBase

        Public Sub New(Messages As IEnumerable(Of DriverMessage))
            Me.Messages = Messages.ToList()
        End Sub

        Public ReadOnly Property Messages As IEnumerable(Of DriverMessage)
    End Class

    ''' <summary>A device message code changed.</summary>
    Public Class EventMessage
        Inherits EventBase

        Public Sub New(Code As ULong, PreviousCode As ULong)
            Me.Code = Code
            Me.PreviousCode = PreviousCode
        End Sub

        Public ReadOnly Property Code As ULong
        Public ReadOnly Property PreviousCode As ULong
    End Class

    ''' <summary>A step (status), the result or an error of a fringe-height calibration.</summary>
    Public Class EventFHCal
        Inherits EventBase

        ''' <summary>The fitted brightness deviation against grating height (a parabola).</summary>
        Public Class CurveFit
            Public Sub New(A As Double, B As Double, C As Double)
                Me.A = A
                Me.B = B
                Me.C = C
            End Sub

            Public ReadOnly Property A As Double
            Public ReadOnly Property B As Double
            Public ReadOnly Property C As Double

            Public Function eval(X As Single) As Single
                Return CSng(A * X * X + B * X + C)
            End Function
        End Class

        Public Property img_no As Integer
        Public Property img_total As Integer
        ''' <summary>The grating height of this image (mils).</summary>
        Public Property test_height As Double
        ''' <summary>The brightness standard deviation over the calibration area.</summary>
        Public Property stddev As Double
        Public Property image As Intensity16
        ''' <summary>The calibrated fringe height (mils).</summary>
        Public Property fringe_height As Single
        Public Property curve As CurveFit
        Public Property Msg As String
    End Class

    Public Class EventProfileError
        Inherits EventBase

        Public Sub New(Msg As String)
            Me.Msg = Msg
        End Sub

        Public ReadOnly Property Msg As String
    End Class

    Public Class EventProfileStep
        Inherits EventBase

        Public Sub New(Result As OutputProfileStep, Profile As InputProfile, GaugeCalculationAttempted As Boolean, GaugesUpdated As List(Of Integer))
            Me.Result = Result
            Me.Profile = Profile
            Me.GaugeCalculationAttempted = GaugeCalculationAttempted
            Me.GaugesUpdated = GaugesUpdated
        End Sub

        Public ReadOnly Property Result As OutputProfileStep
        Public ReadOnly Property Profile As InputProfile
        Public ReadOnly Property GaugeCalculationAttempted As Boolean
        Public ReadOnly Property GaugesUpdated As List(Of Integer)
    End Class

    Public Class EventProfileStop
        Inherits EventBase

        Public Enum StopReasonValue
            Complete
            UserStop
            UserPause
            FailGaugeLogic
            [Error]
        End Enum

        Public Sub New(Result As OutputProfile, StopReason As StopReasonValue)
            Me.Result = Result
            Me.StopReason = StopReason
        End Sub

        Public ReadOnly Property Result As OutputProfile
        Public ReadOnly Property StopReason As StopReasonValue
    End Class

    Public Class EventProfilerStateChanged
        Inherits EventBase

        Public Sub New(State As ThermalProfiler.State_t, LastState As ThermalProfiler.State_t)
            Me.state = State
            Me.last_state = LastState
        End Sub

        Public ReadOnly Property state As ThermalProfiler.State_t
        Public ReadOnly Property last_state As ThermalProfiler.State_t
    End Class

    Public Class EventUploadStart
        Inherits EventBase

        Public Sub New(ChunkCount As Integer)
            Me.ChunkCount = ChunkCount
        End Sub

        Public ReadOnly Property ChunkCount As Integer
    End Class

    Public Class EventUploadChunkStart
        Inherits EventBase

        Public Sub New(ChunkIndex As Integer)
            Me.ChunkIndex = ChunkIndex
        End Sub

        Public ReadOnly Property ChunkIndex As Integer
    End Class

    Public Class EventUploadChunkProgress
        Inherits EventBase

        Public Sub New(Percent As Integer)
            Me.Percent = Percent
        End Sub

        Public ReadOnly Property Percent As Integer
    End Class

    Public Class EventUploadComplete
        Inherits EventBase
    End Class

    Public Class EventUploadError
        Inherits EventBase

        Private ReadOnly mMessage As String

        Public Sub New(Message As String)
            mMessage = Message
        End Sub

        Public ReadOnly Property ErrorMessage As String
            Get
                Return mMessage
            End Get
        End Property
    End Class

    ''' <summary>The engine's events. Each is raised on the thread of the engine part that raises it.</summary>
    Public Class EventMgr

        Public Delegate Sub MESSAGE_delegate(e As EventMessage)
        Public Delegate Sub WARNING_delegate(e As EventWarning)
        Public Delegate Sub WARNING_CLEAR_delegate(e As EventNoData)
        Public Delegate Sub ESTOP_delegate(e As EventEStop)
        Public Delegate Sub ESTOP_CLEAR_delegate(e As EventNoData)
        Public Delegate Sub FAILURE_delegate(e As EventFailure)
        Public Delegate Sub ANALYSIS_START_delegate(e As EventResult)
        Public Delegate Sub ROI_ANALYZED_delegate(e As EventRoiAnalyzed)
        Public Delegate Sub ANALYSIS_END_delegate(e As EventResult)
        Public Delegate Sub SAVE_COMPLETE_delegate(e As EventResult)
        Public Delegate Sub CAMERA_IMAGE_delegate(e As EventCameraImage)
        Public Delegate Sub CAMERA_LIVE_ON_delegate(e As EventNoData)
        Public Delegate Sub CAMERA_LIVE_OFF_delegate(e As EventNoData)
        Public Delegate Sub DAQ_START_delegate(e As EventNoData)
        Public Delegate Sub DAQ_IMAGE_delegate(e As EventImage)
        Public Delegate Sub DAQ_RESULT_delegate(e As EventResult)
        Public Delegate Sub DAQ_RESET_COMPLETE_delegate(e As EventNoData)
        Public Delegate Sub ENGINE_STATE_CHANGED_delegate(e As EventEngineStateChanged)
        Public Delegate Sub FH_CAL_STATUS_delegate(e As EventFHCal)
        Public Delegate Sub FH_CAL_COMPLETE_delegate(e As EventFHCal)
        Public Delegate Sub FH_CAL_ERROR_delegate(e As EventFHCal)
        Public Delegate Sub FH_CAL_CANCELED_delegate(e As EventNoData)
        Public Delegate Sub PROFILE_ERROR_delegate(e As EventProfileError)
        Public Delegate Sub PROFILE_STEP_delegate(e As EventProfileStep)
        Public Delegate Sub PROFILE_STOP_delegate(e As EventProfileStop)
        Public Delegate Sub PROFILER_STATE_CHANGED_delegate(e As EventProfilerStateChanged)
        Public Delegate Sub UPLOAD_START_delegate(e As EventUploadStart)
        Public Delegate Sub UPLOAD_CHUNK_START_delegate(e As EventUploadChunkStart)
        Public Delegate Sub UPLOAD_CHUNK_PROGRESS_delegate(e As EventUploadChunkProgress)
        Public Delegate Sub UPLOAD_COMPLETE_delegate(e As EventUploadComplete)
        Public Delegate Sub UPLOAD_ERROR_delegate(e As EventUploadError)

        Public Event MESSAGE As MESSAGE_delegate
        Public Event WARNING As WARNING_delegate
        Public Event WARNING_CLEAR As WARNING_CLEAR_delegate
        Public Event ESTOP As ESTOP_delegate
        Public Event ESTOP_CLEAR As ESTOP_CLEAR_delegate
        Public Event FAILURE As FAILURE_delegate
        Public Event ANALYSIS_START As ANALYSIS_START_delegate
        Public Event ROI_ANALYZED As ROI_ANALYZED_delegate
        Public Event ANALYSIS_END As ANALYSIS_END_delegate
        Public Event SAVE_COMPLETE As SAVE_COMPLETE_delegate
        Public Event CAMERA_IMAGE As CAMERA_IMAGE_delegate
        Public Event CAMERA_LIVE_ON As CAMERA_LIVE_ON_delegate
        Public Event CAMERA_LIVE_OFF As CAMERA_LIVE_OFF_delegate
        Public Event DAQ_START As DAQ_START_delegate
        Public Event DAQ_IMAGE As DAQ_IMAGE_delegate
        Public Event DAQ_RESULT As DAQ_RESULT_delegate
        Public Event DAQ_RESET_COMPLETE As DAQ_RESET_COMPLETE_delegate
        Public Event ENGINE_STATE_CHANGED As ENGINE_STATE_CHANGED_delegate
        Public Event FH_CAL_STATUS As FH_CAL_STATUS_delegate
        Public Event FH_CAL_COMPLETE As FH_CAL_COMPLETE_delegate
        Public Event FH_CAL_ERROR As FH_CAL_ERROR_delegate
        Public Event FH_CAL_CANCELED As FH_CAL_CANCELED_delegate
        Public Event PROFILE_ERROR As PROFILE_ERROR_delegate
        Public Event PROFILE_STEP As PROFILE_STEP_delegate
        Public Event PROFILE_STOP As PROFILE_STOP_delegate
        Public Event PROFILER_STATE_CHANGED As PROFILER_STATE_CHANGED_delegate
        Public Event UPLOAD_START As UPLOAD_START_delegate
        Public Event UPLOAD_CHUNK_START As UPLOAD_CHUNK_START_delegate
        Public Event UPLOAD_CHUNK_PROGRESS As UPLOAD_CHUNK_PROGRESS_delegate
        Public Event UPLOAD_COMPLETE As UPLOAD_COMPLETE_delegate
        Public Event UPLOAD_ERROR As UPLOAD_ERROR_delegate

        Private Shared ReadOnly mSingleton As New EventMgr

        Public Shared Function singleton() As EventMgr
            Return mSingleton
        End Function

        ''' <summary>
        ''' Calls each handler in turn; a handler that throws (a form closed meanwhile ...) is logged
        ''' and the others still run.
        ''' </summary>
        Private Shared Sub Fire(Handlers As [Delegate], e As IEvent)
            If Handlers Is Nothing Then Return
            For Each handler As [Delegate] In Handlers.GetInvocationList()
                Try
                    handler.DynamicInvoke(e)
                Catch ex As Reflection.TargetInvocationException
                    VelmeRel.Algorithms.LogFile.error("EventMgr", handler.Method.DeclaringType.Name & "." & handler.Method.Name & ": " & ex.InnerException.ToString())
                End Try
            Next
        End Sub

        Friend Sub RaiseMESSAGE(e As EventMessage)
            Fire(MESSAGEEvent, e)
        End Sub
        Friend Sub RaiseWARNING(e As EventWarning)
            Fire(WARNINGEvent, e)
        End Sub
        Friend Sub RaiseWARNING_CLEAR(e As EventNoData)
            Fire(WARNING_CLEAREvent, e)
        End Sub
        Friend Sub RaiseESTOP(e As EventEStop)
            Fire(ESTOPEvent, e)
        End Sub
        Friend Sub RaiseESTOP_CLEAR(e As EventNoData)
            Fire(ESTOP_CLEAREvent, e)
        End Sub
        Friend Sub RaiseFAILURE(e As EventFailure)
            Fire(FAILUREEvent, e)
        End Sub
        Friend Sub RaiseANALYSIS_START(e As EventResult)
            Fire(ANALYSIS_STARTEvent, e)
        End Sub
        Friend Sub RaiseROI_ANALYZED(e As EventRoiAnalyzed)
            Fire(ROI_ANALYZEDEvent, e)
        End Sub
        Friend Sub RaiseANALYSIS_END(e As EventResult)
            Fire(ANALYSIS_ENDEvent, e)
        End Sub
        Friend Sub RaiseSAVE_COMPLETE(e As EventResult)
            Fire(SAVE_COMPLETEEvent, e)
        End Sub
        Friend Sub RaiseCAMERA_IMAGE(e As EventCameraImage)
            Fire(CAMERA_IMAGEEvent, e)
        End Sub
        Friend Sub RaiseCAMERA_LIVE_ON(e As EventNoData)
            Fire(CAMERA_LIVE_ONEvent, e)
        End Sub
        Friend Sub RaiseCAMERA_LIVE_OFF(e As EventNoData)
            Fire(CAMERA_LIVE_OFFEvent, e)
        End Sub
        Friend Sub RaiseDAQ_START(e As EventNoData)
            Fire(DAQ_STARTEvent, e)
        End Sub
        Friend Sub RaiseDAQ_IMAGE(e As EventImage)
            Fire(DAQ_IMAGEEvent, e)
        End Sub
        Friend Sub RaiseDAQ_RESULT(e As EventResult)
            Fire(DAQ_RESULTEvent, e)
        End Sub
        Friend Sub RaiseDAQ_RESET_COMPLETE(e As EventNoData)
            Fire(DAQ_RESET_COMPLETEEvent, e)
        End Sub
        Friend Sub RaiseENGINE_STATE_CHANGED(e As EventEngineStateChanged)
            Fire(ENGINE_STATE_CHANGEDEvent, e)
        End Sub
        Friend Sub RaiseFH_CAL_STATUS(e As EventFHCal)
            Fire(FH_CAL_STATUSEvent, e)
        End Sub
        Friend Sub RaiseFH_CAL_COMPLETE(e As EventFHCal)
            Fire(FH_CAL_COMPLETEEvent, e)
        End Sub
        Friend Sub RaiseFH_CAL_ERROR(e As EventFHCal)
            Fire(FH_CAL_ERROREvent, e)
        End Sub
        Friend Sub RaiseFH_CAL_CANCELED(e As EventNoData)
            Fire(FH_CAL_CANCELEDEvent, e)
        End Sub
        Friend Sub RaisePROFILE_ERROR(e As EventProfileError)
            Fire(PROFILE_ERROREvent, e)
        End Sub
        Friend Sub RaisePROFILE_STEP(e As EventProfileStep)
            Fire(PROFILE_STEPEvent, e)
        End Sub
        Friend Sub RaisePROFILE_STOP(e As EventProfileStop)
            Fire(PROFILE_STOPEvent, e)
        End Sub
        Friend Sub RaisePROFILER_STATE_CHANGED(e As EventProfilerStateChanged)
            Fire(PROFILER_STATE_CHANGEDEvent, e)
        End Sub
        Friend Sub RaiseUPLOAD_START(e As EventUploadStart)
            Fire(UPLOAD_STARTEvent, e)
        End Sub
        Friend Sub RaiseUPLOAD_CHUNK_START(e As EventUploadChunkStart)
            Fire(UPLOAD_CHUNK_STARTEvent, e)
        End Sub
        Friend Sub RaiseUPLOAD_CHUNK_PROGRESS(e As EventUploadChunkProgress)
            Fire(UPLOAD_CHUNK_PROGRESSEvent, e)
        End Sub
        Friend Sub RaiseUPLOAD_COMPLETE(e As EventUploadComplete)
            Fire(UPLOAD_COMPLETEEvent, e)
        End Sub
        Friend Sub RaiseUPLOAD_ERROR(e As EventUploadError)
            Fire(UPLOAD_ERROREvent, e)
        End Sub

    End Class

End Namespace
