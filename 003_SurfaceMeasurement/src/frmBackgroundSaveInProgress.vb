Imports VelmeRel.Engine

''' <summary>
''' Shown while the analysis engine still analyzes and saves a run's results: the queue, the files
''' saved and the memory the program uses, every half second. TimerTick lets the owner hide the
''' window once the engine is idle.
''' </summary>
Public Class frmBackgroundSaveInProgress
    Inherits System.Windows.Forms.Form

    Public Event TimerTick(ByVal sender As Object)

    Private WithEvents tmrUpdate As System.Windows.Forms.Timer
    Private lblQueue As Label
    Private lblFilesSaved As Label
    Private lblMemory As Label

    Public Sub New()
        Text = "Saving Results"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        ShowInTaskbar = False
        ClientSize = New Size(300, 110)
        Controls.Add(New Label With {.Text = "Analysis and saving of the results are in progress...", .AutoSize = True, .Location = New Point(12, 12)})
        lblQueue = New Label With {.AutoSize = True, .Location = New Point(12, 40)}
        lblFilesSaved = New Label With {.AutoSize = True, .Location = New Point(12, 60)}
        lblMemory = New Label With {.AutoSize = True, .Location = New Point(12, 80)}
        Controls.AddRange(New Control() {lblQueue, lblFilesSaved, lblMemory})
        tmrUpdate = New System.Windows.Forms.Timer With {.Interval = 500}
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Visible Then ShowProgress()
        tmrUpdate.Enabled = Visible
    End Sub

    Private Sub ShowProgress()
        lblQueue.Text = "Analysis Queue: " & RecipeProcessor.singleton.BackLog
        lblFilesSaved.Text = "Files Saved: " & RecipeProcessor.singleton.TotalFilesSaved
        lblMemory.Text = "Memory Used: " & (Process.GetCurrentProcess.WorkingSet64 \ (1024 * 1024)) & " MB"
    End Sub

    Private Sub tmrUpdate_Tick(sender As Object, e As EventArgs) Handles tmrUpdate.Tick
        ShowProgress()
        RaiseEvent TimerTick(Me)
    End Sub

End Class
