' Stand-in support for the Basler cameras of the maker's machines (not served by any registry): each
' <Device Type="PylonCamera" Model="acA4112-20um" Serial="40000001" Image="inspection.png"/> of
' Engine.xml is plugged in as a simulated pylon camera (Basler.Pylon.SimulatedCameras) when the engine
' starts. Without Image, its frames are the station camera's first frame.
Imports Basler.Pylon

Namespace VelmeRel.Engine

    Friend NotInheritable Class SimulatedPylonCameras

        Private Sub New()
        End Sub

        Public Shared Sub RegisterAll(Settings As StationSettings)
            Dim index As Integer = 0
            For Each d As StationSettings.DeviceSettings In Settings.DevicesOfType("PylonCamera")
                index += 1
                Dim model As String = d.Attribute("Model", "acA4112-20um")
                Dim serial As String = d.Attribute("Serial", (40000000 + index).ToString())
                If CameraFinder.Enumerate().Any(Function(c) c(CameraInfoKey.SerialNumber) = serial) Then Continue For
                Dim image As String = d.Attribute("Image")
                If String.IsNullOrWhiteSpace(image) Then
                    Using frame As Bitmap = DriverMgr.singleton.drv_camera().grab()(0).make_bitmap()
                        SimulatedCameras.Add(model, serial, frame)
                    End Using
                Else
                    SimulatedCameras.Add(model, serial, Settings.ResolvePath(image))
                End If
            Next
        End Sub

    End Class

End Namespace
