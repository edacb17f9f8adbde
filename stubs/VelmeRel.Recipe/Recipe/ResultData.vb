' Part of the VelmeRel.Recipe stand-in: what the OutputWriter takes from a region's measured data
' (a VelmeRel.Algorithms akx_phase or akx_disp): the data files, and the grids and images it draws.
Imports VelmeRel.Algorithms
Imports VelmeRel.Utility

Namespace VelmeRel.Recipe

    Friend Module ResultData

        Private Function Measured(Node As AnalysisRecipeBase) As akx_phase
            Dim data As akx_phase = Node.Data
            If data Is Nothing Then Throw New InvalidOperationException("Region '" & Node.Name & "' has no measured data to save.")
            Return data
        End Function

        Public Sub SavePhase(Node As AnalysisRecipeBase, Filename As String, Options As AKMSaveOptions)
            Measured(Node).save(Filename, Options)
        End Sub

        ''' <summary>Saves the node's displacement file, made from its phase data when the node holds phase data.</summary>
        Public Sub SaveDisplacement(Node As AnalysisRecipeBase, Filename As String, Options As AKMSaveOptions)
            Dim data As akx_phase = Measured(Node)
            Dim disp As akx_disp = TryCast(data, akx_disp)
            If disp Is Nothing Then disp = New akx_disp(data)
            disp.save(Filename, Options)
        End Sub

        ''' <summary>The heights of measured data (row, column), NaN where there are none; Nothing without heights.</summary>
        Public Function HeightMap(Data As Object) As Single(,)
            Return HeightMap(Data, Nothing)
        End Function

        ''' <summary>The heights of measured data converted to Unit (kept in their own unit where Unit is Nothing).</summary>
        Public Function HeightMap(Data As Object, Unit As units.length) As Single(,)
            Dim phase As akx_phase = TryCast(Data, akx_phase)
            If phase Is Nothing Then Return Nothing
            Dim heights As Displacement = phase.heights()
            If heights IsNot Nothing AndAlso Unit IsNot Nothing Then heights = heights.val_as(Unit)
            Return If(heights Is Nothing, Nothing, heights.values)
        End Function

        ''' <summary>The phase of measured data, or its heights where it holds no phase.</summary>
        Public Function PhaseMap(Data As Object) As Single(,)
            Dim phase As akx_phase = TryCast(Data, akx_phase)
            If phase IsNot Nothing AndAlso phase.phase IsNot Nothing Then Return phase.phase.values
            Return HeightMap(Data)
        End Function

        ''' <summary>The mean camera image of measured data (or the image itself for an Intensity16).</summary>
        Public Function BrightnessBitmap(Data As Object) As Bitmap
            Dim image As Matrix16 = TryCast(Data, Matrix16)
            If image Is Nothing Then
                Dim phase As akx_phase = TryCast(Data, akx_phase)
                If phase Is Nothing Then Throw New InvalidOperationException("No measured data to draw.")
                image = phase.brightness()
            End If
            Return image.make_camera_bitmap()
        End Function

        Public Function IntensityBitmap(Image As Object) As Bitmap
            Return DirectCast(Image, Matrix16).make_bitmap()
        End Function
    End Module

End Namespace
