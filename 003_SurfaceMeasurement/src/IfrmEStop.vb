''' <summary>
''' The e-stop window as the main window holds it: shown modally when an e-stop arrives, its
''' message replaced by later e-stops, hidden when the e-stop clears.
''' </summary>
Public Interface IfrmEStop
    ''' <summary>The operator chose to end the program from the e-stop window.</summary>
    Event EndProgram_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    Property Message() As String
    ''' <summary>True (the default) keeps the window showing whether the e-stop is still engaged.</summary>
    Property PollEStopConditions() As Boolean
    Property AlarmAcknowledgeVisible() As Boolean
    Property TopMost() As Boolean
    ReadOnly Property Visible() As Boolean

    Function ShowDialog() As DialogResult
    Sub Hide()
End Interface
