Imports VelmeRel.Controls

''' <summary>
''' Asks for a thermocouple's new name. OK is refused for a blank name or one that another
''' thermocouple already has (ExistingThermocoupleNames, compared without case).
''' </summary>
Public Class frmThermocoupleNameDialog
    Inherits OkCancelDialog

    Private txtName As TextBox
    ''' <summary>
    ''' The OK check does not skip the thermocouple's current name. The caller must therefore fill
    ''' this list with the other thermocouples' names only, or keeping a name unchanged is refused.
    ''' </summary>
    Private mExistingThermocoupleNames As New List(Of String)

    Public Sub New(ByVal ThermocoupleNumber As Integer)
        Text = "Rename Thermocouple"
        ClientSize = New Size(300, 100)
        Controls.Add(New Label With {.Text = "Name of thermocouple " & ThermocoupleNumber, .AutoSize = True, .Location = New Point(12, 14)})
        ' MaxLength limits only what the user types. Text set through ThermocoupleName is not cut
        ' to 32 characters.
        txtName = New TextBox With {.Location = New Point(12, 34), .Width = 276, .MaxLength = 32}
        Controls.Add(txtName)
    End Sub

    ''' <summary>The names of the other thermocouples.</summary>
    Public ReadOnly Property ExistingThermocoupleNames As List(Of String)
        Get
            Return mExistingThermocoupleNames
        End Get
    End Property

    Public Property ThermocoupleName As String
        Get
            ' Trimming here means both the checks and the caller see the name without surrounding
            ' spaces.
            Return txtName.Text.Trim
        End Get
        Set(value As String)
            txtName.Text = value
        End Set
    End Property

    Protected Overrides Sub OK_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim message As String = String.Empty
        If String.IsNullOrWhiteSpace(ThermocoupleName) Then
            message = "The name cannot be empty."
        ElseIf mExistingThermocoupleNames.Any(Function(x) String.Equals(x, ThermocoupleName, StringComparison.OrdinalIgnoreCase)) Then
            message = "Another thermocouple is already named '" & ThermocoupleName & "'."
        End If
        If message <> String.Empty Then
            MessageBox.Show(message, "Rename Thermocouple", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtName.Focus()
            ' Leaving before MyBase.OK_Button_Click means the base OK handling never runs for a
            ' refused name, and focus returns to the text box for correction.
            Exit Sub
        End If
        MyBase.OK_Button_Click(sender, e)
    End Sub

End Class
