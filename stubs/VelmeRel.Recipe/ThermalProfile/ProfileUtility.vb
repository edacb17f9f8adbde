' Stand-in for the maker's VelmeRel.ThermalProfile.Utility (not served by any registry): which oven
' settings a thermal profile sets itself ("per profile") rather than taking them from the user.
Namespace VelmeRel.ThermalProfile.Utility

    Public Enum AutomatedActionValue
        Lower_Raise_Stage_Sample
        Enable_Top_Heater_Per_Profile
        Load_Top_Heater_Feedback_Thermocouple_Offset_Per_Profile
        Override_Oven_Balance_Per_Profile
        Setup_Temperature_Controller_Power_Output_Limit_Per_Profile
        Setup_Error_Band
    End Enum

    Public Module ProfileUtility

        ''' <summary>Parameter names of a CommandControllerConfiguration action and the setting each makes the profile's own.</summary>
        Private ReadOnly mControllerParameters As New Dictionary(Of String, AutomatedActionValue)(StringComparer.OrdinalIgnoreCase) From {
            {"TopHeaterEnabled", AutomatedActionValue.Enable_Top_Heater_Per_Profile},
            {"TopHeaterSetpointOffset", AutomatedActionValue.Load_Top_Heater_Feedback_Thermocouple_Offset_Per_Profile},
            {"OvenBalance", AutomatedActionValue.Override_Oven_Balance_Per_Profile},
            {"PowerOutputLimit", AutomatedActionValue.Setup_Temperature_Controller_Power_Output_Limit_Per_Profile}}

        ''' <summary>
        ''' The settings Profile sets itself: stage moves (Lower/Raise/Return/Move actions) make the
        ''' sample lowering automatic, a wait-for-temperature command sets the error band, and the
        ''' parameters of controller configuration commands set the heater settings they name.
        ''' </summary>
        Public Function AutomatedActions(Profile As InputProfile) As List(Of AutomatedActionValue)
            Dim result As New List(Of AutomatedActionValue)
            If Profile Is Nothing Then Return result
            For Each a As ProfileAction In Profile.ProfileActions
                Select Case a.Action
                    Case ProfileActionValue.LowerSearchArea, ProfileActionValue.RaiseSearchArea, ProfileActionValue.ReturnSearchArea, ProfileActionValue.MoveSearchArea
                        If Not result.Contains(AutomatedActionValue.Lower_Raise_Stage_Sample) Then result.Add(AutomatedActionValue.Lower_Raise_Stage_Sample)
                    Case ProfileActionValue.CommandWaitForTemperature
                        If Not result.Contains(AutomatedActionValue.Setup_Error_Band) Then result.Add(AutomatedActionValue.Setup_Error_Band)
                    Case ProfileActionValue.CommandControllerConfiguration
                        If a.Parameters Is Nothing Then Continue For
                        For Each item As Global.VelmeRel.Utility.property_item In a.Parameters
                            Dim value As AutomatedActionValue
                            If mControllerParameters.TryGetValue(item.name, value) AndAlso Not result.Contains(value) Then result.Add(value)
                        Next
                End Select
            Next
            Return result
        End Function

    End Module

End Namespace
