' Stand-in for the configuration manager of the maker's analysis engine (VelmeRel.Engine.ConfigMgr,
' not served by any registry): the measurement settings the engine works with (lateral resolution,
' phase step settle time, camera exposures), the current grating, the XY calibration and the
' acquisition information written into each measurement's metadata.
Imports VelmeRel.Algorithms
Imports VelmeRel.Utility

Namespace VelmeRel.Engine

    Public Class ConfigMgr

        Public Enum PropertyName
            XRES
            YRES
            RES_UNIT
            PHASE_STEP_SETTLE_TIME
            CAMERA_EXPOSURES
        End Enum

        Private Shared ReadOnly mSingleton As New ConfigMgr

        Private ReadOnly mProperties As New Drivers.DriverProperties("ConfigMgr")
        Private ReadOnly mAcquisitionInfo As New Drivers.DriverProperties("AcquisitionInfo")

        Public Shared Function singleton() As ConfigMgr
            Return mSingleton
        End Function

        Private Sub New()
            ' Lateral resolution of a camera pixel (XRES x YRES in RES_UNIT), settle time per phase
            ' step (ms) and the number of frames averaged per phase step.
            mProperties.define(PropertyName.XRES.ToString(), 0.05F)
            mProperties.define(PropertyName.YRES.ToString(), 0.05F)
            mProperties.define(PropertyName.RES_UNIT.ToString(), "millimeter")
            mProperties.define(PropertyName.PHASE_STEP_SETTLE_TIME.ToString(), 0)
            mProperties.define(PropertyName.CAMERA_EXPOSURES.ToString(), 1)
            mAcquisitionInfo.define("ExposureTime", "")
        End Sub

        Public ReadOnly Property global_properties As Drivers.DriverProperties
            Get
                Return mProperties
            End Get
        End Property

        ''' <summary>Values written into the metadata of every measurement (ExposureTime ...).</summary>
        Public ReadOnly Property acquisition_info As Drivers.DriverProperties
            Get
                Return mAcquisitionInfo
            End Get
        End Property

        ''' <summary>The grating in use: its fringe value scales phase to height.</summary>
        Public Property Grating As Grating

        ''' <summary>The camera's XY (lens distortion) calibration, or Nothing.</summary>
        Public Property XYCalibration As XYCalibration

        ''' <summary>The lateral resolution in millimetres per pixel (XRES, YRES).</summary>
        Public Function LateralResolutionMillimeters() As SizeF
            Dim unit As units.length = units.length.create(CStr(mProperties(PropertyName.RES_UNIT).val_obj))
            Dim x As New Single_w_length(CSng(mProperties(PropertyName.XRES).val_obj), unit)
            Dim y As New Single_w_length(CSng(mProperties(PropertyName.YRES).val_obj), unit)
            Return New SizeF(x.val_as(units.length.millimeter), y.val_as(units.length.millimeter))
        End Function

    End Class

End Namespace
