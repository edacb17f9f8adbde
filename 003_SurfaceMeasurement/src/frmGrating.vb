Imports VelmeRel.Algorithms
Imports VelmeRel.Controls
Imports VelmeRel.Utility

''' <summary>
''' Lists Gratings to choose one, in the order of the value DefineBy names (serial number, line
''' frequency, pitch or DAQ fringe height). SelectedGrating is the chosen entry of Gratings itself
''' (not a copy), so a caller can remove it from the list it came from.
''' </summary>
Public Class frmGrating
    Inherits OkCancelDialog

    Private lvwGratings As ListView
    ''' <summary>
    ''' The caller's list itself, not a copy; OnLoad reads it and SelectedGrating returns one of its
    ''' entries.
    ''' </summary>
    Private mGratings As List(Of Grating)
    ''' <summary>
    ''' By default the list is ordered by serial number.
    ''' </summary>
    Private mDefineBy As Grating.GratingDefinition = Grating.GratingDefinition.bySerialNum
    ''' <summary>
    ''' Before showing, this serial number picks the row to preselect; after OK it holds the chosen
    ''' list entry.
    ''' </summary>
    Private mSelectedGrating As Grating

    Public Sub New()
        Me.Text = "Select Grating"
        Me.ClientSize = New Size(440, 260)

        lvwGratings = New ListView With {.View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False,
                                         .Location = New Point(12, 12), .Size = New Size(416, 190)}
        lvwGratings.Columns.Add("Serial Number", 110)
        lvwGratings.Columns.Add("Line Frequency", 90)
        lvwGratings.Columns.Add("DAQ Fringe Height", 115)
        lvwGratings.Columns.Add("Fringe Value", 90)
        AddHandler lvwGratings.DoubleClick, AddressOf lvwGratings_DoubleClick
        Me.Controls.Add(lvwGratings)
    End Sub

    Public Property Gratings() As List(Of Grating)
        Get
            Return mGratings
        End Get
        Set(ByVal value As List(Of Grating))
            mGratings = value
        End Set
    End Property

    Public Property DefineBy() As Grating.GratingDefinition
        Get
            Return mDefineBy
        End Get
        Set(ByVal value As Grating.GratingDefinition)
            mDefineBy = value
        End Set
    End Property

    ''' <summary>
    ''' Set before ShowDialog to preselect the listed grating with the same serial number.
    ''' </summary>
    Public Property SelectedGrating() As Grating
        Get
            Return mSelectedGrating
        End Get
        Set(ByVal value As Grating)
            mSelectedGrating = value
        End Set
    End Property

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        ' The rows are rebuilt from Gratings on every load, so changes made to the list between
        ' showings appear.
        lvwGratings.Items.Clear()
        If mGratings IsNot Nothing Then
            ' OrderBy is stable, so gratings with equal keys keep their order in the list.
            For Each g As Grating In mGratings.OrderBy(Function(x) SortKey(x))
                ' The Tag holds the Grating object itself, which OK hands back as SelectedGrating.
                Dim item As New ListViewItem(g.SerialNumber) With {.Tag = g}
                item.SubItems.Add(g.LineFrequency.val.ToString() & " lpi")
                ' Height and value are shown in mils with four decimals.
                item.SubItems.Add(g.FringeHeight.val_as(units.length.mil()).ToString("F4") & " mils")
                item.SubItems.Add(g.FringeValue.val_as(units.length.mil()).ToString("F4") & " mils")
                lvwGratings.Items.Add(item)
                ' Serial numbers are compared ignoring case, so "ab12" preselects "AB12".
                If mSelectedGrating IsNot Nothing AndAlso String.Equals(g.SerialNumber, mSelectedGrating.SerialNumber, StringComparison.OrdinalIgnoreCase) Then item.Selected = True
            Next
        End If
        ' The base OnLoad runs after the list is filled, so Load handlers see the rows.
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' Frequency sorts by line frequency and Pitch sorts by pitch in mils; bySerialNum and any
    ''' other value sort by serial number.
    ''' </summary>
    Private Function SortKey(ByVal g As Grating) As IComparable
        Select Case mDefineBy
            Case Grating.GratingDefinition.Frequency
                Return g.LineFrequency.val
            Case Grating.GratingDefinition.Pitch
                Return g.Pitch.val_as(units.length.mil())
            Case Grating.GratingDefinition.FringeHeight
                Return g.FringeHeight.val_as(units.length.mil())
            Case Else
                Return g.SerialNumber
        End Select
    End Function

    Private Sub lvwGratings_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        ' A double-click on a row acts like OK.
        If lvwGratings.SelectedItems.Count = 1 Then OK_Button_Click(sender, e)
    End Sub

    Protected Overrides Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' With no row chosen, an error is shown, the dialog stays open and SelectedGrating is left
        ' unchanged.
        If lvwGratings.SelectedItems.Count <> 1 Then
            MessageBox.Show("Select a grating.", Me.Text & " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        ' The preselect value is replaced by the list's own instance.
        mSelectedGrating = DirectCast(lvwGratings.SelectedItems(0).Tag, Grating)
        MyBase.OK_Button_Click(sender, e)
    End Sub

End Class
