Option Explicit On
Option Strict On

Namespace IsmDialogs

    ''' <summary>
    ''' Asks the operator what becomes of a failed wafer. There is no close box: one of the choices
    ''' must be taken, and ShowDialog returns it.
    ''' </summary>
    Public Class WaferFailedDialog
        Inherits Form

        ''' <summary>
        ''' The choices in the order the constructor lays them out. mResult starts at ContinueFail,
        ''' the first member, until a button sets it.
        ''' </summary>
        Public Enum WaferFailedDialogResult
            ContinueFail
            ContinuePass
            RemovePass
            RemoveFail
            Retest
            ReviewResults
        End Enum

        ''' <summary>
        ''' Written only by the Click handlers that AddChoice attaches, and read back by ShowDialog
        ''' once the modal loop ends.
        ''' </summary>
        Private mResult As WaferFailedDialogResult

        ''' <summary>
        ''' IncludeRetestOption adds the Retest choice.
        ''' </summary>
        Public Sub New(ByVal IncludeRetestOption As Boolean)
            Text = "Wafer Failed"
            FormBorderStyle = FormBorderStyle.FixedDialog
            ControlBox = False
            StartPosition = FormStartPosition.CenterParent
            AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink
            ' A top-down, auto-sized flow, together with the form's GrowAndShrink, sizes the
            ' dialog to its buttons, so leaving out Retest makes the dialog shorter.
            Dim Panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(12)}
            Panel.Controls.Add(New Label With {.Text = "The wafer failed inspection. Choose how to continue:", .AutoSize = True})
            AddChoice(Panel, "Continue - Fail", WaferFailedDialogResult.ContinueFail)
            AddChoice(Panel, "Continue - Pass", WaferFailedDialogResult.ContinuePass)
            AddChoice(Panel, "Remove Wafer - Pass", WaferFailedDialogResult.RemovePass)
            AddChoice(Panel, "Remove Wafer - Fail", WaferFailedDialogResult.RemoveFail)
            ' Retest goes between Remove Wafer - Fail and Review Results, and only when the caller
            ' asks for it.
            If IncludeRetestOption Then AddChoice(Panel, "Retest", WaferFailedDialogResult.Retest)
            AddChoice(Panel, "Review Results", WaferFailedDialogResult.ReviewResults)
            Controls.Add(Panel)
        End Sub

        Private Sub AddChoice(ByVal Panel As FlowLayoutPanel, ByVal Caption As String, ByVal Choice As WaferFailedDialogResult)
            ' The button's Name is the choice's enum name, so each button can be found by the
            ' result it stands for.
            Dim b As New Button With {.Text = Caption, .Size = New Size(220, 32), .Name = Choice.ToString}
            ' The lambda captures this call's Choice, so each button records its own value.
            ' Setting DialogResult ends the modal ShowDialog.
            AddHandler b.Click, Sub(s, e)
                                    mResult = Choice
                                    DialogResult = DialogResult.OK
                                End Sub
            Panel.Controls.Add(b)
        End Sub

        ''' <summary>
        ''' Shadows hides Form.ShowDialog. Only a call made through a WaferFailedDialog reference
        ''' gets the choice; a call through a Form reference gets the base DialogResult.
        ''' </summary>
        Public Shadows Function ShowDialog() As WaferFailedDialogResult
            ' The base result is OK for every choice, so it is ignored in favour of mResult.
            MyBase.ShowDialog()
            Return mResult
        End Function

    End Class

End Namespace
