''' <summary>
''' The phase amplitude threshold dialog as the camera windows use it: the threshold in amplitude
''' units, and whether it applies to all regions of the recipe or only to the selected one.
''' </summary>
Public Interface IfrmPhaseAmplitude
    Property Threshold() As Single
    Property AllRegions() As Boolean
    ''' <summary>False hides the choice; the caller decides AllRegions itself.</summary>
    Property AllRegionsOptionEnabled() As Boolean
    Function ShowDialog() As DialogResult
End Interface
