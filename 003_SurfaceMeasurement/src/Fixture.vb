Imports VelmeRel.Engine
Imports VelmeRel.Utility

''' <summary>
''' The station's part fixture: a right and a left fixture whose horizontal distance apart must not
''' exceed what a grating in place allows. The station describes its fixture to the engine as a
''' device of type "Fixture" with a Separation and a MaximumSeparation, lengths with a unit
''' (for example &lt;Device Type="Fixture" Separation="2.5 in" MaximumSeparation="3 in"/&gt;).
''' </summary>
Public Class Fixture

    Private Sub New()
    End Sub

    ''' <summary>
    ''' True when the fixture is in its A position, close enough together to run with a grating in
    ''' place; a station without a fixture has nothing in the way.
    ''' </summary>
    Public Shared ReadOnly Property InAPosition() As Boolean
        Get
            For Each device As SimulatedDevice In SimulatedDevice.OfType("Fixture")
                Dim separation As New Single_w_length(device.Setting("Separation", "0 mm"))
                Dim maximum As New Single_w_length(device.Setting("MaximumSeparation", "0 mm"))
                If separation > maximum Then Return False
            Next
            Return True
        End Get
    End Property

End Class
