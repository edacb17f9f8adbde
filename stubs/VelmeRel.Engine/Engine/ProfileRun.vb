' Stand-in for the profile runner of the maker's thermal profiler (not served by any registry): one
' run of a thermal profile (or of manual mode) on the simulated temperature controller, on the
' profiler's worker thread.
Imports System.Threading
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Recipe
Imports VelmeRel.ThermalProfile
Imports VelmeRel.Utility

Namespace VelmeRel.Engine

    Friend Class ProfileRun

        ''' <summary>How long a step waits for the oven to come within the error band at most.</summary>
        Private Const MaximumSettleSeconds As Double = 600

        Private ReadOnly mProfiler As ThermalProfiler
        Private ReadOnly mManual As Boolean
        Private ReadOnly mOven As ITemperatureController
        Private ReadOnly mRecipe As akx_recipe

        Public Sub New(Profiler As ThermalProfiler, Manual As Boolean)
            mProfiler = Profiler
            mManual = Manual
            mOven = DriverMgr.singleton.drv_temperature_controller()
            mRecipe = RecipeProcessor.singleton.AkxRecipe
            If Not Manual AndAlso (mRecipe Is Nothing OrElse mRecipe.Profile Is Nothing) Then Throw New InvalidOperationException("The recipe has no thermal profile.")
        End Sub

        ''' <summary>The steps the profile runs: one per processing tick (TIME_PER_STEP).</summary>
        Public Shared Function Steps(Profile As InputProfile) As List(Of InputProfileStep)
            Return Profile.ProcessSteps(StepSeconds)
        End Function

        Private Shared ReadOnly Property StepSeconds As Double
            Get
                Dim t As Object = ThermalProfiler.singleton().properties(ThermalProfiler.PropertyName.TIME_PER_STEP).val_obj
                Dim time As Single_w_time = TryCast(t, Single_w_time)
                Return If(time Is Nothing, CDbl(t), time.val_as(units.time.second()))
            End Get
        End Property

        Private ReadOnly Property ErrorBand As Double
            Get
                Dim b As Object = mProfiler.properties(ThermalProfiler.PropertyName.ERROR_BAND).val_obj
                Dim band As Single_w_unit = TryCast(b, Single_w_unit)
                Return If(band Is Nothing, CDbl(b), band.val)
            End Get
        End Property

        Private ReadOnly Property Criteria As ThermalProfiler.ControlCriteria_t
            Get
                Return CType(mProfiler.properties(ThermalProfiler.PropertyName.CONTROL_CRITERIA).val_obj, ThermalProfiler.ControlCriteria_t)
            End Get
        End Property

        Public Sub Execute()
            Dim output As OutputProfile = Nothing
            Dim reason As EventProfileStop.StopReasonValue = EventProfileStop.StopReasonValue.Complete
            Try
                SetOutputPath()
                If mManual Then
                    output = New OutputProfile(New InputProfile())
                    RunManual(output)
                    reason = EventProfileStop.StopReasonValue.UserStop
                Else
                    output = New OutputProfile(mRecipe.Profile)
                    If Not RunProfile(output) Then reason = EventProfileStop.StopReasonValue.UserStop
                End If
            Catch ex As Exception
                VelmeRel.Algorithms.LogFile.error("ThermalProfiler", ex.ToString())
                reason = EventProfileStop.StopReasonValue.Error
                EventMgr.singleton.RaisePROFILE_ERROR(New EventProfileError(ex.Message))
            End Try
            mProfiler.SetState(ThermalProfiler.State_t.DONE)
            ' The profile gauges get their final values over the whole run.
            If output IsNot Nothing Then output.CalculateGauges()
            EventMgr.singleton.RaisePROFILE_STOP(New EventProfileStop(output, reason))
            mProfiler.SetState(ThermalProfiler.State_t.IDLE)
        End Sub

        ''' <summary>
        ''' Runs the profile's steps; False when stopped. The output steps are numbered as they come
        ''' (the rows of the run), so a held step shifts the steps after it.
        ''' </summary>
        Private Function RunProfile(Output As OutputProfile) As Boolean
            Dim profile As InputProfile = mRecipe.Profile
            Dim runSteps As List(Of InputProfileStep) = Steps(profile)
            ' The run's steps that hold the profile's acquisition steps.
            Dim acquisitionSteps As List(Of Integer) = profile.AcquisitionSteps().Select(Function(a) runSteps.First(Function(r) r.ProfileActions.Any(Function(x) x._Step = a)).StepIndex).Distinct().ToList()
            Dim lastTemperature As Double = Reading()
            Dim index As Integer = 0
            For Each inputStep As InputProfileStep In runSteps
                Dim target As Double = inputStep.Setpoints(0).val_as(units.temperature.celsius())
                mProfiler.SetState(If(target >= lastTemperature, ThermalProfiler.State_t.CYCLING_HOT, ThermalProfiler.State_t.CYCLING_COLD))
                lastTemperature = target
                mOven.setpoint = CSng(target)
                If Not Wait(StepSeconds) Then Return False
                Dim isAcquisition As Boolean = acquisitionSteps.Contains(inputStep.StepIndex)
                ' An acquisition step is held (repeated records at its setpoint, without its actions)
                ' until the oven is within the error band.
                If isAcquisition AndAlso Criteria <> ThermalProfiler.ControlCriteria_t.NONE Then
                    Dim waited As Double = 0
                    Dim hold As New InputProfileStep With {.StepIndex = inputStep.StepIndex, .ElapsedTime = inputStep.ElapsedTime}
                    hold.Setpoints.AddRange(inputStep.Setpoints)
                    Do While Math.Abs(Reading() - target) > ErrorBand AndAlso waited < MaximumSettleSeconds
                        Record(Output, hold, profile, True, index)
                        index += 1
                        If Not Wait(StepSeconds) Then Return False
                        waited += StepSeconds
                    Loop
                End If
                ' An acquisition shows as a SET_TEMPERATURE action of its step (the window makes its tab from it).
                Dim recorded As InputProfileStep = inputStep
                If isAcquisition AndAlso Not inputStep.ProfileActions.Any(Function(a) a.Action = ProfileActionValue.SET_TEMPERATURE) Then
                    recorded = New InputProfileStep(inputStep)
                    recorded.ProfileActions.Add(New ProfileAction(inputStep.StepIndex, ProfileActionValue.SET_TEMPERATURE, inputStep.Setpoints(0)))
                End If
                Record(Output, recorded, profile, False, index)
                Dim runtime As Double = index * StepSeconds
                index += 1
                For Each action As ProfileAction In inputStep.ProfileActions
                    Select Case action.Action
                        Case ProfileActionValue.PAUSE
                            mProfiler.RequestPause()
                        Case ProfileActionValue.EXHAUST_POWER
                            If action.Value IsNot Nothing Then mOven.exhaust_power = CInt(action.Value.val)
                            mOven.exhaust = True
                    End Select
                Next
                If isAcquisition Then
                    Dim nominal As ProfileAction = inputStep.ProfileActions.FirstOrDefault(Function(a) a.Action = ProfileActionValue.SET_TEMPERATURE AndAlso a.Value IsNot Nothing)
                    Acquire(acquisitionSteps.IndexOf(inputStep.StepIndex), False, runtime, target, If(nominal Is Nothing, target, nominal.Value.val))
                    If mProfiler.AutoPauseAfterAcquisition Then mProfiler.RequestPause()
                End If
                If Not HoldWhilePaused() Then Return False
            Next
            Return True
        End Function

        ''' <summary>Holds the manual setpoint until stopped, acquiring on request (manual mode has no pause: its window has no Resume).</summary>
        Private Sub RunManual(Output As OutputProfile)
            Dim stepIndex As Integer = 0
            Dim acquisitions As Integer = 0
            Do
                Dim setpoint As Single_w_temperature = mProfiler.manual_setpoint
                Dim target As Double = If(setpoint Is Nothing, mOven.setpoint, setpoint.val_as(units.temperature.celsius()))
                mOven.setpoint = CSng(target)
                mProfiler.SetState(If(target >= Reading(), ThermalProfiler.State_t.CYCLING_HOT, ThermalProfiler.State_t.CYCLING_COLD))
                If Not Wait(StepSeconds) Then Return
                Dim s As New InputProfileStep With {.StepIndex = stepIndex}
                s.Setpoints.Add(New Single_w_temperature(CSng(target), units.temperature.celsius()))
                Dim acquireNow As Boolean = mProfiler.TakeManualAcquisition(Math.Abs(Reading() - target) <= ErrorBand)
                ' An acquisition is a SET_TEMPERATURE action of its step, as in a profile.
                If acquireNow Then s.ProfileActions.Add(New ProfileAction(stepIndex, ProfileActionValue.SET_TEMPERATURE, New Single_w_temperature(CSng(target), units.temperature.celsius())))
                Record(Output, s, Output.Input, False, stepIndex)
                Dim runtime As Double = stepIndex * StepSeconds
                stepIndex += 1
                If acquireNow Then
                    ' The run's n-th acquisition is the recipe's profile acquisition n.
                    If mRecipe IsNot Nothing Then mRecipe.InsertManualMeasurement(New AnalysisRecipe(mRecipe.OnDemand, AnalysisRecipeBase.CopyFilter.ExactCopy), acquisitions)
                    Acquire(If(mRecipe Is Nothing, -1, acquisitions), True, runtime, target, target)
                    acquisitions += 1
                End If
            Loop
        End Sub

        ''' <summary>
        ''' Acquisition Index of the run, with the run's time and temperatures as its metadata (the
        ''' ProfileRuntime, TemperatureReading, TemperatureSetpoint and TemperatureNominal tags of the
        ''' file names), given to the measurement with the other metadata overrides.
        ''' </summary>
        Private Sub Acquire(Index As Integer, Manual As Boolean, Runtime As Double, Setpoint As Double, Nominal As Double)
            Dim processor As RecipeProcessor = RecipeProcessor.singleton
            Dim saved As Dictionary(Of String, String) = processor.MetadataOverrideGlobal
            processor.MetadataOverrideGlobal = RunValues(Runtime, Setpoint, Nominal)
            Try
                AnalysisEngine.singleton.AcquireForProfile(Index, Manual)
            Finally
                processor.MetadataOverrideGlobal = saved
            End Try
        End Sub

        ''' <summary>The metadata overrides with the run's time and temperatures.</summary>
        Private Function RunValues(Runtime As Double, Setpoint As Double, Nominal As Double) As Dictionary(Of String, String)
            Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Dim values As New Dictionary(Of String, String)(If(RecipeProcessor.singleton.MetadataOverrideGlobal, New Dictionary(Of String, String)))
            values("ProfileRuntime") = Runtime.ToString(ci)
            values("TemperatureReading") = Reading().ToString("F1", ci)
            values("TemperatureSetpoint") = Setpoint.ToString(ci)
            values("TemperatureNominal") = Nominal.ToString(ci)
            Return values
        End Function

        ''' <summary>The run's output folder, known from its start: the output path template filled as a measurement fills it.</summary>
        Private Sub SetOutputPath()
            Dim processor As RecipeProcessor = RecipeProcessor.singleton
            Dim values As Dictionary(Of String, String) = Measurement.TemplateValues(mRecipe)
            For Each pair As KeyValuePair(Of String, String) In RunValues(0, Reading(), Reading())
                values(pair.Key) = pair.Value
            Next
            Dim folder As String = New OutputWriter(Nothing, If(mManual, processor.ManualSavePath, processor.SavePath), "", values).OutputPath
            If mManual Then processor.ManualSavePathActual = folder Else processor.SavePathActual = folder
        End Sub

        ''' <summary>The controlled temperature (thermocouple 1, or the mean of the responding ones).</summary>
        Private Function Reading() As Double
            Dim t As Single() = mOven.temperatures()
            If t.Length > 0 AndAlso Not Single.IsNaN(t(0)) Then Return t(0)
            Dim responding As IEnumerable(Of Single) = t.Where(Function(x) Not Single.IsNaN(x))
            Return If(responding.Any(), responding.Average(), mOven.setpoint)
        End Function

        ''' <summary>Records a step of the run and raises PROFILE_STEP.</summary>
        Private Sub Record(Output As OutputProfile, InputStep As InputProfileStep, Profile As InputProfile, Repeated As Boolean, StepIndex As Integer)
            Dim s As New OutputProfileStep(InputStep) With {.StepIndex = StepIndex}
            ' The profiler's clock: one step time per recorded step (a pause stops it).
            s.ElapsedTime = New Single_w_time(CSng(StepIndex * StepSeconds), units.time.second())
            s.Repeated = Repeated
            For Each t As Single In mOven.temperatures()
                s.ProcessTemperatures.Add(If(Single.IsNaN(t), New Single_w_temperature(0, units.temperature.none()), New Single_w_temperature(t, units.temperature.celsius())))
            Next
            s.ProcessTemperature = New Single_w_temperature(CSng(Reading()), units.temperature.celsius())
            s.PowerOut.AddRange(mOven.power_out())
            s.BottomHeaterPowerOutputLimit = mOven.OutputLimit
            Dim part As IMotionDriver = DriverMgr.singleton.drv_part_motion()
            If part IsNot Nothing Then s.Position = part.abs_pos()
            Output.Steps.Add(s)
            Dim frequency As Integer = Math.Max(1, If(Profile Is Nothing, 20, Profile.GaugeCalculationFrequency))
            Dim attempted As Boolean = Output.Steps.Count Mod frequency = 0
            Dim updated As List(Of Integer) = If(attempted, Output.CalculateGauges(), New List(Of Integer))
            EventMgr.singleton.RaisePROFILE_STEP(New EventProfileStep(s, Profile, attempted, updated))
        End Sub

        ''' <summary>Waits Seconds (stopping early when asked); False when stopped.</summary>
        Private Function Wait(Seconds As Double) As Boolean
            Dim until As DateTime = DateTime.Now.AddSeconds(Seconds)
            Do While DateTime.Now < until
                If mProfiler.StopRequested Then Return False
                Thread.Sleep(20)
            Loop
            Return Not mProfiler.StopRequested
        End Function

        ''' <summary>While paused the setpoint is held; False when stopped.</summary>
        Private Function HoldWhilePaused() As Boolean
            If Not mProfiler.PauseRequested Then Return Not mProfiler.StopRequested
            Dim before As ThermalProfiler.State_t = mProfiler.state
            mProfiler.SetState(ThermalProfiler.State_t.PAUSED)
            Do While mProfiler.PauseRequested
                If mProfiler.StopRequested Then Return False
                Thread.Sleep(50)
            Loop
            mProfiler.SetState(before)
            Return Not mProfiler.StopRequested
        End Function

    End Class

End Namespace
