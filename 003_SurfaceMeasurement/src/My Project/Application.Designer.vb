Namespace My

    ''' <summary>
    ''' The Visual Basic application model starts the program with frmMain as its main form.
    ''' </summary>
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SurfaceMeasurement.frmMain
        End Sub

    End Class

End Namespace
