' Stand-in for the measurement pipeline of the maker's analysis engine (not served by any registry):
' one acquisition of the simulated camera, analysed region by region with the recipe's gauges
' (VelmeRel.Algorithms.Gauges) on the height map of the current data file, and saved by the
' recipe's output writer (VelmeRel.Recipe).
Imports System.Globalization
Imports VelmeRel.Algorithms
Imports VelmeRel.Engine.Drivers
Imports VelmeRel.Recipe

Namespace VelmeRel.Engine

    Friend NotInheritable Class Measurement

        Private Sub New()
        End Sub

        ''' <summary>Runs one measurement (on the engine's worker thread) and raises its events.</summary>
        Public Shared Sub Run(Processor As RecipeProcessor, ProfileAcqIndex As Integer, OnDemandIndex As Integer, Manual As Boolean)
            Dim camera As SimulatedCamera = TryCast(DriverMgr.singleton.drv_camera(), SimulatedCamera)
            Dim timestamp As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
            Dim frames As List(Of Intensity16) = DriverMgr.singleton.drv_camera().grab()

            ' The result is a copy of the recipe (a new Id for each measurement), whose regions get the data.
            Dim source As akx_recipe = Processor.AkxRecipe
            Dim result As akx_recipe = If(source Is Nothing, FullFieldRecipe(), New akx_recipe(source, AnalysisRecipeBase.CopyFilter.ExactCopy))
            result.Id = Guid.NewGuid()
            Dim analysis As AnalysisRecipe = If(ProfileAcqIndex < 0, result.OnDemand, result.ProfileAcq(ProfileAcqIndex))

            ' Every result has its writer (the windows subscribe to it); it writes only when SaveResults.
            Dim values As Dictionary(Of String, String) = result.TemplateValues()
            values("Timestamp") = DateTime.Now.ToString("yyyy-MM-dd HH\hmm\mss\s", CultureInfo.InvariantCulture)
            values("AcquisitionIndex") = If(ProfileAcqIndex < 0, OnDemandIndex, ProfileAcqIndex).ToString(CultureInfo.InvariantCulture)
            For Each pair As KeyValuePair(Of String, String) In Processor.MetadataOverrideGlobal
                values(pair.Key) = pair.Value
            Next
            ' Acquisitions of the profiler's manual mode go where its manual settings say.
            Dim path As String = If(Manual, Processor.ManualSavePath, Processor.SavePath)
            Dim name As String = If(Manual, Processor.ManualSaveFilename, Processor.SaveFilename)
            Dim writer As New OutputWriter(analysis, path, name, values)
            writer.IntensityImages = frames

            Dim e As New EventResult(result, ProfileAcqIndex, frames, writer, timestamp)
            EventMgr.singleton.RaiseANALYSIS_START(e)

            If Not Processor.SkipRecipeAnalysis Then
                Dim data As SimulatedDataFile = If(camera Is Nothing, Nothing, camera.CurrentData)
                Dim regions As List(Of ROI) = analysis.Descendants.OfType(Of ROI)().ToList()
                Dim size As Size = DriverMgr.singleton.drv_camera().resolution
                For i As Integer = 0 To regions.Count - 1
                    Analyse(regions(i), data, frames, size)
                    EventMgr.singleton.RaiseROI_ANALYZED(New EventRoiAnalyzed(result, ProfileAcqIndex, i + 1, regions.Count))
                Next
                analysis.SourceSize = size
            End If

            EventMgr.singleton.RaiseANALYSIS_END(e)

            If Processor.SaveResults Then
                Processor.AddBackLog(1)
                AddHandler writer.SaveComplete, Sub(sender, args)
                                                    If Manual Then Processor.ManualSavePathActual = writer.OutputPath Else Processor.SavePathActual = writer.OutputPath
                                                    Processor.FilesSaved(writer.SavedFiles.Count)
                                                    Processor.AddBackLog(-1)
                                                    EventMgr.singleton.RaiseSAVE_COMPLETE(e)
                                                End Sub
                writer.Start()
            End If
        End Sub

        ''' <summary>The recipe measured when none is set: one region over the full field.</summary>
        Private Shared Function FullFieldRecipe() As akx_recipe
            Dim recipe As New akx_recipe()
            recipe.OnDemand = New AnalysisRecipe()
            recipe.OnDemand.Children.Add(New ROI("FullField"))
            Return recipe
        End Function

        ''' <summary>Gives Region the data of its area and calculates its gauges.</summary>
        Private Shared Sub Analyse(Region As ROI, Data As SimulatedDataFile, Frames As List(Of Intensity16), Size As Size)
            Region.Data = RegionData.Make(Region, Data, Frames, Size)
            Region.CalculatedGauges.Clear()
            For Each definition As AnalysisGaugeDefinition In RegionData.Gauges(Region)
                Region.CalculatedGauges.Add(RegionData.Calculate(definition, Region.Data))
            Next
        End Sub

    End Class

End Namespace
