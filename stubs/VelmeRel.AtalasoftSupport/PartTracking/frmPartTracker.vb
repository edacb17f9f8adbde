' Part of the VelmeRel.PartTracking stand-in: the part-tracking window around a PartTracker. Its constructor
' makes the MIL model finder licence check, which the stand-in always refuses; behind it the window sets the
' model, keeps target images, tracks the parts in them and hands the results on.
Imports System.IO
Imports VelmeRel.Algorithms

Namespace VelmeRel.PartTracking

    Public Class frmPartTracker
        Inherits Form

        Public Enum ModeValue
            Track
            EditImageModel
            SelectSearchArea
        End Enum

        Public Event SaveTrackedParts(sender As Object, Results As List(Of ModelFinderSearchResult), CurrentTabIndex As Integer)
        Public Event SyntheticModelShapeChanged(sender As Object, Shape As PartTracker.ShapeValue)
        Public Event PartTrackingEnabledChanged(sender As Object, e As EventArgs)
        Public Event SearchAreaChanged(sender As Object, Bounds As NormalizedRectangleWithShape)

        Public ReadOnly Property PartTracker As New PartTracker()
        Public Property HideOnClose As Boolean
        Public Property SelectedModelIndex As Integer

        Private ReadOnly mResults As New List(Of ModelFinderSearchResult)
        Private ReadOnly mTargets As New List(Of GrayImage)
        Private ReadOnly chkEnabled As New CheckBox With {.Text = "Enabled", .AutoSize = True}
        Private ReadOnly chkRetain As New CheckBox With {.Text = "Retain acquired target images", .AutoSize = True}
        Private ReadOnly chkSearchArea As New CheckBox With {.Text = "Search area", .AutoSize = True}
        Private ReadOnly cboMode As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 130}
        Private ReadOnly cboShape As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 80}
        Private ReadOnly nudInstances As New NumericUpDown With {.Minimum = 0, .Maximum = 1000, .Value = 1, .Width = 60}
        Private ReadOnly nudScore As New NumericUpDown With {.Minimum = 0.1D, .Maximum = 1, .DecimalPlaces = 2, .Increment = 0.05D, .Value = 0.6D, .Width = 60}
        Private ReadOnly pnlControls As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 64}
        Private ReadOnly tabTargets As New TabControl With {.Dock = DockStyle.Fill}

        Public Sub New(CameraResolution As Size)
            If Not PartTracker.ModelFinderLicensePresent Then Throw New MatroxModelFinderLicenseNotPresentException()
            Text = "Part Tracking"
            ClientSize = New Size(420, 360)
            cboMode.Items.AddRange({"Track", "Edit image model", "Select search area"})
            cboMode.SelectedIndex = 0
            cboShape.Items.AddRange({"Ellipse", "Rectangle"})
            cboShape.SelectedIndex = 1
            Dim btnTrack As New Button With {.Text = "Track", .AutoSize = True}
            Dim btnSave As New Button With {.Text = "Save Tracked Parts...", .AutoSize = True}
            pnlControls.Controls.AddRange({chkEnabled, chkRetain, chkSearchArea, New Label With {.Text = "Mode", .AutoSize = True}, cboMode,
                                           New Label With {.Text = "Shape", .AutoSize = True}, cboShape,
                                           New Label With {.Text = "Instances", .AutoSize = True}, nudInstances,
                                           New Label With {.Text = "Score", .AutoSize = True}, nudScore, btnTrack, btnSave})
            Controls.Add(tabTargets)
            Controls.Add(pnlControls)
            AddHandler chkEnabled.CheckedChanged, Sub() RaiseEvent PartTrackingEnabledChanged(Me, EventArgs.Empty)
            AddHandler chkSearchArea.CheckedChanged, AddressOf chkSearchArea_CheckedChanged
            AddHandler cboShape.SelectedIndexChanged, Sub() RaiseEvent SyntheticModelShapeChanged(Me, CType(cboShape.SelectedIndex, PartTracker.ShapeValue))
            AddHandler btnTrack.Click, Sub() TrackAll()
            AddHandler btnSave.Click, Sub() RaiseEvent SaveTrackedParts(Me, mResults, tabTargets.SelectedIndex)
        End Sub

        Public Property PartTrackingEnabled As Boolean
            Get
                Return chkEnabled.Checked
            End Get
            Set(value As Boolean)
                chkEnabled.Checked = value
            End Set
        End Property

        Public Property EnabledOptionVisible As Boolean
            Get
                Return chkEnabled.Visible
            End Get
            Set(value As Boolean)
                chkEnabled.Visible = value
            End Set
        End Property

        Public Property RetainAcquiredTargetImages As Boolean
            Get
                Return chkRetain.Checked
            End Get
            Set(value As Boolean)
                chkRetain.Checked = value
            End Set
        End Property

        Public Property RetainAcquiredTargetImagesOptionVisible As Boolean
            Get
                Return chkRetain.Visible
            End Get
            Set(value As Boolean)
                chkRetain.Visible = value
            End Set
        End Property

        ''' <summary>False while a run uses the tracker: the settings can't change, tracking stays on.</summary>
        Public Property FunctionalityEnabled As Boolean
            Get
                Return pnlControls.Enabled
            End Get
            Set(value As Boolean)
                pnlControls.Enabled = value
            End Set
        End Property

        Public Property ControlsEnabled As Boolean
            Get
                Return tabTargets.Enabled
            End Get
            Set(value As Boolean)
                tabTargets.Enabled = value
            End Set
        End Property

        Public Property Mode As ModeValue
            Get
                Return CType(cboMode.SelectedIndex, ModeValue)
            End Get
            Set(value As ModeValue)
                cboMode.SelectedIndex = value
            End Set
        End Property

        ''' <summary>Copies the window's settings into the PartTracker.</summary>
        Public Sub UpdateSettings()
            PartTracker.MinimumScore = CSng(nudScore.Value)
            If PartTracker.ModelCount > 0 Then PartTracker.NumberOfInstances(0) = CInt(nudInstances.Value)
        End Sub

        Public Sub SetImageModel(Model As Byte(,))
            PartTracker.SetImageModel(Model)
            UpdateSettings()
        End Sub

        Public Sub SetShapeModelSize(Size As Size)
            PartTracker.SetShapeModel(CType(cboShape.SelectedIndex, PartTracker.ShapeValue), Size)
            UpdateSettings()
        End Sub

        ''' <summary>Keeps an acquired image as a target (a tab named by its timestamp) and tracks the parts in it.</summary>
        Public Sub AddTarget(Image As Object, Timestamp As String, Name As String)
            Dim target = GrayImage.FromAny(Image)
            mTargets.Add(target)
            Dim page As New TabPage(If(String.IsNullOrEmpty(Name), Timestamp, Name))
            page.Controls.Add(New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom, .Image = target.ToBitmap()})
            tabTargets.TabPages.Add(page)
            mResults.Add(Track(target, page.Text))
            tabTargets.SelectedTab = page
        End Sub

        Private Function Track(Target As GrayImage, Name As String) As ModelFinderSearchResult
            UpdateSettings()
            Dim area As Rectangle = If(PartTracker.SearchAreaEnabled(0),
                                       Rectangle.Intersect(PartTracker.SearchAreaBounds(0).AbsoluteRectangle(New Size(Target.Width, Target.Height)), New Rectangle(0, 0, Target.Width, Target.Height)),
                                       New Rectangle(0, 0, Target.Width, Target.Height))
            If PartTracker.ModelCount = 0 OrElse area.Width < 2 OrElse area.Height < 2 Then Return New ModelFinderSearchResult With {.Name = Name, .Target = Target.ToBitmap()}
            PartTracker.AssignTargetImage(Target.Crop(area).ToBitmap())
            Dim result = PartTracker.Search()
            result.Name = Name
            For Each o In result.Occurrence
                For i = 0 To o.Corners.Count - 1
                    o.Corners(i) = New PointF(o.Corners(i).X + area.X, o.Corners(i).Y + area.Y)
                Next
            Next
            Return result
        End Function

        Private Sub TrackAll()
            For i = 0 To mTargets.Count - 1
                mResults(i) = Track(mTargets(i), tabTargets.TabPages(i).Text)
            Next
        End Sub

        Private Sub chkSearchArea_CheckedChanged(sender As Object, e As EventArgs)
            If chkSearchArea.Checked AndAlso PartTracker.SearchArea(0) Is Nothing Then
                PartTracker.SearchArea(0) = New PartTracker.SearchAreaSettings(New NormalizedRectangleWithShape(
                    New NormalizedRectangle(New RectangleF(0.25, 0.25, 0.5, 0.5), New Size(1, 1)), Utility.Shape.Rectangle))
            End If
            ' The box turns the search area on and off; one set by the camera window stays as it is set.
            If PartTracker.SearchArea(0) IsNot Nothing Then PartTracker.SearchArea(0).Enabled = chkSearchArea.Checked
            UpdateSettings()
            If PartTracker.SearchArea(0) IsNot Nothing Then RaiseEvent SearchAreaChanged(Me, PartTracker.SearchArea(0).Bounds)
        End Sub

        Public Sub LoadSettingsFromByte(Settings As Byte())
            PartTracker.Load(New AKMFile(Settings))
            If PartTracker.ModelCount > 0 Then nudInstances.Value = Math.Min(nudInstances.Maximum, PartTracker.NumberOfInstances(0))
            nudScore.Value = CDec(Math.Max(nudScore.Minimum, Math.Min(nudScore.Maximum, PartTracker.MinimumScore)))
            chkSearchArea.Checked = PartTracker.SearchAreaEnabled(0)
        End Sub

        Public Function SaveSettingsAsByte() As Byte()
            UpdateSettings()
            Return PartTracker.SaveAsByte()
        End Function

        Public Sub ShutDown()
            HideOnClose = False
            Close()
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If HideOnClose AndAlso e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                Hide()
            End If
            MyBase.OnFormClosing(e)
        End Sub
    End Class

End Namespace
