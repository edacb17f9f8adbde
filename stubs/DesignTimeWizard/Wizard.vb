' Stand-in for the DesignTimeWizard wizard control library (not served by any registry): a wizard
' control that shows its pages one at a time under a title band, with Back, Next (Finish on the last
' page) and Cancel buttons. The pages raise ShowFromNext / ShowFromBack when they are shown and
' CloseFromNext / CloseFromBack when the user leaves them; a handler of a Close event may send the
' wizard elsewhere with NextTo / BackTo, otherwise Next goes to the following page and Back to the
' page the user came from. Finish and Cancel (also the host form's close box) close the form that
' hosts the wizard.
Imports System.Collections.ObjectModel

Namespace DesignTimeWizard

    ''' <summary>One page of a Wizard.</summary>
    Public Class WizardPage
        Inherits Panel

        Public Event ShowFromNext As EventHandler
        Public Event ShowFromBack As EventHandler
        Public Event CloseFromNext As EventHandler
        Public Event CloseFromBack As EventHandler

        ''' <summary>The text of the wizard's title band while this page shows.</summary>
        Public Property Title As String = String.Empty

        Friend Sub RaiseShowFromNext()
            RaiseEvent ShowFromNext(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseShowFromBack()
            RaiseEvent ShowFromBack(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseCloseFromNext()
            RaiseEvent CloseFromNext(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseCloseFromBack()
            RaiseEvent CloseFromBack(Me, EventArgs.Empty)
        End Sub

    End Class

    Public Class Wizard
        Inherits UserControl

        ''' <summary>Raised by Cancel (or the host form's close box while Cancel is enabled), before the form closes.</summary>
        Public Event CloseFromCancel As EventHandler

        Private ReadOnly mPages As WizardPageCollection
        Private mPage As WizardPage
        ' The pages left going forward, the last on top: Back returns through them.
        Private ReadOnly mHistory As New Stack(Of WizardPage)
        ' Counts page changes, so that a Close handler that moved the wizard is noticed.
        Private mNavigation As Integer
        Private mClosing As Boolean
        Private mHostForm As Form
        Private ReadOnly lblTitle As Label
        Private ReadOnly pnlPages As Panel
        Private ReadOnly btnBack As Button
        Private ReadOnly btnNext As Button
        Private ReadOnly btnCancel As Button

        Public Sub New()
            mPages = New WizardPageCollection(Me)
            pnlPages = New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(8, 4, 8, 4)}
            lblTitle = New Label With {.Dock = DockStyle.Top, .Height = 40, .BackColor = SystemColors.Window, .Padding = New Padding(12, 0, 0, 0),
                                       .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font(Font.FontFamily, 11, FontStyle.Bold)}
            Dim pnlButtons As New Panel With {.Dock = DockStyle.Bottom, .Height = 44}
            Dim line As New Label With {.Dock = DockStyle.Top, .Height = 2, .BorderStyle = BorderStyle.Fixed3D}
            btnCancel = New Button With {.Text = "Cancel", .Size = New Size(80, 26), .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
            btnNext = New Button With {.Text = "Next >", .Size = New Size(80, 26), .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
            btnBack = New Button With {.Text = "< Back", .Size = New Size(80, 26), .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
            pnlButtons.Controls.AddRange({line, btnBack, btnNext, btnCancel})
            AddHandler pnlButtons.Layout, Sub()
                                              btnCancel.Location = New Point(pnlButtons.ClientSize.Width - 92, 10)
                                              btnNext.Location = New Point(btnCancel.Left - 92, 10)
                                              btnBack.Location = New Point(btnNext.Left - 84, 10)
                                          End Sub
            ' Docking goes from the last control added to the first, so the page area fills what is left.
            Controls.AddRange({pnlPages, lblTitle, pnlButtons})
            AddHandler btnBack.Click, AddressOf btnBack_Click
            AddHandler btnNext.Click, AddressOf btnNext_Click
            AddHandler btnCancel.Click, AddressOf btnCancel_Click
            Size = New Size(480, 340)
        End Sub

        ''' <summary>The pages in their order (Next goes down the list, Back up).</summary>
        Public ReadOnly Property Pages As Collection(Of WizardPage)
            Get
                Return mPages
            End Get
        End Property

        ''' <summary>The page shown (Nothing before the first NextTo / BackTo).</summary>
        Public ReadOnly Property Page As WizardPage
            Get
                Return mPage
            End Get
        End Property

        Public Property BackEnabled As Boolean
            Get
                Return btnBack.Enabled
            End Get
            Set(value As Boolean)
                btnBack.Enabled = value
            End Set
        End Property

        Public Property NextEnabled As Boolean
            Get
                Return btnNext.Enabled
            End Get
            Set(value As Boolean)
                btnNext.Enabled = value
            End Set
        End Property

        Public Property CancelEnabled As Boolean
            Get
                Return btnCancel.Enabled
            End Get
            Set(value As Boolean)
                btnCancel.Enabled = value
            End Set
        End Property

        ''' <summary>Shows Page as reached going forward (raises its ShowFromNext).</summary>
        Public Sub NextTo(Page As WizardPage)
            If mPage IsNot Nothing AndAlso mPage IsNot Page AndAlso mPages.Contains(Page) Then mHistory.Push(mPage)
            ShowPage(Page)
            Page.RaiseShowFromNext()
        End Sub

        ''' <summary>Shows Page as reached going back (raises its ShowFromBack); the pages left after it are forgotten.</summary>
        Public Sub BackTo(Page As WizardPage)
            If mHistory.Contains(Page) Then
                Do While mHistory.Pop() IsNot Page
                Loop
            End If
            ShowPage(Page)
            Page.RaiseShowFromBack()
        End Sub

        ''' <summary>Makes Page the one shown; the buttons return to their usual state (Back when there is a page to return to).</summary>
        Private Sub ShowPage(Page As WizardPage)
            If Page Is Nothing Then Throw New ArgumentNullException(NameOf(Page))
            Dim index As Integer = mPages.IndexOf(Page)
            If index < 0 Then Throw New ArgumentException("The page '" & Page.Name & "' is not a page of this wizard.")
            mNavigation += 1
            If mPage IsNot Nothing AndAlso mPage IsNot Page Then mPage.Visible = False
            mPage = Page
            Page.Visible = True
            Page.BringToFront()
            lblTitle.Text = Page.Title
            btnNext.Text = If(index = mPages.Count - 1, "Finish", "Next >")
            BackEnabled = mHistory.Count > 0
            NextEnabled = True
            CancelEnabled = True
        End Sub

        Private Sub btnNext_Click(sender As Object, e As EventArgs)
            Dim current As WizardPage = mPage
            If current Is Nothing Then Return
            Dim navigation As Integer = mNavigation
            current.RaiseCloseFromNext()
            If navigation <> mNavigation OrElse mClosing Then Return
            Dim index As Integer = mPages.IndexOf(current)
            If index < mPages.Count - 1 Then
                NextTo(mPages(index + 1))
            Else
                CloseHost(DialogResult.OK)
            End If
        End Sub

        Private Sub btnBack_Click(sender As Object, e As EventArgs)
            Dim current As WizardPage = mPage
            If current Is Nothing Then Return
            Dim navigation As Integer = mNavigation
            current.RaiseCloseFromBack()
            If navigation <> mNavigation OrElse mClosing Then Return
            If mHistory.Count > 0 Then BackTo(mHistory.Peek())
        End Sub

        Private Sub btnCancel_Click(sender As Object, e As EventArgs)
            RaiseEvent CloseFromCancel(Me, EventArgs.Empty)
            CloseHost(DialogResult.Cancel)
        End Sub

        Private Sub CloseHost(Result As DialogResult)
            Dim form As Form = FindForm()
            If form Is Nothing Then Return
            mClosing = True
            Try
                ' A modal host closes by its result (under Mono a second Close of a dialog shown again
                ' reaches its owner).
                form.DialogResult = Result
                If Not form.Modal Then form.Close()
            Finally
                mClosing = False
            End Try
        End Sub

        ' The host form's close box counts as Cancel, and is refused while Cancel is disabled.
        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            Dim form As Form = FindForm()
            If form Is mHostForm Then Return
            If mHostForm IsNot Nothing Then RemoveHandler mHostForm.FormClosing, AddressOf HostForm_FormClosing
            mHostForm = form
            If form IsNot Nothing Then AddHandler form.FormClosing, AddressOf HostForm_FormClosing
        End Sub

        Private Sub HostForm_FormClosing(sender As Object, e As FormClosingEventArgs)
            If mClosing OrElse e.CloseReason <> CloseReason.UserClosing Then Return
            If Not CancelEnabled Then
                e.Cancel = True
                Return
            End If
            RaiseEvent CloseFromCancel(Me, EventArgs.Empty)
            DirectCast(sender, Form).DialogResult = DialogResult.Cancel
        End Sub

        ''' <summary>The pages list: a page added joins the page area, hidden until shown.</summary>
        Private Class WizardPageCollection
            Inherits Collection(Of WizardPage)

            Private ReadOnly mOwner As Wizard

            Public Sub New(Owner As Wizard)
                mOwner = Owner
            End Sub

            Protected Overrides Sub InsertItem(Index As Integer, Item As WizardPage)
                If Item Is Nothing Then Throw New ArgumentNullException(NameOf(Item))
                MyBase.InsertItem(Index, Item)
                Item.Visible = False
                Item.Dock = DockStyle.Fill
                mOwner.pnlPages.Controls.Add(Item)
            End Sub

            Protected Overrides Sub RemoveItem(Index As Integer)
                mOwner.pnlPages.Controls.Remove(Me(Index))
                MyBase.RemoveItem(Index)
            End Sub

            Protected Overrides Sub SetItem(Index As Integer, Item As WizardPage)
                RemoveItem(Index)
                InsertItem(Index, Item)
            End Sub

        End Class

    End Class

End Namespace
