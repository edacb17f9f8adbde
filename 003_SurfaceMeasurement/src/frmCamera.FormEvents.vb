' Handles the camera window's user-interface events. The orientation status label is parsed to
' seed the orientation dialog, and the dialog's result is pushed into recipe regions. Gratings are
' chosen, edited or created on first run; each time myGrating is rebuilt, it is passed to
' ConfigMgr and UserConfiguration and then shown with UpdateGratingStatusInfo. Calibration plane
' annotations are placed as fixed fractions of a rectangle, and window messages and closing are
' adjusted. RegisterPartTrackingEvents creates the part-tracking menus, layer and status label, so
' it must run before the part-tracking handlers below, which use tsmiSetModel and
' tsmiPartTracking.
Imports VelmeRel.Algorithms
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.Controls
Imports VelmeRel.Engine
Imports VelmeRel.Processing
Imports VelmeRel.Recipe
Imports VelmeRel.Utility
Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Annotate.Layers
Imports VelmeRel.dotAnnotateExtensions
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.ImageProcessing
Imports VelmeRel.PartTracking
Imports Velmerel.StudioControls

Partial Public Class frmCamera
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region


#Region " Member Variables "

#End Region


    Private Sub tsslOrientation_Click(sender As Object, e As EventArgs)

        ' Parses the label text in the format written at the end of this method. For "Orientation
        ' - Pin 1 Loc: A,  Measured Side: B,  Interface Loc: C", the text after the first "-" is
        ' split on commas, and each piece is split on ":" to take its value. Enum.Parse throws if
        ' a value does not name a member.
        Dim mods = tsslOrientation.Text.Split("-")(1).Trim
        Dim splt = mods.Split(",")(0).Trim
        splt = splt.Split(":")(1).Trim
        ' The Pin 1 value was written through FromCamelCase, so ToCamelCase is applied before
        ' parsing. The other two values were written with plain ToString and are parsed as they
        ' are.
        myOrientationDialog.Orientation.Pin1Location = [Enum].Parse(GetType(XYOrientation.Pin1Location_t), splt.ToCamelCase)
        splt = mods.Split(",")(1).Trim
        splt = splt.Split(":")(1).Trim
        myOrientationDialog.Orientation.MeasuredSide = [Enum].Parse(GetType(XYOrientation.MeasuredSide_t), splt)
        splt = mods.Split(",")(2).Trim
        splt = splt.Split(":")(1).Trim
        myOrientationDialog.Orientation.InterfaceLocation = [Enum].Parse(GetType(XYOrientation.InterfaceLocation_t), splt)

        If myOrientationDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Only the region held in the orientation label's Tag is changed, together with
            ' the copy of it in each ProfileAcq, matched by full name.
            If Not myOrientationDialog.Orientation.AllRegions Then
                ' The Tag holds the region whose orientation the label shows. It must be an
                ' AnalysisRecipeBase, or the cast throws.
                Dim selected_recipe = CType(tsslOrientation.Tag, AnalysisRecipeBase)

                selected_recipe.MeasuredSide = myOrientationDialog.Orientation.MeasuredSide
                selected_recipe.Pin1Location = myOrientationDialog.Orientation.Pin1Location
                selected_recipe.InterfaceLocation = myOrientationDialog.Orientation.InterfaceLocation

                If mRecipeTool.Recipe.ProfileAcq.Count > 0 Then
                    ' The type checks are exact (GetType Is), so a subclass of Group or ROI
                    ' matches neither branch, and its ProfileAcq copies are left unchanged.
                    If selected_recipe.GetType Is GetType(Group) Then
                        For Each profileacq In mRecipeTool.Recipe.ProfileAcq
                            ' The copy in each ProfileAcq is found by the region's full name
                            ' within the recipe.
                            Dim matched_group = profileacq.GroupFromFullNameWithinRecipe(selected_recipe.FullNameWithinRecipe)
                            matched_group.MeasuredSide = myOrientationDialog.Orientation.MeasuredSide
                            matched_group.Pin1Location = myOrientationDialog.Orientation.Pin1Location
                            matched_group.InterfaceLocation = myOrientationDialog.Orientation.InterfaceLocation
                        Next
                    ElseIf selected_recipe.GetType Is GetType(ROI) Then
                        For Each profileacq In mRecipeTool.Recipe.ProfileAcq
                            Dim matched_roi = profileacq.RoiFromFullNameWithinRecipe(selected_recipe.FullNameWithinRecipe)
                            matched_roi.MeasuredSide = myOrientationDialog.Orientation.MeasuredSide
                            matched_roi.Pin1Location = myOrientationDialog.Orientation.Pin1Location
                            matched_roi.InterfaceLocation = myOrientationDialog.Orientation.InterfaceLocation
                        Next
                    End If
                End If
            Else

                ' Gathers only the direct ROI and Group children of OnDemand and of every
                ' ProfileAcq, again by exact type, so that all of them receive the same three
                ' settings.
                Dim orientations_to_update = mRecipeTool.Recipe.OnDemand.Children.Where(
                   Function(x) x.GetType Is GetType(ROI) Or x.GetType Is GetType(Group)
                  ).ToList

                For Each profileacq In mRecipeTool.Recipe.ProfileAcq
                    orientations_to_update.AddRange(profileacq.Children.Where(
                     Function(x) x.GetType Is GetType(ROI) Or x.GetType Is GetType(Group)).ToList)
                Next

                For Each orientation In orientations_to_update
                    orientation.MeasuredSide = myOrientationDialog.Orientation.MeasuredSide
                    orientation.Pin1Location = myOrientationDialog.Orientation.Pin1Location
                    orientation.InterfaceLocation = myOrientationDialog.Orientation.InterfaceLocation
                Next
            End If

            ' Rewrites the label in the exact format parsed above, so the next click can read it
            ' back. Pin 1 goes through FromCamelCase to match the ToCamelCase used when parsing.
            tsslOrientation.Text = "Orientation - Pin 1 Loc: " & myOrientationDialog.Orientation.Pin1Location.ToString.FromCamelCase & ",  Measured Side: " & myOrientationDialog.Orientation.MeasuredSide.ToString() & ",  Interface Loc: " & myOrientationDialog.Orientation.InterfaceLocation.ToString


            ' Marks the recipe as changed.
            mRecipeTool.SetDirty()

        End If

    End Sub

    Private Sub tssbGrating_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tssbGrating.Click

        Dim myfrmGrating As frmGrating

        ' The chooser works only in Normal mode. A click on the drop-down arrow part of the split
        ' button is ignored here.
        If mMode <> ModeValue.Normal Then Exit Sub
        If tssbGrating.DropDownButtonPressed Then Exit Sub

        Dim DefinedBy As Grating.GratingDefinition
        DefinedBy = Grating.GratingDefinition.FringeHeight

        Dim gratings As List(Of Grating)


        gratings = GratingCollection.Singleton.FindAllDefinedBy(DefinedBy)

        ' Only gratings defined by fringe height are counted, and the dialog opens only when there
        ' are at least two to choose from. With zero or one, the click does nothing.
        If gratings.Count >= 2 Then

            myfrmGrating = New frmGrating
            myfrmGrating.Gratings = GratingCollection.Singleton
            myfrmGrating.SelectedGrating = myGrating
            myfrmGrating.DefineBy = DefinedBy

            If myfrmGrating.ShowDialog = System.Windows.Forms.DialogResult.OK Then

                ' Picking the grating already in use leaves the configuration and the saved
                ' settings untouched.
                If myGrating.SerialNumber = myfrmGrating.SelectedGrating.SerialNumber Then Exit Sub

                ' A new Grating is built from the selection. It becomes the shared current grating
                ' for ConfigMgr and UserConfiguration, in the same order used by
                ' SetCurrentGrating.
                myGrating = New Grating(myfrmGrating.SelectedGrating)
                ConfigMgr.singleton.Grating = myGrating
                UserConfiguration.Singleton.CurrentGrating = myGrating

                UpdateGratingStatusInfo()

                ' Stores the serial number and saves it, so the selection is kept in the user
                ' settings.
                UserConfiguration.Singleton.Grating = myGrating.SerialNumber
                UserConfiguration.Singleton.Save()

            End If
        End If
    End Sub

