' Declares the camera form's shared enumerations and delegate signatures: region-of-interest
' shapes, part-tracking function codes, measurement modes, and the handler shapes used for its
' notifications.
Option Explicit On
Option Strict On

Imports System.Drawing.Imaging
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.Controls.VB
Imports VelmeRel.Engine
Imports VelmeRel.DFP
Imports VelmeRel.Utility.CS
Imports VelmeRel.Utility.VB
Imports VelmeRel.Recipe
Imports VelmeRel.Algorithms

Imports Atalasoft.Imaging.WinControls
Imports Atalasoft.Imaging

Imports Velmerel.StudioControls
Imports VelmeRel.ThermalProfile.CPP
Imports VelmeRel.LensController

Partial Public Class frmCamera
   Inherits System.Windows.Forms.Form

   Public Enum RoiShapeValue
      Rectangle = 0
      Ellipse = 1
   End Enum

   Public Enum SpecializedPartTrackingFunctionValue
      DoNothing = 0
      ''' <summary>
      ''' Each value is a single bit (1 &lt;&lt; 4 = 16, 1 &lt;&lt; 5 = 32), so TrackParts and
      ''' AcquireImageModel can be combined with Or and tested with And; DoNothing (0) has no bits
      ''' set.
      ''' </summary>
      TrackParts = 1 << 4
      AcquireImageModel = 1 << 5
   End Enum

   Public Enum ModeValue
      ''' <summary>
      ''' Standard, None and Normal all equal 0, so they compare equal, and ToString on a zero value
      ''' may return any of the three names.
      ''' </summary>
      Standard = 0
      None = 0
      Normal = 0
      AccuracyCheck = 1
      ''' <summary>
      ''' AccuracyCheck and the two calibration modes are the only nonzero values, so a comparison
      ''' with zero separates them from ordinary operation.
      ''' </summary>
      CalibrateDAQFringeHeight = 2
      CalibrateFringeValue = 3
   End Enum

   Public Delegate Sub Delegate1()

   Public Delegate Sub CenterMeEventHandler(ByVal sender As Object)
   Public Delegate Sub BeginAcquisitionEventHandler(ByVal sender As Object, ByVal Type As Integer)
   Public Delegate Sub ShowCameraControlWindowEventHandler(ByVal sender As Object)
   Public Delegate Sub LaunchThermalProfilerEventHandler(ByVal sender As Object)
   Public Delegate Sub ShowMetadataSettingsWindowEventHandler(ByVal sender As Object)
   Public Delegate Sub ResetGaugeSummaryEventHandler(ByVal sender As Object)
   Public Delegate Sub RecipeAnalyzedEventHandler(ByVal sender As Object, ByVal Recipe As VelmeRel.Recipe.AnalysisRecipe)
   Public Delegate Sub MeasurementCompletedEventHandler(ByVal sender As Object)
   Public Delegate Sub IsmMeasurementsCompletedEventHandler(ByVal sender As Object)
   Public Delegate Sub UpdateMetadataSettingsWindowEventHandler(ByVal sender As Object)
   Public Delegate Sub ExportGaugeResultSummaryEventHandler(ByVal sender As Object, ByVal Filename As String)

End Class
