' Builds a dialog that hosts the panel of a new OvenParameters instance, sizes and centres it, and
' exposes that instance to the caller.
Imports System.Windows.Forms

Public Class OvenParametersDialog
    Dim mOvenParameters As OvenParameters
    Dim mOvenParametersPanel As Panel
    Public Sub New()
        Dim InitialHeight = ClientSize.Height - TableLayoutPanel1.Top
        Text = "Controller Parameters"
        mOvenParameters = New OvenParameters
        mOvenParametersPanel = OvenParameters.Control
        ' The client area is the panel plus 10 pixels each side, keeping the original space below
        ' TableLayoutPanel1's top; a 300-pixel panel gives width 320 and left edge 10.
        ClientSize = New Size(mOvenParametersPanel.Size.Width + 20, mOvenParametersPanel.Height + InitialHeight + 44)
        mOvenParametersPanel.Location = New Point(CInt(ClientSize.Width / 2 - mOvenParametersPanel.Width / 2), 18)
        Controls.Add(mOvenParametersPanel)
    End Sub
    Public ReadOnly Property OvenParameters As OvenParameters
        Get
            Return mOvenParameters
        End Get
    End Property
End Class
