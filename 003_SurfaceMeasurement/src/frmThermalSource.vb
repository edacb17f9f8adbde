Imports VelmeRel.Controls
Imports VelmeRel.Engine

''' <summary>
''' Chooses the Thermal Profiler's heat source: the oven's radiant heaters or the Sub Room Module
''' (convective), which needs its licence (ConvectiveEnabled).
''' </summary>
Public Class frmThermalSource
    Inherits OkCancelDialog

    Private rbRadiant As RadioButton
    Private rbConvective As RadioButton
    Private mThermalSource As AnalysisEngine.ThermalSource_t
    ''' <summary>
    ''' Defaults to True, which matches the convective button being enabled until ConvectiveEnabled
    ''' is set.
    ''' </summary>
    Private mConvectiveEnabled As Boolean = True

    Public Sub New()
        Text = "Thermal Source"
        ClientSize = New Size(300, 110)
        rbRadiant = New RadioButton With {.Text = "Radiant (oven heaters)", .AutoSize = True, .Location = New Point(16, 16)}
        rbConvective = New RadioButton With {.Text = "Convective (Sub Room Module)", .AutoSize = True, .Location = New Point(16, 42)}
        Controls.Add(rbRadiant)
        Controls.Add(rbConvective)
    End Sub

    Public Property ThermalSource As AnalysisEngine.ThermalSource_t
        Get
            If rbRadiant.Checked Then Return AnalysisEngine.ThermalSource_t.Radiant
            If rbConvective.Checked Then Return AnalysisEngine.ThermalSource_t.Convective
            ' Reached only when neither button is checked, for example before any value is set, so
            ' the value last stored is returned.
            Return mThermalSource
        End Get
        Set(value As AnalysisEngine.ThermalSource_t)
            mThermalSource = value
            ' Each button is checked only when the value matches it, so a value that is neither
            ' Radiant nor Convective leaves both unchecked and the getter falls back to
            ' mThermalSource.
            rbRadiant.Checked = (value = AnalysisEngine.ThermalSource_t.Radiant)
            rbConvective.Checked = (value = AnalysisEngine.ThermalSource_t.Convective)
        End Set
    End Property

    Public Property ConvectiveEnabled As Boolean
        Get
            Return mConvectiveEnabled
        End Get
        Set(value As Boolean)
            mConvectiveEnabled = value
            rbConvective.Enabled = value
            ' The label states the licence requirement whenever the choice is disabled.
            rbConvective.Text = If(value, "Convective (Sub Room Module)", "Convective (Sub Room Module, licence required)")
        End Set
    End Property

End Class
