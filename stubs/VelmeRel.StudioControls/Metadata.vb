' Stands in for the maker's Velmerel.StudioControls library: the global metadata (lot, operator,
' product, serial number and test ids, each optionally required) and the panel that edits it.
Imports VelmeRel.Algorithms

Namespace Velmerel.StudioControls

    ''' <summary>
    ''' The five user ids that go into every acquisition, and which of them must be filled in.
    ''' Blank values are stored as empty; values are trimmed, and one that cannot be part of a file
    ''' name throws InvalidMetadataException.
    ''' </summary>
    Public Class Metadata
        Private mIds As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
        End Sub

        Public Sub New(ByVal Other As Metadata)
            mIds = New Dictionary(Of String, String)(Other.mIds, StringComparer.OrdinalIgnoreCase)
            LotIdRequired = Other.LotIdRequired
            OperatorIdRequired = Other.OperatorIdRequired
            ProductIdRequired = Other.ProductIdRequired
            SerialNumberIdRequired = Other.SerialNumberIdRequired
            TestIdRequired = Other.TestIdRequired
        End Sub

        Friend Function GetId(ByVal Name As String) As String
            Dim v As String = Nothing
            Return If(mIds.TryGetValue(Name, v), v, String.Empty)
        End Function

        Friend Sub SetId(ByVal Name As String, ByVal Caption As String, ByVal value As String)
            If String.IsNullOrWhiteSpace(value) Then
                mIds(Name) = String.Empty
                Return
            End If
            If value.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then
                Throw New InvalidMetadataException(Caption & " contains characters that are not allowed in a file name.")
            End If
            mIds(Name) = value.Trim()
        End Sub

        Public Property LotId As String
            Get
                Return GetId("LotId")
            End Get
            Set(value As String)
                SetId("LotId", "Lot Id", value)
            End Set
        End Property

        Public Property OperatorId As String
            Get
                Return GetId("OperatorId")
            End Get
            Set(value As String)
                SetId("OperatorId", "Operator Id", value)
            End Set
        End Property

        Public Property ProductId As String
            Get
                Return GetId("ProductId")
            End Get
            Set(value As String)
                SetId("ProductId", "Product Id", value)
            End Set
        End Property

        Public Property SerialNumberId As String
            Get
                Return GetId("SerialNumberId")
            End Get
            Set(value As String)
                SetId("SerialNumberId", "Serial Number Id", value)
            End Set
        End Property

        Public Property TestId As String
            Get
                Return GetId("TestId")
            End Get
            Set(value As String)
                SetId("TestId", "Test Id", value)
            End Set
        End Property

        Public Property LotIdRequired As Boolean
        Public Property OperatorIdRequired As Boolean
        Public Property ProductIdRequired As Boolean
        Public Property SerialNumberIdRequired As Boolean
        Public Property TestIdRequired As Boolean

        Friend Property Required(ByVal Name As String) As Boolean
            Get
                Select Case Name
                    Case "LotId" : Return LotIdRequired
                    Case "OperatorId" : Return OperatorIdRequired
                    Case "ProductId" : Return ProductIdRequired
                    Case "SerialNumberId" : Return SerialNumberIdRequired
                    Case Else : Return TestIdRequired
                End Select
            End Get
            Set(value As Boolean)
                Select Case Name
                    Case "LotId" : LotIdRequired = value
                    Case "OperatorId" : OperatorIdRequired = value
                    Case "ProductId" : ProductIdRequired = value
                    Case "SerialNumberId" : SerialNumberIdRequired = value
                    Case Else : TestIdRequired = value
                End Select
            End Set
        End Property

        Public Class InvalidMetadataException
            Inherits Exception

            Public Sub New(ByVal Message As String)
                MyBase.New(Message)
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Panel with one row per id: caption, an editable drop-down of recent values and, in the
    ''' Advanced layout, a Required box. Edits go straight into Metadata; a value that is refused
    ''' is shown in red and not stored.
    ''' </summary>
    Public Class MetadataSettings
        Public Enum LayoutValue
            Basic
            Advanced
        End Enum

        Private Shared ReadOnly IdNames As String() = {"LotId", "OperatorId", "ProductId", "SerialNumberId", "TestId"}
        Private ReadOnly mPanel As New Panel
        Private ReadOnly mCombos As New Dictionary(Of String, ComboBox)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mRequired As New Dictionary(Of String, CheckBox)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mToolTip As New ToolTip
        Private mMetadata As New Metadata
        Private mLoading As Boolean

        Public Sub New()
            Dim top = 14
            For Each name In IdNames
                mPanel.Controls.Add(New System.Windows.Forms.Label With {.Text = CaptionOf(name), .Location = New Point(8, top + 3), .Size = New Size(110, 20), .TextAlign = ContentAlignment.MiddleRight})
                Dim cmb As New ComboBox With {.Location = New Point(122, top), .Width = 200, .Tag = name}
                AddHandler cmb.TextChanged, AddressOf Combo_TextChanged
                mCombos(name) = cmb
                mPanel.Controls.Add(cmb)
                Dim chk As New CheckBox With {.Text = "Required", .AutoSize = True, .Location = New Point(332, top + 2), .Tag = name}
                AddHandler chk.CheckedChanged, AddressOf Required_CheckedChanged
                mRequired(name) = chk
                mPanel.Controls.Add(chk)
                top += 32
            Next
            mPanel.Size = New Size(420, top + 8)
        End Sub

        ''' <summary>"SerialNumberId" gives "Serial Number Id".</summary>
        Private Shared Function CaptionOf(ByVal Name As String) As String
            Return System.Text.RegularExpressions.Regex.Replace(Name, "(?<=[a-z])(?=[A-Z])", " ")
        End Function

        ''' <summary>The panel laid out for Layout; Basic hides the Required boxes.</summary>
        Public ReadOnly Property Panel(ByVal Layout As LayoutValue) As Panel
            Get
                For Each chk In mRequired.Values
                    chk.Visible = (Layout = LayoutValue.Advanced)
                Next
                mPanel.Width = If(Layout = LayoutValue.Advanced, 420, 334)
                Return mPanel
            End Get
        End Property

        Public Property Metadata As Metadata
            Get
                Return mMetadata
            End Get
            Set(value As Metadata)
                mMetadata = If(value, New Metadata)
                mLoading = True
                Try
                    For Each name In IdNames
                        mCombos(name).Text = mMetadata.GetId(name)
                        mCombos(name).ForeColor = SystemColors.WindowText
                        mRequired(name).Checked = mMetadata.Required(name)
                    Next
                Finally
                    mLoading = False
                End Try
            End Set
        End Property

        ''' <summary>Fills the drop-down of one id (an AcquisitionInfo.UserMetadataProperty value) with recent values.</summary>
        Public Sub ImportIds(ByVal Id As Integer, ByVal Ids As List(Of String))
            Dim name = [Enum].GetName(GetType(AcquisitionInfo.UserMetadataProperty), Id)
            Dim cmb As ComboBox = Nothing
            If name Is Nothing OrElse Not mCombos.TryGetValue(name, cmb) Then Return
            Dim text = cmb.Text
            cmb.Items.Clear()
            If Ids IsNot Nothing Then
                For Each s In Ids.Where(Function(x) Not String.IsNullOrWhiteSpace(x))
                    cmb.Items.Add(s)
                Next
            End If
            cmb.Text = text
        End Sub

        Private Sub Combo_TextChanged(sender As Object, e As EventArgs)
            If mLoading Then Return
            Dim cmb = DirectCast(sender, ComboBox)
            Try
                mMetadata.SetId(CStr(cmb.Tag), CaptionOf(CStr(cmb.Tag)), cmb.Text)
                cmb.ForeColor = SystemColors.WindowText
                mToolTip.SetToolTip(cmb, String.Empty)
            Catch ex As Metadata.InvalidMetadataException
                cmb.ForeColor = Color.Red
                mToolTip.SetToolTip(cmb, ex.Message)
            End Try
        End Sub

        Private Sub Required_CheckedChanged(sender As Object, e As EventArgs)
            If mLoading Then Return
            Dim chk = DirectCast(sender, CheckBox)
            mMetadata.Required(CStr(chk.Tag)) = chk.Checked
        End Sub
    End Class

End Namespace
