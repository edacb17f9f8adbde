Option Explicit On

Imports VelmeRel.Algorithms
Imports VelmeRel.PartTracking

''' <summary>
''' The external inspection images of one wafer, one tab per wafer section (quadrant), with the
''' dies of a singulated wafer or the defects found on a molded wafer outlined. Sections are
''' numbered as the wafer indicator numbers them: 1 top left, 2 top right, 3 bottom right,
''' 4 bottom left. Closing the window only hides it.
''' </summary>
Public Class frmIsmInspectionImages
    Inherits Form

    Private Shared ReadOnly QuadrantAlignments As ContentAlignment() = {ContentAlignment.TopLeft, ContentAlignment.TopRight, ContentAlignment.BottomRight, ContentAlignment.BottomLeft}
    Private Const DisplayWidth As Integer = 1024
    Private mTabControl As TabControl
    Private mSingulatedImageCount As Integer

    Public Sub New()
        MyBase.New()
        Text = "Inspection Images"
        ClientSize = New Size(800, 640)
        mTabControl = New TabControl With {.Dock = DockStyle.Fill}
        Controls.Add(mTabControl)
    End Sub

    ''' <summary>
    ''' The section (1 to 4) whose tab is shown; a section without an image is ignored.
    ''' </summary>
    Public Property SelectedTab As Integer
        Get
            If mTabControl.SelectedTab Is Nothing Then Return 0
            Return CInt(mTabControl.SelectedTab.Tag)
        End Get
        Set(value As Integer)
            Dim Page As TabPage = SectionPage(value)
            If Page IsNot Nothing Then mTabControl.SelectedTab = Page
        End Set
    End Property

    Public Shared Function ContentAlignmentToWaferQuadrantIndex(ByVal Alignment As ContentAlignment, ByVal WaferType As frmIsmSettings.IsmSettings.WaferTypeValue) As Integer
        Dim Index As Integer = Array.IndexOf(QuadrantAlignments, Alignment)
        If Index < 0 OrElse Index >= frmIsmSettings.IsmSettings.RequiredInspectionImages(WaferType) Then Throw New ArgumentException(Alignment.ToString & " is not a quadrant of a " & WaferType.ToString & " wafer.")
        Return Index + 1
    End Function

    ''' <summary>
    ''' Adds the next section's image of a singulated wafer with its dies (Occurrences, in the
    ''' coordinates of the search area at Offset) outlined and named.
    ''' </summary>
    Public Sub AddSingulatedWaferInspectionImage(ByVal Image As Intensity16, ByVal Occurrences As List(Of Occurrence), ByVal Offset As Point)
        mSingulatedImageCount += 1
        Dim Outlines As New List(Of KeyValuePair(Of String, PointF()))
        For Each Die As Occurrence In Occurrences
            Outlines.Add(New KeyValuePair(Of String, PointF())(Die.Name, Die.Corners.Select(Function(c) New PointF(c.X + Offset.X, c.Y + Offset.Y)).ToArray))
        Next
        ShowImage(mSingulatedImageCount, Image, Outlines, Color.Lime)
    End Sub

    ''' <summary>
    ''' Looks for defects in the molded surface of each section's image: Images holds one image per
    ''' section and may end with the light compensation, which is then added to each of them first.
    ''' Returns the number of defects of each section that has any.
    ''' </summary>
    Public Function EvaluateMoldedWaferInspections(ByVal Images As List(Of Intensity16), ByVal WaferType As frmIsmSettings.IsmSettings.WaferTypeValue) As Dictionary(Of ContentAlignment, Integer)
        Dim Sections As Integer = frmIsmSettings.IsmSettings.RequiredInspectionImages(WaferType)
        Dim Compensation As Intensity16 = If(Images.Count > Sections, Images(Sections), Nothing)
        Dim Results As New Dictionary(Of ContentAlignment, Integer)
        For Index As Integer = 0 To Math.Min(Sections, Images.Count) - 1
            Dim Image As New Intensity16(Images(Index))
            If Compensation IsNot Nothing AndAlso CType(Compensation, Matrix16).size = CType(Image, Matrix16).size Then CType(Image, Matrix16).bounded_add(CType(Compensation, Matrix16))
            Dim Defects As List(Of Rectangle) = FindMoldedDefects(Image, Globals.Singleton.CurrentIsmSettings)
            If Defects.Count > 0 Then Results.Add(QuadrantAlignments(Index), Defects.Count)
            If SectionPage(Index + 1) Is Nothing Then
                ShowImage(Index + 1, Image, Defects.Select(Function(r) New KeyValuePair(Of String, PointF())(String.Empty, {New PointF(r.Left, r.Top), New PointF(r.Right, r.Top), New PointF(r.Right, r.Bottom), New PointF(r.Left, r.Bottom)})).ToList, Color.Red)
            End If
        Next
        Return Results
    End Function

    ''' <summary>
    ''' The bounds of the defects inside the molded surface: pixels inside the surface (its extent
    ''' along each row and column of levels within EdgeDetectionBinarizationThresholds, less
    ''' MoldedDefectDetectionTrim) whose level is outside the thresholds, joined into one blob
    ''' across gaps up to BlobDiscontinuityDistance, and kept when the blob reaches the minimum
    ''' pixel count, width and height.
    ''' </summary>
    Friend Shared Function FindMoldedDefects(ByVal Image As Intensity16, ByVal Settings As frmIsmSettings.IsmSettings) As List(Of Rectangle)
        Dim Matrix As Matrix16 = CType(Image, Matrix16)
        Dim W As Integer = Matrix.size.Width, H As Integer = Matrix.size.Height
        Dim Pixels As UShort() = Matrix.data
        Dim Low As Single = Settings.EdgeDetectionBinarizationThresholds.Min.val
        Dim High As Single = Settings.EdgeDetectionBinarizationThresholds.Max.val
        Dim Trim As Integer = Settings.MoldedDefectDetectionTrim
        Dim Blob As BlobAnalysisSettings = Settings.MoldedDefectDetectionBlobAnalysisSettings
        Dim Surface(W * H - 1) As Boolean
        Dim RowFirst(H - 1) As Integer, RowLast(H - 1) As Integer, ColumnFirst(W - 1) As Integer, ColumnLast(W - 1) As Integer
        For y As Integer = 0 To H - 1 : RowFirst(y) = W : RowLast(y) = -1 : Next
        For x As Integer = 0 To W - 1 : ColumnFirst(x) = H : ColumnLast(x) = -1 : Next
        For y As Integer = 0 To H - 1
            For x As Integer = 0 To W - 1
                Dim Level As Integer = Pixels(y * W + x)
                If Level >= Low AndAlso Level <= High Then
                    Surface(y * W + x) = True
                    RowFirst(y) = Math.Min(RowFirst(y), x) : RowLast(y) = Math.Max(RowLast(y), x)
                    ColumnFirst(x) = Math.Min(ColumnFirst(x), y) : ColumnLast(x) = Math.Max(ColumnLast(x), y)
                End If
            Next
        Next
        Dim Defect(W * H - 1) As Boolean
        For y As Integer = 0 To H - 1
            For x As Integer = RowFirst(y) + Trim To RowLast(y) - Trim
                If Not Surface(y * W + x) AndAlso y >= ColumnFirst(x) + Trim AndAlso y <= ColumnLast(x) - Trim Then Defect(y * W + x) = True
            Next
        Next
        Dim Reach As Integer = Math.Max(1, Blob.BlobDiscontinuityDistance)
        Dim Found As New List(Of Rectangle)
        Dim Pending As New Stack(Of Integer)
        For Start As Integer = 0 To Defect.Length - 1
            If Not Defect(Start) Then Continue For
            Defect(Start) = False : Pending.Push(Start)
            Dim Count As Integer = 0, Left As Integer = W, Top As Integer = H, Right As Integer = -1, Bottom As Integer = -1
            While Pending.Count > 0
                Dim p As Integer = Pending.Pop(), px As Integer = p Mod W, py As Integer = p \ W
                Count += 1
                Left = Math.Min(Left, px) : Right = Math.Max(Right, px) : Top = Math.Min(Top, py) : Bottom = Math.Max(Bottom, py)
                For ny As Integer = Math.Max(0, py - Reach) To Math.Min(H - 1, py + Reach)
                    For nx As Integer = Math.Max(0, px - Reach) To Math.Min(W - 1, px + Reach)
                        If Defect(ny * W + nx) Then Defect(ny * W + nx) = False : Pending.Push(ny * W + nx)
                    Next
                Next
            End While
            If Count >= Blob.MinimumBlobPixels AndAlso Right - Left + 1 >= Blob.MinimumBlobWidth AndAlso Bottom - Top + 1 >= Blob.MinimumBlobHeight Then
                Found.Add(Rectangle.FromLTRB(Left, Top, Right + 1, Bottom + 1))
            End If
        Next
        Return Found
    End Function

    Private Function SectionPage(ByVal Section As Integer) As TabPage
        Return mTabControl.TabPages.Cast(Of TabPage).FirstOrDefault(Function(p) CInt(p.Tag) = Section)
    End Function

    ''' <summary>
    ''' Shows the image of a section, scaled to at most DisplayWidth pixels wide, with named outlines.
    ''' </summary>
    Private Sub ShowImage(ByVal Section As Integer, ByVal Image As Intensity16, ByVal Outlines As List(Of KeyValuePair(Of String, PointF())), ByVal OutlineColor As Color)
        Dim Source As Bitmap = CType(Image, Matrix16).make_bitmap
        Dim Scale As Single = Math.Min(1.0F, CSng(DisplayWidth / Source.Width))
        Dim Display As New Bitmap(Math.Max(1, CInt(Source.Width * Scale)), Math.Max(1, CInt(Source.Height * Scale)))
        Using g As Graphics = Graphics.FromImage(Display), p As New Pen(OutlineColor, 2), b As New SolidBrush(OutlineColor)
            g.DrawImage(Source, 0, 0, Display.Width, Display.Height)
            For Each Outline As KeyValuePair(Of String, PointF()) In Outlines
                Dim Points As PointF() = Outline.Value.Select(Function(c) New PointF(c.X * Scale, c.Y * Scale)).ToArray
                If Points.Length > 1 Then g.DrawPolygon(p, Points)
                If Points.Length > 0 AndAlso Not String.IsNullOrEmpty(Outline.Key) Then g.DrawString(Outline.Key, Font, b, Points(0))
            Next
        End Using
        Source.Dispose()
        Dim Page As TabPage = SectionPage(Section)
        If Page Is Nothing Then
            Page = New TabPage("Section " & Section) With {.Tag = Section}
            Page.Controls.Add(New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom})
            Dim Index As Integer = mTabControl.TabPages.Cast(Of TabPage).Count(Function(t) CInt(t.Tag) < Section)
            mTabControl.TabPages.Insert(Index, Page)
        End If
        CType(Page.Controls(0), PictureBox).Image = Display
    End Sub

    Private Sub frmIsmInspectionImages_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
    End Sub

End Class
