Imports System.ComponentModel
Imports VelmeRel.Utility

''' <summary>
''' Edits settings sets (property_set) in a property grid, by category, with each item's display
''' name and description. The grid edits copies: PropertySet returns them with the user's values,
''' and the caller imports them on OK. Quantities with units are edited as text ("12.5 mm").
''' </summary>
Public Class frmProperties
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' OK hides the Cancel button and moves OK into its place.
    ''' </summary>
    Public Enum DialogButtonsValue
        OK
        OKCancel
    End Enum

    Private pgProperties As PropertyGrid
    Private btnOK As Button
    Private btnCancel As Button
    ''' <summary>
    ''' Holds the clones that the grid edits. It starts empty, so OnLoad counts no rows when no sets
    ''' were given.
    ''' </summary>
    Private mPropertySets As New List(Of property_set)
    Private mDialogButtons As DialogButtonsValue = DialogButtonsValue.OKCancel

    Public Sub New()
        Text = "Properties"
        FormBorderStyle = FormBorderStyle.SizableToolWindow
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(350, 450)
        pgProperties = New PropertyGrid With {.Location = New Point(0, 0), .Size = New Size(350, 410), .ToolbarVisible = False,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
        btnOK = New Button With {.Text = "OK", .Size = New Size(67, 23), .DialogResult = DialogResult.OK, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        btnCancel = New Button With {.Text = "Cancel", .Size = New Size(67, 23), .DialogResult = DialogResult.Cancel, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        ' Cancel sits 8 px from the bottom-right corner, and OK sits 6 px to its left. For
        ' example, the 350x450 client gives Cancel (275, 419) and OK (202, 419).
        btnCancel.Location = New Point(ClientSize.Width - btnCancel.Width - 8, ClientSize.Height - btnCancel.Height - 8)
        btnOK.Location = New Point(btnCancel.Left - btnOK.Width - 6, btnCancel.Top)
        Controls.AddRange(New Control() {pgProperties, btnOK, btnCancel})
        ' Enter acts as OK and Escape as Cancel, and each closes the dialog with its DialogResult.
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ''' <summary>When True, the window's height follows the number of settings shown.</summary>
    Public Property AutoAdjustHeight As Boolean

    Public Property DialogButtons As DialogButtonsValue
        Get
            Return mDialogButtons
        End Get
        Set(value As DialogButtonsValue)
            mDialogButtons = value
            ' Choosing OK only hides Cancel and puts OK at Cancel's position.
            btnCancel.Visible = (value = DialogButtonsValue.OKCancel)
            If value = DialogButtonsValue.OK Then btnOK.Location = btnCancel.Location
        End Set
    End Property

    Public Property HelpVisible As Boolean
        Get
            Return pgProperties.HelpVisible
        End Get
        Set(value As Boolean)
            pgProperties.HelpVisible = value
        End Set
    End Property

    ''' <summary>Setting it shows copies of the sets; getting it returns those copies as edited.</summary>
    Public Property PropertySet As List(Of property_set)
        Get
            Return mPropertySets
        End Get
        Set(value As List(Of property_set))
            ' Editing clones keeps the caller's sets unchanged until the caller imports the
            ' returned copies.
            mPropertySets = value.Select(Function(p) p.clone()).ToList
            ' Each clone is wrapped so the grid sees its items as properties. With several sets,
            ' the grid shows only the properties they have in common.
            pgProperties.SelectedObjects = mPropertySets.Select(Function(p) CObj(New PropertySetDescriptor(p))).ToArray
        End Set
    End Property

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If AutoAdjustHeight Then
            ' Only visible items count as rows, but categories are counted across all items.
            Dim rows As Integer = mPropertySets.Sum(Function(p) p.Where(Function(i) i.gui_visible).Count())
            Dim categories As Integer = mPropertySets.SelectMany(Function(p) p.Select(Function(i) i.gui_category)).Distinct.Count
            ' Each row or category header is taken as the font height plus 5 px, with one extra
            ' row, and the help pane adds 80 px. For example, 10 rows, 2 categories, font height
            ' 13 and help shown give 13 * 18 + 80 = 314.
            Dim grid As Integer = (rows + categories + 1) * (pgProperties.Font.Height + 5) + If(HelpVisible, 80, 0)
            ' 40 px is added for the buttons, then the height is kept between 150 px and 80 px
            ' less than the screen's working area. The example above gives 354.
            ClientSize = New Size(ClientSize.Width, Math.Min(Math.Max(grid + 40, 150), Screen.FromControl(Me).WorkingArea.Height - 80))
        End If
    End Sub

    ''' <summary>A settings set as the object a PropertyGrid shows: one property per visible item.</summary>
    Private Class PropertySetDescriptor
        Inherits CustomTypeDescriptor

        Private ReadOnly mSet As property_set

        Public Sub New(ByVal PropertySet As property_set)
            mSet = PropertySet
        End Sub

        Public Overrides Function GetProperties() As PropertyDescriptorCollection
            ' Hidden items stay in the set and are returned with it, but the grid never shows
            ' them.
            Return New PropertyDescriptorCollection(mSet.Where(Function(i) i.gui_visible).Select(Function(i) CType(New ItemDescriptor(i), PropertyDescriptor)).ToArray)
        End Function

        Public Overrides Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection
            ' Attribute filters from the grid are ignored, so every visible item is always listed.
            Return GetProperties()
        End Function

        Public Overrides Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object
            ' The descriptor owns its properties, and ItemDescriptor ignores the component passed
            ' in, reading and writing its own item instead.
            Return Me
        End Function
    End Class

    Private Class ItemDescriptor
        Inherits PropertyDescriptor

        Private ReadOnly mItem As property_item

        Public Sub New(ByVal Item As property_item)
            ' The item name is the property key. A missing category falls under "Misc", and a
            ' missing display name shows the item name.
            MyBase.New(Item.name, {New CategoryAttribute(If(String.IsNullOrEmpty(Item.gui_category), "Misc", Item.gui_category)),
                                   New DescriptionAttribute(Item.gui_description),
                                   New DisplayNameAttribute(If(String.IsNullOrEmpty(Item.gui_displayname), Item.name, Item.gui_displayname))})
            mItem = Item
        End Sub

        ''' <summary>Numbers, flags, enums and text are edited as themselves; anything else as its text.</summary>
        Private ReadOnly Property Native As Boolean
            Get
                Dim v As Object = mItem.val_obj
                ' A Nothing value is not native, so it is edited as text.
                Return v IsNot Nothing AndAlso (v.GetType.IsPrimitive OrElse v.GetType.IsEnum OrElse TypeOf v Is String OrElse TypeOf v Is Decimal)
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As Type
            Get
                ' The type chooses the grid's editor: a Boolean or an enum gets a drop-down list
                ' of values, and anything else is a text box.
                Return If(Native, mItem.val_obj.GetType, GetType(String))
            End Get
        End Property

        Public Overrides Function GetValue(ByVal component As Object) As Object
            ' Non-native items show val, the item's text form, for example "12.5 mm".
            Return If(Native, mItem.val_obj, CObj(mItem.val))
        End Function

        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            ' The value is the grid's converted native value for native items, or the edited
            ' string for all others. Either way it goes straight to the item.
            mItem.set(value)
        End Sub

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return GetType(PropertySetDescriptor)
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                ' Every shown item can be edited.
                Return False
            End Get
        End Property

        ''' <summary>
        ''' There is no default to return to, so the grid offers no reset.
        ''' </summary>
        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return False
        End Function

        Public Overrides Sub ResetValue(ByVal component As Object)
        End Sub

        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            ' False keeps the grid from showing any value in bold as changed.
            Return False
        End Function
    End Class

End Class
