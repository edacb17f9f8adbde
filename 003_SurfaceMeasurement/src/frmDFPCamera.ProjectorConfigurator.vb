' Keeps a pending set of projector pattern settings for the camera trigger driver, seeded from the
' driver's global properties when the one shared instance is first created. The numeric and
' rectangle setters check their input and throw a plain Exception before assigning anything, so a
' rejected call keeps the earlier value; the enum and bitmap setters store what they are given.
' ConfigurationModified compares every held value with the driver's current global properties to
' detect pending differences. Update passes a parent control to a fuller Update overload, along
' with the label font and colors captured at construction.
Imports VelmeRel.Engine
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Controls
Imports VelmeRel.Recipe
Imports VelmeRel.Utility
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports VelmeRel.DFP
Imports Atalasoft.dotImage.Lib.Drawing
Imports System.Drawing.Drawing2D
Imports Velmerel

Partial Public Class frmDFPCamera
    Inherits System.Windows.Forms.Form

#Region "Projector Configurator Class"

    ''' <summary>
    ''' Supports configuration of Texas Instruments (TI) Digital Light Projector (DLP) Products.
    ''' </summary>
    Partial Public Class ProjectorConfigurator

        ''' <summary>
        ''' Each of these fields mirrors one driver global property of the same meaning; the
        ''' constructor copies them in and ConfigurationModified compares them back field by field.
        ''' </summary>
        Private mProjectionSize As Size
        Private mVerticalLineCount As Integer
        Private mHorizontalLineCount As Integer
        Private mLineWidth As Integer
        Private mPatternColor As DLPProjector.PatternColorEnum
        ''' <summary>
        ''' Index 0 of SetFringeSteps writes the unnumbered field and indexes 1 to 4 write the
        ''' numbered ones; the fringe period fields below follow the same mapping.
        ''' </summary>
        Private mFringeSteps As Integer
        Private mFringeSteps1 As Integer
        Private mFringeSteps2 As Integer
        Private mFringeSteps3 As Integer
        Private mFringeSteps4 As Integer
        Private mFringePeriod As Integer
        Private mFringePeriod1 As Integer
        Private mFringePeriod2 As Integer
        Private mFringePeriod3 As Integer
        Private mFringePeriod4 As Integer
        Private mFringeShape As DLPProjector.FringeShapeEnum
        Private mFringeShiftDirection As DLPProjector.FringeShiftDirectionEnum
        Private mUnwrappingMethod As DLPProjector.UnwrappingMethodEnum
        Private mCustomLiveViewBitmap As Bitmap
        Private mExposureTime As Integer
        ''' <summary>
        ''' Held in projector pixel coordinates: SetFeedbackRectangle checks it against the
        ''' projector resolution, not against the projection size.
        ''' </summary>
        Private mFeedbackRectangle As Rectangle
        ''' <summary>
        ''' Created with the instance and styled in the constructor; callers reach it through
        ''' ConfiguratingIndicator.
        ''' </summary>
        Private lblConfiguratingIndicator As New AlwaysEnabledLabel
        ''' <summary>
        ''' These three defaults are captured in the constructor and passed on by the
        ''' single-argument Update.
        ''' </summary>
        Private mDefaultFont As Font
        Private mDefaultBackColor As Color
        Private mDefaultForeColor As Color
        Private mUpdateOnlyIfModified As Boolean

        #Region " Singleton "

        ''' <summary>
        ''' Created on the first Singleton call and returned by every later call, so all callers
        ''' share one set of pending values.
        ''' </summary>
        Private Shared mSingleton As ProjectorConfigurator

        Public Shared Function Singleton() As ProjectorConfigurator

            ' The constructor reads the driver's global properties, so the driver manager must
            ' already be able to supply the camera trigger driver when this first runs.
            If mSingleton Is Nothing Then mSingleton = New ProjectorConfigurator()

            Return mSingleton
        End Function

#End Region ' Singleton

        Public ReadOnly Property ConfiguratingIndicator As AlwaysEnabledLabel
            Get
                Return lblConfiguratingIndicator
            End Get
        End Property

        Sub New()
            ' Keeps the label's font family but sets a 36 point size; the same Font object becomes
            ' the default passed on by Update.
            mDefaultFont = New Font(ConfiguratingIndicator.Font.FontFamily, 36)
            ConfiguratingIndicator.Font = mDefaultFont
            ' Read before anything changes the label's colors, so the defaults are the label's
            ' initial colors.
            mDefaultBackColor = ConfiguratingIndicator.BackColor
            mDefaultForeColor = ConfiguratingIndicator.ForeColor
            ' AutoSize lets the label grow to fit the large text; the 8 pixel bottom padding adds
            ' space under it.
            ConfiguratingIndicator.AutoSize = True
            ConfiguratingIndicator.Padding = New Padding(0, 0, 0, 8)
            ConfiguratingIndicator.Text = "Configuring Projector..."

            ' Values are copied from the driver as they stand, without the range checks the
            ' setters apply.
            mVerticalLineCount = DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.VerticalLines).val
            mHorizontalLineCount = DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.HorizontalLines).val
            mLineWidth = DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.LineWidth).val
            ' Enum.Parse turns the stored value into the enum member and throws if it names no
            ' member; the fringe shape, shift direction and unwrapping method below are read the
            ' same way.
            mPatternColor = [Enum].Parse(GetType(DLPProjector.PatternColorEnum), DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.PatternColor).val)
            mProjectionSize = New Size(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.VisibleWidth).val, _
                                       DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.VisibleHeight).val)
            mFringeSteps = DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeSteps).val
            mFringeSteps1 = DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeSteps1).val
            mFringeSteps2 = DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeSteps2).val
            mFringeSteps3 = DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeSteps3).val
            mFringeSteps4 = DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeSteps4).val
            mFringePeriod = DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringePeriod).val
            mFringePeriod1 = DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringePeriod1).val
            mFringePeriod2 = DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringePeriod2).val
            mFringePeriod3 = DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringePeriod3).val
            mFringePeriod4 = DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringePeriod4).val
            mFringeShape = [Enum].Parse(GetType(DLPProjector.FringeShapeEnum), DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeShape).val)
            mFringeShiftDirection = [Enum].Parse(GetType(DLPProjector.FringeShiftDirectionEnum), DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeShiftDirection).val)
            mUnwrappingMethod = [Enum].Parse(GetType(DLPProjector.UnwrappingMethodEnum), DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.UnwrappingMethod).val)
            ' A copy of the driver's bitmap is kept, so this instance holds its own image; when
            ' the driver has none, the field stays Nothing.
            If DriverMgr.singleton().drv_camera_trigger().custom_live_view_bitmap IsNot Nothing Then mCustomLiveViewBitmap = CType(DriverMgr.singleton().drv_camera_trigger().custom_live_view_bitmap.Clone(), Bitmap)

            mFeedbackRectangle = New Rectangle(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FeedbackRectangleX).val, _
                                               DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FeedbackRectangleY).val, _
                                               DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FeedbackRectangleWidth).val, _
                                               DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FeedbackRectangleHeight).val)
            mExposureTime = DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.ExposureTime).val
        End Sub

        ''' <summary>
        ''' Rejects an empty rectangle (X, Y, Width and Height all zero) and any rectangle not
        ''' wholly inside the projector resolution. For example, with a 1000 by 800 resolution,
        ''' (900, 0, 200, 100) fails because its right edge 1100 passes 1000.
        ''' </summary>
        Public Sub SetFeedbackRectangle(value As Rectangle)
            If value.IsEmpty Then Throw New Exception("FeedbackRectangle cannot be empty.")

            ' Rectangle.Contains(Rectangle) needs every edge of the value inside the bounds, so
            ' touching the right or bottom edge exactly is still accepted.
            If Not New Rectangle(0, 0, DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.ProjectorResolutionWidth).val,
                                 DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.ProjectorResolutionHeight).val).Contains(value) Then Throw New Exception("The specified FeedbackRectangle is not fully positioned within the projection resolution bounds.")

            mFeedbackRectangle = value
        End Sub
        ''' <summary>
        ''' Sets the number of vertical and horizontal lines of the checkered pattern background.
        ''' </summary>
        ''' <param name="VerticalLineCount">Vertical line count value.</param>
        ''' <param name="HorizontalLineCount">Horizontal line count value.</param>
        Public Sub SetLineCount(ByVal VerticalLineCount As Integer, ByVal HorizontalLineCount As Integer)
            ' Zero is allowed and skips the oddness test; any positive count must be odd, so 3
            ' passes, 4 throws and 0 passes.
            If VerticalLineCount < 0 Then Throw New Exception("VerticalLineCount cannot be less than zero.")
            If HorizontalLineCount < 0 Then Throw New Exception("HorizontalLineCount cannot be less than zero.")
            If (VerticalLineCount > 0) AndAlso (VerticalLineCount Mod 2 = 0) Then Throw New Exception("VerticalLineCount must be odd.")
            If (HorizontalLineCount > 0) AndAlso (HorizontalLineCount Mod 2 = 0) Then Throw New Exception("HorizontalLineCount must be odd.")

            ' Both counts are assigned only after all four checks pass, so a bad horizontal count
            ' leaves the vertical count unchanged too.
            mVerticalLineCount = VerticalLineCount
            mHorizontalLineCount = HorizontalLineCount
        End Sub
        ''' <summary>
        ''' Sets line width.
        ''' </summary>
        ''' <param name="value">Line width value.</param>
        Public Sub SetLineWidth(ByVal value As Integer)
            ' The minimum width is one pixel; zero and negative values throw.
            If value < 1 Then Throw New Exception("LineWidth cannbe less than 1.")

            mLineWidth = value
        End Sub
        ''' <summary>
        ''' Sets pattern color.
        ''' </summary>
        ''' <param name="PatternColor">Pattern color value.</param>
        Public Sub SetPatternColor(ByVal PatternColor As DLPProjector.PatternColorEnum)
            mPatternColor = PatternColor
        End Sub
        ''' <summary>
        ''' Sets the X and Y dimensions in pixels of the projection extents.
        ''' </summary>
        ''' <param name="value">Projection size value (Width returns the X pixel dimension and Height returns the Y pixel dimension).</param>
        Public Sub SetProjectionSize(ByVal value As Size)
            ' Each axis may range from 0 up to and including the matching projector resolution
            ' value, which is read fresh from the driver on every call.
            If value.Width < 0 Then Throw New Exception("ProjectionSize.Width cannot be less than 0.")
            If value.Height < 0 Then Throw New Exception("ProjectionSize.Height cannot be less than 0.")

            Dim ProjectorResolution As Size = New Size(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.ProjectorResolutionWidth).val, _
                                                       DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.ProjectorResolutionHeight).val)
            If value.Width > ProjectorResolution.Width Then Throw New Exception("ProjectionSize.Width cannot exceed " & ProjectorResolution.Width)
            If value.Height > ProjectorResolution.Height Then Throw New Exception("ProjectionSize.Height cannot exceed " & ProjectorResolution.Height)

            mProjectionSize = value
        End Sub
        ''' <summary>
        ''' Sets indexed FringeSteps value.
        ''' </summary>
        ''' <param name="Index">Index (0...4).</param>
        ''' <param name="value">FringeSteps value (allowable range = 0...100).</param>
        Public Sub SetFringeSteps(ByVal Index As Integer, ByVal value As Integer)
            ' The index is checked before the value, so a call that is wrong in both reports the
            ' index error.
            If Index < 0 Or Index > 4 Then
                Throw New Exception("Invalid SetFringeSteps index: allowable range is 0 to 4")
            End If
            If value < 0 Or value > 100 Then
                Throw New Exception("Invalid SetFringeSteps value: allowable range is 0 to 100")
            End If

            ' The index check above guarantees that one of these cases always matches.
            Select Case Index
                Case 0 : mFringeSteps = value
                Case 1 : mFringeSteps1 = value
                Case 2 : mFringeSteps2 = value
                Case 3 : mFringeSteps3 = value
                Case 4 : mFringeSteps4 = value
            End Select
        End Sub
        ''' <summary>
        ''' Sets indexed FringePeriod value.
        ''' </summary>
        ''' <param name="Index">Index (0...4).</param>
        ''' <param name="value">FringePeriod value (0...10000). When Index = 0, FringePeriod value (1...100).</param>
        Public Sub SetFringePeriod(ByVal Index As Integer, ByVal value As Integer)
            ' The allowed range depends on the index: 1 to 100 for index 0, 0 to 1000 for indexes
            ' 1 and 2, and 0 to 10000 for indexes 3 and 4.
            If Index < 0 Or Index > 4 Then Throw New Exception("Invalid SetFringePeriod index : allowable range is 0 to 4")
            Select Case Index
                Case 0
                    If value < 1 Or value > 100 Then Throw New Exception("Invalid SetFringePeriod value: allowable range is 1 to 100")
                    mFringePeriod = value
                Case 1
                    If value < 0 Or value > 1000 Then Throw New Exception("Invalid SetFringePeriod value: allowable range is 0 to 1000")
                    mFringePeriod1 = value
                Case 2
                    If value < 0 Or value > 1000 Then Throw New Exception("Invalid SetFringePeriod value: allowable range is 0 to 1000")
                    mFringePeriod2 = value
                Case 3
                    If value < 0 Or value > 10000 Then Throw New Exception("Invalid SetFringePeriod value: allowable range is 0 to 10000")
                    mFringePeriod3 = value
                Case 4
                    If value < 0 Or value > 10000 Then Throw New Exception("Invalid SetFringePeriod value: allowable range is 0 to 10000")
                    mFringePeriod4 = value
            End Select
        End Sub
        ''' <summary>
        ''' Sets the fringe shape.
        ''' </summary>
        ''' <param name="value">Fringe shape.</param>
        Public Sub SetFringeShape(ByVal value As DLPProjector.FringeShapeEnum)
            mFringeShape = value
        End Sub
        ''' <summary>
        ''' Sets the technique for removing inherent 2 PI ambiguity on phase data.
        ''' </summary>
        ''' <param name="value">Unwrapping method.</param>
        Public Sub SetUnwrappingMethod(ByVal value As DLPProjector.UnwrappingMethodEnum)
            mUnwrappingMethod = value
        End Sub
        ''' <summary>
        ''' Sets the exposure time.
        ''' </summary>
        ''' <param name="value">Exposure time value.</param>
        Public Sub SetExposureTime(ByVal value As Utility.Single_w_time)
            ' The value is converted to microseconds both for the check and for storage; 4999
            ' microseconds throws, and 5000 is the smallest value accepted.
            If value.val_as(units.time.microsecond) < 5000 Then Throw New Exception("SetExposureTime value cannot be less than 5000 usec.")
            ' CInt rounds to the nearest whole microsecond, for example 5000.6 becomes 5001, and
            ' throws OverflowException if the value is too large for an Integer.
            mExposureTime = CInt(value.val_as(units.time.microsecond))
        End Sub
        ''' <summary>
        ''' Sets the fringe shift direction.
        ''' </summary>
        Public Sub SetFringeShiftDirection(ByVal value As DLPProjector.FringeShiftDirectionEnum)
            mFringeShiftDirection = value
        End Sub
        ''' <summary>
        ''' Stores the given reference as is, without the copy the constructor makes; passing
        ''' Nothing clears the custom image.
        ''' </summary>
        Public Sub SetCustomLiveViewBitmap(value As Bitmap)
            mCustomLiveViewBitmap = value
        End Sub
        ''' <summary>
        ''' Returns True at the first held value that differs from the driver's current global
        ''' property, so the fields after that are not read. Enum properties are parsed again before
        ''' comparing, and the size and rectangle are rebuilt from their parts, so two differently
        ''' typed driver values for the same setting compare as equal.
        ''' </summary>
        Private Function ConfigurationModified() As Boolean

            If CInt(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.VerticalLines).val) <> mVerticalLineCount Then Return True
            If CInt(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.HorizontalLines).val) <> mHorizontalLineCount Then Return True
            If CInt(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.LineWidth).val) <> mLineWidth Then Return True
            If CType([Enum].Parse(GetType(DLPProjector.PatternColorEnum), DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.PatternColor).val), DLPProjector.PatternColorEnum) <> mPatternColor Then Return True
            ' Size inequality is true when either width or height differs.
            If New Size(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.VisibleWidth).val, _
                        DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.VisibleHeight).val) <> mProjectionSize Then Return True
            If CType([Enum].Parse(GetType(DLPProjector.FringeShiftDirectionEnum), DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeShiftDirection).val), DLPProjector.FringeShiftDirectionEnum) <> mFringeShiftDirection Then Return True
            If CInt(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeSteps).val) <> mFringeSteps Then Return True
            If CInt(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeSteps1).val) <> mFringeSteps1 Then Return True
            If CInt(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeSteps2).val) <> mFringeSteps2 Then Return True
            If CInt(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeSteps3).val) <> mFringeSteps3 Then Return True
            If CInt(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeSteps4).val) <> mFringeSteps4 Then Return True
            If CInt(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringePeriod).val) <> mFringePeriod Then Return True
            If CInt(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringePeriod1).val) <> mFringePeriod1 Then Return True
            If CInt(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringePeriod2).val) <> mFringePeriod2 Then Return True
            If CInt(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringePeriod3).val) <> mFringePeriod3 Then Return True
            If CInt(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringePeriod4).val) <> mFringePeriod4 Then Return True
            If CType([Enum].Parse(GetType(DLPProjector.FringeShapeEnum), DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FringeShape).val), DLPProjector.FringeShapeEnum) <> mFringeShape Then Return True
            If CType([Enum].Parse(GetType(DLPProjector.UnwrappingMethodEnum), DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.UnwrappingMethod).val), DLPProjector.UnwrappingMethodEnum) <> mUnwrappingMethod Then Return True
            If CInt(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.ExposureTime).val) <> mExposureTime Then Return True
            ' All four parts of the rectangle take part; moving or resizing it by one pixel counts
            ' as a change.
            If New Rectangle(DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FeedbackRectangleX).val, _
                             DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FeedbackRectangleY).val, _
                             DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FeedbackRectangleWidth).val,
                             DriverMgr.singleton().drv_camera_trigger().global_properties(ICameraTriggerDriver.PropertyName.FeedbackRectangleHeight).val) <> mFeedbackRectangle Then Return True
            ' A custom image on only one side counts as a change; when both sides have one, the
            ' result is the negation of Bitmap.Equals; when neither has one, nothing has changed.
            If (mCustomLiveViewBitmap Is Nothing And DriverMgr.singleton().drv_camera_trigger().custom_live_view_bitmap IsNot Nothing) Then
                Return True
            ElseIf (mCustomLiveViewBitmap IsNot Nothing And DriverMgr.singleton().drv_camera_trigger().custom_live_view_bitmap Is Nothing) Then
                Return True
            ElseIf (mCustomLiveViewBitmap IsNot Nothing And DriverMgr.singleton().drv_camera_trigger().custom_live_view_bitmap IsNot Nothing) Then
                Return Not mCustomLiveViewBitmap.Equals(DriverMgr.singleton().drv_camera_trigger().custom_live_view_bitmap)
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Passes on the parent control with the font and colors captured in the constructor, so
        ''' callers that want the default indicator look need not supply them.
        ''' </summary>
        Public Sub Update(ParentControl As Control)
            Me.Update(ParentControl, mDefaultFont, mDefaultForeColor, mDefaultBackColor)
        End Sub

    End Class
#End Region ' Projector Configurator Class

End Class
