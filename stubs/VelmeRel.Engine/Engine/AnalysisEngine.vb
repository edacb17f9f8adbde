' Stand-in for the maker's analysis engine (VelmeRel.Engine.AnalysisEngine, not served by any
' registry): it starts the station named in Engine.xml (see StationSettings), hands out its simulated
' drivers through DriverMgr, and runs measurements and fringe-height calibrations in process on
' the frames of the simulated camera, raising the EventMgr events with the real results.
Imports System.Threading
Imports VelmeRel.Utility

Namespace VelmeRel.Engine

    Public Class AnalysisEngine

        ' The station types. The program's files name the same station in several generations of
        ' spellings; a name that clearly means one of the stations the stand-in starts has that
        ' station's value, every other name its own value. The names of a station are ordered so that
        ' (under Mono) ToString gives Thermoire, EQUIPMENT_DFP and DIC, which the files' tests for
        ' "thermoire", "dfp" and "dic" expect, and EQUIPMENT_TTSM_JS. The numbers 5, 6, 9, 10 (oven platforms
        ' that act on thermocouple warnings), 18, 19 and 26 to 29 (DFP models) are the values the
        ' files test by number.
        Public Enum Equipment_t
            ' Camera station (shadow moiré / thermoire; Case Else of frmMain_GotFocus). Thermoire and
            ' EQUIPMENT_BASE are its two generations of names, SHADOW_MOIRE (= Shadow_Moire) and
            ' ShadowMoire the shadow-moiré spellings.
            EQUIPMENT_BASE = 5
            SHADOW_MOIRE = 5
            ShadowMoire = 5
            Thermoire = 5
            ' Oven platforms of the camera station (BasePlatform).
            TherMoire_AXP2 = 6
            TherMoire_AXP3 = 9
            TherMoire_AXP3_500C = 10
            ' DFP station (frmDFPCamera): EQUIPMENT_DFP, with DFP (= Dfp) of the older files.
            EQUIPMENT_DFP = 18
            DFP = 18
            ' The other DFP models of frmMain, in the numbered slots DfpCalibration tests.
            EQUIPMENT_DFP_3100 = 19
            EQUIPMENT_DFP_3200 = 26
            EQUIPMENT_DFP_3300 = 27
            EQUIPMENT_ANGLED_DFP = 28
            EQUIPMENT_DUAL_DFP = 29
            ' DIC station (frmDICcameras): EQUIPMENT_CHEETAH_1000, with the DIC (= Dic) names that the camera
            ' control, user configuration and lens code use for the same multi-camera DIC module.
            EQUIPMENT_CHEETAH_1000 = 40
            DicFrontBack = 40
            DicLeftRight = 40
            TriMeasureDIC = 40
            DIC3_Recipe = 40
            DIC_LR_FB_Recipe = 40
            DIC = 40
            ' ISM station: EQUIPMENT_IN_SITU_HIGH_TEMP_STRESS_MEASUREMENT, with ISM, the stress /
            ' stiffness names and ISM_TTSM (its machine-control panel) of the other files.
            EQUIPMENT_IN_SITU_HIGH_TEMP_STRESS_MEASUREMENT = 41
            ISM = 41
            ISM_TTSM = 41
            iSTRESS_STIFFNESS = 41
            ThinFilmStressWithIsm = 41
            STSM_STANDARD = 41
            ' TTSM-JS station: EQUIPMENT_TTSM_JS, with IBruteMk3 (its TTSM machine-control panel) and
            ' TTSM_induction_heater (its button polling).
            IBruteMk3 = 42
            EQUIPMENT_TTSM_JS = 42
            TTSM_induction_heater = 42
            ' Every other type the files name.
            NONE = 0
            EQUIPMENT_CHEETAH_500 = 100
            EQUIPMENT_DUAL_DFP_3100
            EQUIPMENT_DUAL_DFP_3200
            EQUIPMENT_DUAL_DFP_3300
            AdvancedShadowMoire
            AGEMA
            AkromerixDF3
            AkromerixLX_10
            AkroTemp1
            AkroTemp2
            AkroTemp3
            ALPHA_STATION
            Animated_XY
            Animated_Z
            ATHERMAL8
            AX2
            BLR2
            BruteMK1
            CH_Recipe
            CLTE_CHA600
            Craig
            C_300_ThermChmbr
            C_300_ThermChmbr_LTC
            C_400
            Daffy
            dell_precision_uls_xl_uax
            dell_ultra_sys_xl
            dell_ultra_sys_xl_dfp
            dell_ultra_sys_xl_lite
            dell_ultra_sys_xl_uax
            DFP2
            dfp3
            dfp4
            DfpFrontBack
            DFP_3_0
            DFP_AND_RESONANCE
            DFP_RESONANCE
            DFP_SM_150
            DFP_SM_150_DYNAMIC
            DFP_SM_150_FLOW
            DFP_ss
            DFS
            DIC1_Recipe
            DIC2_Recipe
            Dicing_Recipe
            DicQuadrant
            DICSC
            DicStereo
            DicTopBottom
            DIC_320_560
            DIC_520_560
            DIC_LR_FB_CH_Recipe
            DIC_MULTI_120
            DIC_RS232_NOSTAGES
            DIC_RS232_STAGES
            FLIR
            FormetDfp
            FormetDfpMobile25cmDark
            FormetDfpMobile25cmLight
            FormetDfpMobile25cmRTA
            FormetDfpMobile50cmDark
            FormetDfpMobile50cmLight
            FormetDfpMobile50cmRTA
            FormetDicLR
            FormetDicTB
            FPS300
            Gamma
            GammaVideo
            GEN8
            GEN8J
            GEN8J_THERMAL
            GEN8_THERMAL
            HP
            IMAGER_AZ_2
            InStudioDfp
            IR_CP
            IR_HT
            ITS
            Leia
            LM_45_50cm_80MHz_Recipe
            LM_Recipe
            LSS
            LT450
            LT9
            LTS
            M300
            M320
            Merlin
            MiniDFP
            MTM
            PAX1000TSM
            PAX1000TSMJ
            PAX1000TSMJ_THERMAL
            PAX1000TSM_THERMAL
            PLUS
            PS_2000HT_THERMAL
            PS_2000_THERMAL
            PS_600_THERMAL
            PT2
            QC1700
            ShadowMoire_ADV
            SHADOW_MOIRE_AND_RESONANCE
            SHADOW_RESONANCE
            Simulation
            simulation_mode
            SingleAxisMotionStageMisumi
            SMART3D
            SMART4_5
            SMOT
            SMT_Camber_Recipe
            SMT_Recipe
            Solder_Inspection_Recipe
            SPRO31
            SPRO41
            SPRO42
            THERMAL_DFP
            THERMoire1
            THERMoire2
            THERMoire3
            Thermoire_Abbe
            Thermoire_Abbe_DFP
            Thermoire_Abbe_Dual
            Thermoire_Abbe_Inline
            Thermoire_Abbe_ISM
            Thermoire_Abbe_Lidless
            Thermoire_Abbe_SCD
            Thermoire_Mk2
            Thermoire_Mk2_Lidless
            Thermoire_Mk3
            Thermoire_Mk3_Lidless
            Thermoire_XY
            Tomcat
            TP_AXP2
            TP_AXP2M
            TP_CKT_1L
            TriMeasureCurvatureStage
            TriMeasureMultiCurvatureStage
            TriMeasureMultiDIC
            UIDI
            ultra_surface_uax
            UNIVERSAL
            UQT001
            UQT004
            Vader
            Yoda
            _5950A
            _5950B
            _6200
            _6200A
        End Enum

        ' Engine states. IDLE / Ready (older spelling) is the engine at rest; RUNNING / acq_start
        ' (older spelling) an acquisition in progress; DAQ_ACTIVE / DAQ_MOVING a data acquisition
        ' series (fringe-height calibration) grabbing or moving the grating.
        Public Enum State_t
            IDLE = 0
            Ready = 0
            RUNNING = 1
            acq_start = 1
            DAQ_ACTIVE = 2
            DAQ_MOVING = 3
            INIT = 4
            SHUTDOWN = 5
        End Enum

        ' The heat sources a thermal station can use.
        Public Enum ThermalSource_t
            NONE = 0
            Radiant
            Convective
            eTADS
            eDS
            SampleOnlyOvenOnline
            Ceramic_Heaters
            Xray
        End Enum

        Private Shared mSingleton As AnalysisEngine
        Private Shared ReadOnly mCreateLock As New Object
        Private ReadOnly mStateLock As New Object

        Private ReadOnly mSettings As StationSettings
        Private mState As State_t = State_t.INIT
        Private mThermalSource As ThermalSource_t
        Private mShutdownInitiated As Boolean
        Private mShutdownComplete As Boolean
        Private mWorker As Thread
        Private mFHCalCancel As Boolean

        Public Shared Function singleton() As AnalysisEngine
            Dim created As AnalysisEngine = mSingleton
            If created IsNot Nothing Then Return created
            SyncLock mCreateLock
                If mSingleton Is Nothing Then
                    mSingleton = New AnalysisEngine(StationSettings.Load())
                    mSingleton.Start()
                End If
                Return mSingleton
            End SyncLock
        End Function

        Private Sub New(Settings As StationSettings)
            mSettings = Settings
            mThermalSource = Settings.ThermalSource
        End Sub

        Private Sub Start()
            VelmeRel.Algorithms.LogFile.info("AnalysisEngine", "Simulated " & mSettings.Equipment.ToString() & " S/N " & mSettings.SerialNumber & " from " & mSettings.SourceDescription)
            SimulatedDevice.AttachAll(mSettings)
            SimulatedPlcPrograms.LoadAll(mSettings)
            DriverMgr.singleton.Start(mSettings)
            SimulatedPylonCameras.RegisterAll(mSettings)
            SetState(State_t.IDLE)
        End Sub

        ''' <summary>The station's settings (Engine.xml).</summary>
        Public ReadOnly Property Settings As StationSettings
            Get
                Return mSettings
            End Get
        End Property

        Public ReadOnly Property Equipment As Equipment_t
            Get
                Return mSettings.Equipment
            End Get
        End Property

        Public ReadOnly Property BasePlatform As Equipment_t
            Get
                Return mSettings.BasePlatform
            End Get
        End Property

        Public ReadOnly Property EquipmentSerialNo As Integer
            Get
                Return mSettings.SerialNumber
            End Get
        End Property

        Public ReadOnly Property state As State_t
            Get
                Return mState
            End Get
        End Property

        ''' <summary>True while an emergency stop is active (set through EStop in the simulation).</summary>
        Public ReadOnly Property estop As Boolean
            Get
                Return DriverMgr.singleton.EStopActive
            End Get
        End Property

        Public ReadOnly Property ThermalSource As ThermalSource_t
            Get
                Return mThermalSource
            End Get
        End Property

        Public ReadOnly Property ShutdownInitiated As Boolean
            Get
                Return mShutdownInitiated
            End Get
        End Property

        Public ReadOnly Property ShutdownComplete As Boolean
            Get
                Return mShutdownComplete
            End Get
        End Property

        Public Function supportsThermalProfiling() As Boolean
            Return DriverMgr.singleton.drv_temperature_controller() IsNot Nothing
        End Function

        Public Sub InitThermalSource(Source As ThermalSource_t)
            mThermalSource = Source
            Dim oven As Drivers.ITemperatureController = DriverMgr.singleton.drv_temperature_controller()
            If oven IsNot Nothing Then VelmeRel.Algorithms.LogFile.info("AnalysisEngine", "Thermal source " & Source.ToString() & " initialized on " & oven.name)
        End Sub

        Public Sub ShutdownThermalSource()
            Dim oven As Drivers.ITemperatureController = DriverMgr.singleton.drv_temperature_controller()
            If oven IsNot Nothing Then oven.setpoint = oven.temperatures().DefaultIfEmpty(25.0F).Min()
            mThermalSource = ThermalSource_t.NONE
        End Sub

        ''' <summary>Starts a measurement of the current recipe (RecipeProcessor) on a worker thread.</summary>
        Public Sub cmdAcquire()
            If mShutdownInitiated Then Throw New InvalidOperationException("The analysis engine has been shut down.")
            If estop Then Throw New InvalidOperationException("The emergency stop is active.")
            StartWork("Acquire", Sub() RecipeProcessor.singleton.RunAcquisition(-1))
        End Sub

        ''' <summary>An acquisition of a thermal profile step (ThermalProfiler), run on the caller's thread.</summary>
        Friend Sub AcquireForProfile(ProfileAcqIndex As Integer, Optional Manual As Boolean = False)
            If Not TryEnter(State_t.RUNNING) Then Return
            Try
                RecipeProcessor.singleton.RunAcquisition(ProfileAcqIndex, Manual)
            Catch ex As Exception
                EventMgr.singleton.RaiseFAILURE(New EventFailure(ex.Message))
            Finally
                SetState(State_t.IDLE)
            End Try
        End Sub

        ''' <summary>
        ''' Fringe-height calibration: moves the grating through Count heights around the theoretical
        ''' fringe height and grabs at each, reporting the brightness standard deviation of Area; the
        ''' height of the largest deviation (fitted by a parabola) is the fringe height.
        ''' </summary>
        Public Sub cmdFHCal(TheoreticalFringeHeight As Single_w_length, Count As Integer, Index As Integer, Area As Rectangle, Shape As Shape)
            mFHCalCancel = False
            StartWork("FHCal", Sub() FringeHeightCalibration.Run(TheoreticalFringeHeight, Count, Index, Area, Function() mFHCalCancel))
        End Sub

        Public Sub cmdCancelFHCal()
            mFHCalCancel = True
        End Sub

        Public Sub shutdown()
            If mShutdownInitiated Then Return
            mShutdownInitiated = True
            mFHCalCancel = True
            Dim worker As Thread = mWorker
            If worker IsNot Nothing AndAlso worker IsNot Thread.CurrentThread Then worker.Join(5000)
            ThermalProfiler.singleton.Shutdown()
            DriverMgr.singleton.Shutdown()
            SetState(State_t.SHUTDOWN)
            mShutdownComplete = True
            VelmeRel.Algorithms.LogFile.info("AnalysisEngine", "Shut down.")
        End Sub

        ''' <summary>Moves from IDLE to Busy (and raises the change); False when the engine is not idle.</summary>
        Private Function TryEnter(Busy As State_t) As Boolean
            SyncLock mStateLock
                If mState <> State_t.IDLE Then Return False
                mState = Busy
            End SyncLock
            EventMgr.singleton.RaiseENGINE_STATE_CHANGED(New EventEngineStateChanged(Busy))
            Return True
        End Function

        ''' <summary>Runs Work on the engine's worker thread; a command that comes while the engine is busy is dropped.</summary>
        Private Sub StartWork(Name As String, Work As Action)
            If Not TryEnter(If(Name = "FHCal", State_t.DAQ_ACTIVE, State_t.RUNNING)) Then
                VelmeRel.Algorithms.LogFile.info("AnalysisEngine", Name & " ignored: the engine is busy (" & mState.ToString() & ").")
                Return
            End If
            mWorker = New Thread(
                Sub()
                    Try
                        Work()
                    Catch ex As Exception
                        VelmeRel.Algorithms.LogFile.error("AnalysisEngine", Name & " failed: " & ex.ToString())
                        EventMgr.singleton.RaiseFAILURE(New EventFailure(ex.Message))
                    Finally
                        SetState(State_t.IDLE)
                    End Try
                End Sub)
            mWorker.IsBackground = True
            mWorker.Name = "Engine " & Name
            mWorker.Start()
        End Sub

        Friend Sub SetState(Value As State_t)
            SyncLock mStateLock
                If mState = Value Then Return
                mState = Value
            End SyncLock
            EventMgr.singleton.RaiseENGINE_STATE_CHANGED(New EventEngineStateChanged(Value))
        End Sub

    End Class

End Namespace
