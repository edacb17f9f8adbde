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

        ''' <summary>The result of the newest acquisition of a profile.</summary>
        Private Shared mProfileResult As akx_recipe

        Private Sub New()
        End Sub

        ''' <summary>The output template values a measurement of Recipe starts from: the recipe's ids and the time.</summary>
        Friend Shared Function TemplateValues(Recipe As akx_recipe) As Dictionary(Of String, String)
            Dim values As Dictionary(Of String, String) = If(Recipe Is Nothing, New Dictionary(Of String, String), Recipe.TemplateValues())
            values("Timestamp") = DateTime.Now.ToString("yyyy-MM-dd HH\hmm\mss\s", CultureInfo.InvariantCulture)
            Return values
        End Function

        ''' <summary>Runs one measurement (on the engine's worker thread) and raises its events.</summary>
        Public Shared Sub Run(Processor As RecipeProcessor, ProfileAcqIndex As Integer, OnDemandIndex As Integer, Manual As Boolean)
            Dim camera As SimulatedCamera = TryCast(DriverMgr.singleton.drv_camera(), SimulatedCamera)
            Dim timestamp As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
            Dim frames As List(Of Intensity16) = DirectCast(DriverMgr.singleton.drv_camera_trigger(), SimulatedCameraTrigger).Grab(DriverMgr.singleton.drv_camera())

            ' The result is a copy of the recipe (a new Id for each measurement), whose regions get the data;
            ' a profile's later acquisition carries the measured acquisitions before it, as the profiler
            ' reads every acquisition tab from the newest result.
            Dim source As akx_recipe = Processor.AkxRecipe
            Dim result As akx_recipe = If(source Is Nothing, FullFieldRecipe(), New akx_recipe(source, AnalysisRecipeBase.CopyFilter.ExactCopy))
            result.Id = Guid.NewGuid()
            If ProfileAcqIndex > 0 AndAlso mProfileResult IsNot Nothing Then
                For i As Integer = 0 To Math.Min(ProfileAcqIndex, mProfileResult.ProfileAcq.Count) - 1
                    result.ProfileAcq(i) = mProfileResult.ProfileAcq(i)
                Next
            End If
            If ProfileAcqIndex >= 0 Then mProfileResult = result
            Dim analysis As AnalysisRecipe = If(ProfileAcqIndex < 0, result.OnDemand, result.ProfileAcq(ProfileAcqIndex))

            ' Every result has its writer (the windows subscribe to it); it writes only when SaveResults.
            Dim values As Dictionary(Of String, String) = TemplateValues(result)
            values("AcquisitionIndex") = If(ProfileAcqIndex < 0, OnDemandIndex, ProfileAcqIndex).ToString(CultureInfo.InvariantCulture)
            ' The metadata of the regions' data: the engine's acquisition information, what the recipe
            ' carries (its ids and the camera exposure) and the overrides.
            Dim info As New AcquisitionInfo(ConfigMgr.singleton.acquisition_info)
            For Each pair As KeyValuePair(Of String, String) In result.TemplateValues()
                info(pair.Key).set(pair.Value)
            Next
            If result.ExposureTime <> "" Then info(AcquisitionInfo.PropertyName.ExposureTime).set(result.ExposureTime)
            For Each pair As KeyValuePair(Of String, String) In Processor.MetadataOverrideGlobal
                values(pair.Key) = pair.Value
                info(pair.Key).set(pair.Value)
            Next
            ' Acquisitions of the profiler's manual mode go where its manual settings say.
            Dim path As String = If(Manual, Processor.ManualSavePath, Processor.SavePath)
            Dim name As String = If(Manual, Processor.ManualSaveFilename, Processor.SaveFilename)
            Dim writer As New OutputWriter(analysis, path, name, values)
            writer.IntensityImages = frames

            If Processor.PartTracker IsNot Nothing Then TrackParts(Processor, analysis, frames)
            Dim e As New EventResult(result, ProfileAcqIndex, frames, writer, timestamp)
            ' The grab is done: the windows may take the camera back (live view) before the analysis.
            EventMgr.singleton.RaiseDAQ_RESULT(e)
            EventMgr.singleton.RaiseANALYSIS_START(e)

            If Not Processor.SkipRecipeAnalysis Then
                Dim data As SimulatedDataFile = If(camera Is Nothing, Nothing, camera.CurrentData)
                Dim regions As List(Of ROI) = analysis.Descendants.OfType(Of ROI)().ToList()
                Dim size As Size = DriverMgr.singleton.drv_camera().resolution
                For i As Integer = 0 To regions.Count - 1
                    ' A region's own overrides (the serial number scanned on its part) come on top.
                    Dim own As New AcquisitionInfo(info)
                    If Processor.MetadataOverridePerROI IsNot Nothing AndAlso Processor.MetadataOverridePerROI.ContainsKey(regions(i).Name) Then
                        For Each pair As KeyValuePair(Of String, String) In Processor.MetadataOverridePerROI(regions(i).Name)
                            ' A name given as a PropertyName reaches the dictionary as its number.
                            own(If(IsNumeric(pair.Key), CType(CInt(pair.Key), AcquisitionInfo.PropertyName).ToString(), pair.Key)).set(pair.Value)
                        Next
                    End If
                    Analyse(regions(i), data, frames, size, own)
                    EventMgr.singleton.RaiseROI_ANALYZED(New EventRoiAnalyzed(result, ProfileAcqIndex, i + 1, regions.Count))
                Next
                analysis.SourceSize = size
            End If

            ' The images shown at the analysis end are drawn by then.
            writer.Draw()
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

        ''' <summary>
        ''' Part tracking: the tracker (the part-tracking window) finds its model in its search area of
        ''' the grabbed picture; each part found becomes a region of the tracked-parts group (measured
        ''' with the group's gauges and filters) carrying its occurrence, relative to the search area.
        ''' </summary>
        Private Shared Sub TrackParts(Processor As RecipeProcessor, Analysis As AnalysisRecipe, Frames As List(Of Intensity16))
            Dim group As Group = Analysis.GroupFromFullNameWithinRecipe(Processor.TrackedPartsGroup)
            If group Is Nothing OrElse Frames.Count = 0 Then Return
            Dim tracker As Object = Processor.PartTracker.PartTracker
            Dim size As Size = Frames(0).size
            Dim area As Rectangle = tracker.SearchAreaBounds(0).AbsoluteRectangle(size)
            area.Intersect(New Rectangle(Point.Empty, size))
            tracker.AssignTargetImage(New akx_phase With {.intensity = Frames}.crop(area).brightness())
            For Each o As Object In tracker.Search().Occurrence
                Dim bounds As RectangleF = o.Bounds
                bounds.Offset(area.Location)
                group.Children.Add(New ROI(CStr(o.Name), New NormalizedRectangle(bounds, size)) With {.Occurrence = o})
            Next
        End Sub

        ''' <summary>The recipe measured when none is set: one region over the full field.</summary>
        Private Shared Function FullFieldRecipe() As akx_recipe
            Dim recipe As New akx_recipe()
            recipe.OnDemand = New AnalysisRecipe()
            recipe.OnDemand.Children.Add(New ROI("FullField"))
            Return recipe
        End Function

        ''' <summary>Gives Region the data of its area and calculates its gauges.</summary>
        Private Shared Sub Analyse(Region As ROI, Data As SimulatedDataFile, Frames As List(Of Intensity16), Size As Size, Info As AcquisitionInfo)
            Dim made As akx_disp = RegionData.Make(Region, Data, Frames, Size)
            made.metadata = Info
            If made.disp IsNot Nothing Then made.disp.metadata = made.metadata
            Region.Data = made
            Region.CalculatedGauges.Clear()
            For Each definition As AnalysisGaugeDefinition In RegionData.Gauges(Region)
                Region.CalculatedGauges.Add(RegionData.Calculate(definition, Region.Data))
            Next
        End Sub

    End Class

End Namespace
