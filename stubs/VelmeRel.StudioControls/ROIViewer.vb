' Stands in for the maker's Velmerel.StudioControls library: the image viewer that outlines the
' regions of a recipe (or of its measured result) with their gauge values.
Imports Atalasoft.Imaging.WinControls
Imports VelmeRel.Recipe

Namespace Velmerel.StudioControls

    ''' <summary>Context-menu entries a ROIViewer offers; combine them in ContextMenuFilter.</summary>
    Public Class Menu
        <Flags>
        Public Enum Types
            None = 0
            DisplayAll = 1
            DisplayOutOfSpec = 2
            DisplayPSD = 4
            ShowTiltCorrectedZ = 8
        End Enum
    End Class

    ''' <summary>The same context-menu entries under the names the result window's viewer uses.</summary>
    Public Class frmRoiViewer
        <Flags>
        Public Enum ContextMenuFilterValue
            None = Menu.Types.None
            DisplayAll = Menu.Types.DisplayAll
            DisplayOutOfSpec = Menu.Types.DisplayOutOfSpec
            DisplayPSD = Menu.Types.DisplayPSD
            ShowTiltCorrectedZ = Menu.Types.ShowTiltCorrectedZ
        End Enum
    End Class

    ''' <summary>
    ''' Workspace viewer that draws every region of the recipe given to SetRecipe over the image,
    ''' labelled with its name and the value of Gauge, coloured by pass/warning/fail when
    ''' OutlineWithPWFcolors is set. With CanSelectRoi a click selects a region and raises
    ''' SelectedROIChanged. The context menu offers the entries ContextMenuFilter names.
    ''' </summary>
    Public Class ROIViewer
        Inherits WorkspaceViewer

        <Flags>
        Public Enum DataSourceModeValue
            None = 0
            ''' <summary>Every region of the recipe is drawn, not only the selected one.</summary>
            All = 1
            ''' <summary>Regions are scaled by the ratio of the image to the recipe's source size.</summary>
            Roi_Ratio = 2
        End Enum

        Private mRecipe As AnalysisRecipe
        Private mResultList As New List(Of AnalysisRecipe)
        Private mSelectedROI As String = String.Empty
        Private mGauge As String = String.Empty
        Private mContextMenuFilter As Menu.Types
        Private mOutOfSpecOnly As Boolean
        Private ReadOnly mRoiImages As New Dictionary(Of String, Bitmap)

        Public Event SelectedROIChanged(ByVal sender As Object, ByVal Roi As ROI)

        Public Sub New()
            ContextMenuStrip = New ContextMenuStrip
            DataSourceMode = DataSourceModeValue.All
        End Sub

        Public Property DataSourceMode As DataSourceModeValue
        Public Property CanSelectRoi As Boolean = True
        Public Property PartTrackingSearchAreaBounds As VelmeRel.Algorithms.NormalizedRectangle

        Public Property OutlineWithPWFcolors As Boolean
            Get
                Return mOutline
            End Get
            Set(value As Boolean)
                mOutline = value
                Invalidate()
            End Set
        End Property
        Private mOutline As Boolean

        ''' <summary>Bitmaps drawn inside the named regions in place of the image (for example "no part").</summary>
        Public ReadOnly Property RoiImages As Dictionary(Of String, Bitmap)
            Get
                Return mRoiImages
            End Get
        End Property

        ''' <summary>The name of the gauge whose value labels each region; empty shows names only.</summary>
        Public Property Gauge As String
            Get
                Return mGauge
            End Get
            Set(value As String)
                mGauge = If(value, String.Empty)
                Invalidate()
            End Set
        End Property

        ''' <summary>FullNameWithinRecipe of the selected region, or empty.</summary>
        Public Property SelectedROI As String
            Get
                Return mSelectedROI
            End Get
            Set(value As String)
                mSelectedROI = If(value, String.Empty)
                Invalidate()
            End Set
        End Property

        Public Property ContextMenuFilter As Menu.Types
            Get
                Return mContextMenuFilter
            End Get
            Set(value As Menu.Types)
                mContextMenuFilter = value
                BuildContextMenu()
            End Set
        End Property

        Public ReadOnly Property Recipe As AnalysisRecipe
            Get
                Return mRecipe
            End Get
        End Property

        Public Sub SetRecipe(ByVal Recipe As AnalysisRecipe, ByVal Refresh As Boolean)
            mRecipe = Recipe
            If Refresh Then Me.Refresh()
        End Sub

        ''' <summary>Results of a scan: a region without results of its own shows its latest value here.</summary>
        Public Sub SetAnalysisResultList(ByVal Results As IEnumerable(Of AnalysisRecipe), ByVal Refresh As Boolean)
            mResultList = If(Results Is Nothing, New List(Of AnalysisRecipe), Results.ToList())
            If Refresh Then Me.Refresh()
        End Sub

        Private Sub BuildContextMenu()
            For Each item In ContextMenuStrip.Items.OfType(Of ToolStripItem).Where(Function(i) TypeOf i.Tag Is Menu.Types).ToList()
                ContextMenuStrip.Items.Remove(item)
            Next
            If (mContextMenuFilter And Menu.Types.DisplayAll) <> 0 Then
                ContextMenuStrip.Items.Add(New ToolStripMenuItem("Display All", Nothing, Sub() SetOutOfSpecOnly(False)) With {.Tag = Menu.Types.DisplayAll})
            End If
            If (mContextMenuFilter And Menu.Types.DisplayOutOfSpec) <> 0 Then
                ContextMenuStrip.Items.Add(New ToolStripMenuItem("Display Out Of Spec", Nothing, Sub() SetOutOfSpecOnly(True)) With {.Tag = Menu.Types.DisplayOutOfSpec})
            End If
        End Sub

        Private Sub SetOutOfSpecOnly(ByVal Value As Boolean)
            mOutOfSpecOnly = Value
            Invalidate()
        End Sub

        ''' <summary>The regions drawn: all of them, or the selected one only.</summary>
        Private Function Regions() As List(Of ROI)
            If mRecipe Is Nothing Then Return New List(Of ROI)
            Dim all = mRecipe.Descendants.OfType(Of ROI)()
            If (DataSourceMode And DataSourceModeValue.All) = 0 Then all = all.Where(Function(r) r.FullNameWithinRecipe = mSelectedROI)
            If mOutOfSpecOnly Then all = all.Where(Function(r) Grade(r) >= AnalysisGaugeResult.GaugeResult.Warning)
            Return all.ToList()
        End Function

        ''' <summary>The region's results: its own, else those of the latest scan result that has them.</summary>
        Private Function Results(ByVal Roi As ROI) As List(Of AnalysisGaugeResult)
            If Roi.CalculatedGauges.Count > 0 Then Return Roi.CalculatedGauges
            For i = mResultList.Count - 1 To 0 Step -1
                Dim other = mResultList(i).RoiFromFullNameWithinRecipe(Roi.FullNameWithinRecipe)
                If other IsNot Nothing AndAlso other.CalculatedGauges.Count > 0 Then Return other.CalculatedGauges
            Next
            Return Roi.CalculatedGauges
        End Function

        ''' <summary>The worst grade of the region's results (NaN when none was graded).</summary>
        Private Function Grade(ByVal Roi As ROI) As AnalysisGaugeResult.GaugeResult
            Dim r = Results(Roi)
            Return If(r.Count = 0, AnalysisGaugeResult.GaugeResult.NaN, r.Max(Function(g) g.Result))
        End Function

        ''' <summary>The region's rectangle in image pixels.</summary>
        Private Function ImageRectangle(ByVal Roi As ROI) As Rectangle
            Dim size As Size = If(Image Is Nothing, Size.Empty, Image.Size)
            If (DataSourceMode And DataSourceModeValue.Roi_Ratio) = 0 AndAlso Not mRecipe.SourceSize.IsEmpty Then size = mRecipe.SourceSize
            Return Roi.NormalizedRectangle.AbsoluteRectangle(size)
        End Function

        Private Function ToClient(ByVal r As Rectangle) As Rectangle
            Return New Rectangle(CInt(ImagePosition.X + r.X * Zoom), CInt(ImagePosition.Y + r.Y * Zoom), CInt(r.Width * Zoom), CInt(r.Height * Zoom))
        End Function

        Protected Overrides Sub PaintOverlay(g As Graphics)
            MyBase.PaintOverlay(g)
            If PartTrackingSearchAreaBounds IsNot Nothing AndAlso Image IsNot Nothing Then
                Using p As New Pen(Color.Orange, 2) With {.DashStyle = Drawing2D.DashStyle.Dash}
                    g.DrawRectangle(p, ToClient(PartTrackingSearchAreaBounds.AbsoluteRectangle(Image.Size)))
                End Using
            End If
            For Each roi In Regions()
                Dim r = ToClient(ImageRectangle(roi))
                Dim bmp As Bitmap = Nothing
                If mRoiImages.TryGetValue(roi.Name, bmp) Then g.DrawImage(bmp, r)
                Dim colour = Color.Cyan
                If mOutline Then
                    Select Case Grade(roi)
                        Case AnalysisGaugeResult.GaugeResult.Fail : colour = Color.Red
                        Case AnalysisGaugeResult.GaugeResult.Warning : colour = Color.Yellow
                        Case AnalysisGaugeResult.GaugeResult.Pass, AnalysisGaugeResult.GaugeResult.Minimize : colour = Color.LimeGreen
                    End Select
                End If
                Using p As New Pen(colour, If(roi.FullNameWithinRecipe = mSelectedROI, 3, 1))
                    g.DrawRectangle(p, r)
                End Using
                Dim label = roi.Name
                Dim result = Results(roi).FirstOrDefault(Function(x) x.GaugeDef.Name = mGauge)
                If result IsNot Nothing Then label &= ": " & result.FormattedValue
                TextRenderer.DrawText(g, label, Font, New Point(r.Left + 2, r.Top + 2), colour)
            Next
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            If Not CanSelectRoi OrElse e.Button <> MouseButtons.Left Then Return
            Dim hit = Regions().LastOrDefault(Function(r) ToClient(ImageRectangle(r)).Contains(e.Location))
            If hit Is Nothing Then Return
            SelectedROI = hit.FullNameWithinRecipe
            RaiseEvent SelectedROIChanged(Me, hit)
        End Sub
    End Class

End Namespace