#Region " Camera Form "

#Region " Form Private Methods "

    ''' <summary>
    ''' Places two equal bands inside Rectangle. Each is 80% of its width, inset 10% from the left,
    ''' and 30% of its height; the upper band starts 10% down and the lower one 60% down. For
    ''' example, (0,0,100,200) gives an upper band of (10,20,80,60) and a lower band of
    ''' (10,120,80,60).
    ''' </summary>
    Private Sub PositionAccuracyCheckPlanes(ByVal Rectangle As RectangleF)

        Dim rect1 As New RectangleF(0, 0, 0, 0)
        rect1.X = 0.1 * Rectangle.Size.Width + Rectangle.Location.X
        rect1.Y = 0.1 * Rectangle.Size.Height + Rectangle.Location.Y
        rect1.Width = 0.8 * Rectangle.Size.Width
        rect1.Height = 0.3 * Rectangle.Size.Height

        ' RectangleF is a structure, so rect2 is a copy; only its Y differs from rect1.
        Dim rect2 As RectangleF = rect1
        rect2.Y = 0.6 * Rectangle.Size.Height + Rectangle.Location.Y

        calUpperPlane.Location = rect1.Location
        calUpperPlane.Size = rect1.Size
        calLowerPlane.Location = rect2.Location
        calLowerPlane.Size = rect2.Size

    End Sub

    ''' <summary>
    ''' Shows or hides every status strip item except the grating button, which keeps its
    ''' visibility.
    ''' </summary>
    Private Sub NonGratingStatusStripItemsVisible(ByVal state As Boolean)
        Dim t As ToolStripItem
        For Each t In StatusStrip1.Items
            If (t Is tssbGrating) Then
                '  don't change visibility of gratings button
            Else
                t.Visible = state
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same layout as PositionAccuracyCheckPlanes, with wider bands and a larger gap. Each band is
    ''' 90% wide, inset 5%, and 30% high, starting 7.5% and 62.5% down. For example, (0,0,200,400)
    ''' gives (10,30,180,120) and (10,250,180,120), leaving 30 below the lower band.
    ''' </summary>
    Private Sub PositionStepHeightPlanes(ByVal Rectangle As RectangleF)

        Dim rect1 As New RectangleF(0, 0, 0, 0)
        rect1.X = 0.05 * Rectangle.Size.Width + Rectangle.Location.X
        rect1.Y = 0.075 * Rectangle.Size.Height + Rectangle.Location.Y
        rect1.Width = 0.9 * Rectangle.Size.Width
        rect1.Height = 0.3 * Rectangle.Size.Height

        Dim rect2 As RectangleF = rect1
        rect2.Y = 0.625 * Rectangle.Size.Height + Rectangle.Location.Y

        calUpperPlane.Location = rect1.Location
        calUpperPlane.Size = rect1.Size
        calLowerPlane.Location = rect2.Location
        calLowerPlane.Size = rect2.Size

    End Sub

#End Region

#Region " Form Events "

    Private Sub frmCamera_Activated(ByVal sender As Object, ByVal e As System.EventArgs)
        If WindowState = FormWindowState.Maximized Then
            '--- we have to do it this way to avoid resizing problems
            WindowState = FormWindowState.Normal
            ' Centres the camera image in the viewer. A viewer of 800x600 with a 640x480 camera
            ' gives a scroll position of (80,60). CInt rounds halves to even.
            annvwrImageDisplay.ScrollPosition = New Point(CInt((annvwrImageDisplay.Width - myCameraResolution.Width) / 2), CInt((annvwrImageDisplay.Height - myCameraResolution.Height) / 2))
        End If
    End Sub

    Private Sub EditGratingToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim myfrmEditGrating As New frmEditGrating

        myfrmEditGrating.Grating = myGrating

        If myfrmEditGrating.ShowDialog() = DialogResult.OK Then

            Dim EditedGrating As Grating
            EditedGrating = myfrmEditGrating.Grating

            myGrating.regen_id()

            myGrating.FringeHeight = New Single_w_length(EditedGrating.FringeHeight)
            myGrating.FringeValue = New Single_w_length(EditedGrating.FringeValue)
            ' The compensation area is copied only together with a surface. With no surface, the
            ' surface is cleared and the area is left as it was.
            If Not EditedGrating.CompensationSurface Is Nothing Then
                myGrating.CompensationArea = New RectF_w_length(EditedGrating.CompensationArea)
                myGrating.CompensationSurface = New polysurf3d(EditedGrating.CompensationSurface)
            Else
                myGrating.CompensationSurface = Nothing
            End If

            ' Replaces the collection entry that has this grating's serial number with a new
            ' Grating built from the edited one. The collection is saved before the current
            ' grating is handed out again.
            GratingCollection.Singleton.Item(GratingCollection.Singleton.IndexWithSerialNumber(myGrating.SerialNumber)) = New Grating(myGrating)
            GratingCollection.Singleton.Save()

            ConfigMgr.singleton.Grating = myGrating
            UserConfiguration.Singleton.CurrentGrating = myGrating

            UpdateGratingStatusInfo()

        End If
    End Sub

    Private Sub myGlobalKeyboardHook_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            ' Disables the hook first, so that later key events do not repeat the cancel. Then the
            ' tracking form and the engine's fringe-height calibration are cancelled.
            myGlobalKeyboardHook.Enabled = False
            myfrmTrackData.Canceling()
            AnalysisEngine.singleton().cmdCancelFHCal()
        End If
    End Sub

    Private Sub ModalMessageBox()
        '   from another thread, put up a modal message box which blocks the analysis engine
        '       until it is dismissed by the user
        Me.Invoke(New Delegate1(AddressOf MessageBoxHandler))
    End Sub

    Private Sub MessageBoxHandler()
        ' Passing Me as owner makes the box modal to this form.
        MessageBox.Show(Me, "DAQ Fringe Height Calibration process cancelled.", "Surface Measurement", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub


    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' On mouse activation, the form takes focus if it does not already have it, and the
        ' message is still passed on to the base class.
        If m.Msg = &H21 Then            'WM_MOUSEACTIVATE
            If Not Focused Then
                Focus()
            End If
        ElseIf m.Msg = &HA3 Then        '     WM_NCLBUTTONDBLCLK
            ' A wParam of 2 is the caption hit-test code, so a double-click on the title bar is
            ' swallowed. This stops it from maximizing or restoring the window.
            If m.WParam.ToInt32 = 2 Then
                Return
            End If
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Requires MdiParent to be set. Every child in MdiChildren with a non-tool-window border is
    ''' closed; when MultiROIDisplayOnly is True, only frmMultiROIDIsplay children are closed.
    ''' </summary>
    Private Sub CloseAllSiblings(Optional ByVal MultiROIDisplayOnly As Boolean = False)
        Dim frm As Form

        For Each frm In MdiParent.MdiChildren
            Select Case frm.FormBorderStyle
                Case System.Windows.Forms.FormBorderStyle.FixedToolWindow, System.Windows.Forms.FormBorderStyle.SizableToolWindow
                    '--- this is probably a pop-up window and we don't want to close it
                Case Else
                    If Not MultiROIDisplayOnly OrElse frm.GetType Is GetType(frmMultiROIDIsplay) Then
                        frm.Close()
                    End If
            End Select
        Next
    End Sub

    Private Sub frmCamera_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
        ' Refuses a close that comes from the MDI parent closing. Closes with any other reason go
        ' ahead.
        If e.CloseReason = CloseReason.MdiFormClosing Then e.Cancel = True
    End Sub

    Private Sub AnnotateViewer1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles annvwrImageDisplay.KeyUp
        Select Case e.KeyCode
            ' Arrow keys and NumPad1 through NumPad9 (a continuous range of key codes) can move
            ' the selection, so the search area is refreshed after each of them.
            Case Keys.Up, Keys.Down, Keys.Left, Keys.Right
                UpdateSearchArea()
            Case Keys.NumPad1 To Keys.NumPad9
                UpdateSearchArea()
        End Select

    End Sub

    Private Sub frmCamera_Shown(sender As Object, e As EventArgs)
        ' The first-run path applies only when the collection holds no gratings.
        If GratingCollection.Singleton.Count < 1 Then
            If MessageBox.Show("There are no gratings defined." & vbLf & "Press OK to add a grating or CANCEL to exit the application.",
                               "Software Configuration Error", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation) <> DialogResult.OK Then
                ' Asks the engine to shut down, then keeps handling window messages and polls
                ' every 10 ms until shutdown completes. End then stops the process.
                AnalysisEngine.singleton().shutdown()
                While Not AnalysisEngine.singleton().ShutdownComplete
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(10)
                End While
                End
            End If

            Dim newg As Grating
            ' Repeats until the user enters a grating whose serial number is new. If the dialog
            ' returns Nothing, the application shuts down in the same way as above.
            Do While True
                newg = CType(Me.MdiParent, frmMain).LaunchAddGratingDialog()
                If newg Is Nothing Then
                    AnalysisEngine.singleton().shutdown()
                    While Not AnalysisEngine.singleton().ShutdownComplete
                        Application.DoEvents()
                        System.Threading.Thread.Sleep(10)
                    End While
                    End
                End If
                If GratingCollection.Singleton.IndexWithSerialNumber(newg.SerialNumber) >= 0 Then
                    MessageBox.Show("A grating with Serial Number '" & newg.SerialNumber & "' already exists in the grating collection." & Chr(13) &
                        "Each grating must have a unique serial number.", "Add Grating Error",
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    Exit Do
                End If
            Loop

            ' The grating is stored and the collection saved before it becomes the current
            ' grating. After that, the grating button is enabled.
            GratingCollection.Singleton.Add(New Grating(newg))
            GratingCollection.Singleton.Save()
            myGrating = New Grating(newg)
            UserConfiguration.Singleton.Grating = newg.SerialNumber
            ConfigMgr.singleton.Grating = myGrating
            UserConfiguration.Singleton.CurrentGrating = myGrating
            tssbGrating.Enabled = True
            UpdateGratingStatusInfo()
            ' The result of this OK/Cancel box is not checked; either button continues.
            MessageBox.Show("The calibration parameters for this grating have been set to theoretical defaults." & vbCr &
                "'DAQ Fringe Height' and 'Fringe Value' must be calibrated to obtain accurate acquisition results.",
                "Surface Measurement", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation)
            If MessageBox.Show("Perform Gratings Immunity Calibration now?" & vbLf &
                "This calibration is necessary to obtain accurate acquisition results with a new grating before a fringe " &
                "height calibration can be run.", "Surface Measurement", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                If Not Fixture.InAPosition Then
                    If MessageBox.Show("The horizontal distance between the right and left fixtures is too large to run with a grating in place." & vbLf &
                                        "Do you wish to manually adjust the fixture to center it under the camera (Yes) or exit the fixture calibration (No)?",
                                        "Surface Measurement", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        ' This Return also skips the button-polling setup at the end of the
                        ' method.
                        Return
                    End If
                End If

                ' Runs the grating immunity calibration handler directly, passing on this event's
                ' sender and arguments.
                tsmiCalibrateGratingImmunity_Click(sender, e)
            End If

        End If

        ' Runs on every Shown, not only on first run. Button polling is turned on only for
        ' induction-heater equipment whose machine controls are initialized.
        If AnalysisEngine.singleton().Equipment = AnalysisEngine.Equipment_t.TTSM_induction_heater And Globals.Singleton().TtsmMachineControls.Initialized Then
            Globals.Singleton().TtsmMachineControls.PollButtons = True
        End If

    End Sub

    Private Sub SaveFullFieldImageToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveFullFieldImageToolStripMenuItem.Click
        LaunchSaveFullFieldImageDialog()
    End Sub

    Private Sub FileToolStripMenuItem_DropDownOpening(sender As Object, e As EventArgs) Handles FileToolStripMenuItem.DropDownOpening
    End Sub

    Private Sub DelayTimer_Tick(sender As Object, e As EventArgs) Handles DelayTimer.Tick
        ' One-shot use: the timer switches itself off, so ResetROIAppearance runs once each time
        ' the timer is enabled.
        DelayTimer.Enabled = False
        ResetROIAppearance()
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Makes the grating with SerialNumber current in the same way as the chooser, and saves it to
    ''' the user settings. Throws if the collection has no grating with that serial number.
    ''' </summary>
    Public Sub SetCurrentGrating(ByVal SerialNumber As String)
        Dim SelectedGrating As Grating

        SelectedGrating = GratingCollection.Singleton.ItemWithSerialNumber(SerialNumber)
        If SelectedGrating Is Nothing Then Throw New Exception("A grating with serial number " & SerialNumber & " does not exist.")
        myGrating = New Grating(SelectedGrating)
        ConfigMgr.singleton.Grating = myGrating
        UserConfiguration.Singleton.CurrentGrating = myGrating

        UpdateGratingStatusInfo()

        UserConfiguration.Singleton.Grating = myGrating.SerialNumber
        UserConfiguration.Singleton.Save()

    End Sub

#Region "Part Tracking"
    Public Sub RegisterPartTrackingEvents()
        Dim main_form = CType(MdiParent, frmMain)

        myPartTrackingForm = Globals.Singleton().PartTrackingForm

        ' Subscribes to the shared part tracking form's events; they are added on each call.
        AddHandler myPartTrackingForm.SaveTrackedParts, AddressOf myPartTrackingForm_SaveTrackedParts
        AddHandler myPartTrackingForm.SyntheticModelShapeChanged, AddressOf myPartTrackingForm_SyntheticModelShapeChanged
        AddHandler myPartTrackingForm.PartTrackingEnabledChanged, AddressOf myPartTrackingForm_PartTrackingEnabledChanged
        AddHandler myPartTrackingForm.SearchAreaChanged, AddressOf myPartTrackingForm_SearchAreaChanged

        tsmiPartTracking = New ToolStripMenuItem("Part Tracking")
        AddHandler tsmiPartTracking.DropDownOpening, AddressOf tsmiPartTracking_DropDownOpening

        tsmiAssignModel = CType(tsmiPartTracking.DropDownItems.Add("Assign Model...", Nothing, AddressOf Me.tsmiAssignModel_Click), ToolStripMenuItem)
        tsmiTrackParts = CType(tsmiPartTracking.DropDownItems.Add("Track Parts", Nothing, AddressOf TrackPartsContextMenuItem_Click), ToolStripMenuItem)

        With mRecipeTool.ContextMenuStrip
            ' Both inserts use index 2. After them, the Part Tracking menu sits at position 2 and
            ' the separator at position 3 of the recipe tool's context menu.
            .Items.Insert(2, New ToolStripSeparator)
            .Items.Insert(2, tsmiPartTracking)
        End With

        TrackedPartsLayer = New LayerAnnotation
        TrackedPartsLayer.Name = "TrackedParts"
        ' The TrackedParts layer is locked with an AnnotationLock and moved to the top of the
        ' viewer's layers.
        TrackedPartsLayer.Security = New AnnotationLock
        annvwrImageDisplay.Annotations.Layers.Add(TrackedPartsLayer)
        annvwrImageDisplay.Annotations.ChangeAnnotationPosition(TrackedPartsLayer, ChangePositionMethod.Top)

        tsslPartTracking = New ToolStripStatusLabel
        tsslPartTracking.BorderSides = ToolStripStatusLabelBorderSides.Left
        tsslPartTracking.Text = "Part Tracking: Disabled"
        StatusStrip1.Items.Add(tsslPartTracking)

        ' Adds a "Search Area" entry to the zoom tool's targets.
        mSearchAreaZoomTarget = New ZoomTool.ZoomTarget("Search Area", False, True)
        myZoomTool.TargetList.Add(mSearchAreaZoomTarget)

        ' This context menu acts on annModelOutline. tsmiSetModel is kept because its text is set
        ' on opening and read when it is clicked.
        ctxmnuModelOutline = New ContextMenuStrip
        AddHandler ctxmnuModelOutline.Opening, AddressOf ctxmnuModelOutline_Opening
        ctxmnuModelOutline.Items.Add("Square bounds", Nothing, AddressOf tsmiSquareModelBounds_Click)
        tsmiSetModel = CType(ctxmnuModelOutline.Items.Add("Set model", Nothing, AddressOf tsmiSetModel_Click), ToolStripMenuItem)
        ctxmnuModelOutline.Items.Add("Hide model", Nothing, AddressOf tsmiHideModel_Click)
    End Sub

    Private Sub ctxmnuModelOutline_Opening(sender As Object, e As EventArgs)
        ' Sets tsmiSetModel's caption, which tsmiSetModel_Click tests for the word "size". With no
        ' model, the caption changes only in EditImageModel mode. Defined models and counts above
        ' one leave the previous caption.
        Select Case myPartTrackingForm.PartTracker.ModelCount
            Case 0
                If myPartTrackingForm.Mode = frmPartTracker.ModeValue.EditImageModel Then
                    tsmiSetModel.Text = "Assign image model"
                End If

            Case 1
                Select Case myPartTrackingForm.PartTracker.ModelType(0)
                    Case PartTracker.ModelTypeValue.Circle, PartTracker.ModelTypeValue.Ellipse
                        tsmiSetModel.Text = "Set ellipse model size"

                    Case PartTracker.ModelTypeValue.RotatedSquare, PartTracker.ModelTypeValue.Square, PartTracker.ModelTypeValue.AreaOtsu
                        tsmiSetModel.Text = "Set rectangle model size"

                    Case PartTracker.ModelTypeValue.Defined

                    Case PartTracker.ModelTypeValue.None
                        tsmiSetModel.Text = "Assign image model"

                End Select
        End Select
    End Sub

    Private Sub tsmiSquareModelBounds_Click(sender As Object, e As EventArgs)
        ' Makes the outline square using its shorter side, so 300x200 becomes 200x200.
        If annModelOutline.Size.Width <= annModelOutline.Size.Height Then
            annModelOutline.Size = New SizeF(annModelOutline.Size.Width, annModelOutline.Size.Width)
        Else
            annModelOutline.Size = New SizeF(annModelOutline.Size.Height, annModelOutline.Size.Height)
        End If
    End Sub

    Private Sub tsmiSetModel_Click(sender As Object, e As EventArgs)

        ' A caption containing "size" (matched in lower case) means a shape model exists; any
        ' other caption acquires a new image model.
        If tsmiSetModel.Text.ToLower.Contains("size") Then
            Try
                ' The outline size is rounded to whole pixels. If the tracker rejects it, the
                ' error is shown and nothing else changes.
                myPartTrackingForm.SetShapeModelSize(New Size(CInt(annModelOutline.Size.Width), CInt(annModelOutline.Size.Height)))
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Set Shape Model Size Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try

            myPartTrackingForm.SelectedModelIndex = 0
            myPartTrackingForm.Focus()
            myPartTrackingForm.PartTrackingEnabled = True
            ' Only after the size is accepted are model 0 selected, tracking enabled and the
            ' outline removed.
            ROISearchAreaLayer.Items.Remove(annModelOutline)
        Else
            Acquire(SpecializedPartTrackingFunctionValue.AcquireImageModel)
        End If
    End Sub

    Private Sub tsmiHideModel_Click(sender As Object, e As EventArgs)
        ROISearchAreaLayer.Items.Remove(annModelOutline)
    End Sub

    Private Sub tsmiAssignModel_Click(sender As Object, e As EventArgs)

        Dim shape As PartTracker.ShapeValue
        Dim szModel As Size

        Select Case myPartTrackingForm.PartTracker.ModelCount
            Case 0
                ' With no model, a 200x200 outline is offered and shape stays at its default
                ' value.
                szModel = New Size(200, 200)

            Case 1
                Select Case myPartTrackingForm.PartTracker.ModelType(0)
                    Case PartTracker.ModelTypeValue.Circle, PartTracker.ModelTypeValue.Ellipse
                        shape = PartTracker.ShapeValue.Ellipse

                    Case PartTracker.ModelTypeValue.RotatedSquare, PartTracker.ModelTypeValue.Square, PartTracker.ModelTypeValue.AreaOtsu
                        shape = PartTracker.ShapeValue.Rectangle

                End Select

                ' With one model, its size is used; Defined and None types leave shape at its
                ' default. For other model counts, both shape and size (0x0) stay at their
                ' defaults.
                szModel = myPartTrackingForm.PartTracker.ModelSize(0)

        End Select

        ShowModelOutline(shape, szModel)
    End Sub

    Private Sub TrackPartsContextMenuItem_Click(sender As Object, e As EventArgs)
        ' Starts an acquisition in part-tracking mode.
        Acquire(SpecializedPartTrackingFunctionValue.TrackParts)
    End Sub
#End Region

End Class
