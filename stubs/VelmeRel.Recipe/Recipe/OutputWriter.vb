' Stand-in for the maker's VelmeRel.Recipe OutputWriter (not served by any registry): after an
' analysis, writes the result files its output configurations ask for (data files, images, the
' gauge report) to the folder and file names the path and filename templates give, raising
' RoiOutputSaveComplete for each file written.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading
Imports VelmeRel.Algorithms
Imports VelmeRel.Utility

Namespace VelmeRel.Recipe

    Public Class OutputWriter

        ''' <summary>One output written.</summary>
        Public Class RoiOutputSaveCompleteEventArgs
            Inherits EventArgs

            Public Sub New(Output As Output)
                Me.Output = Output
            End Sub

            Public ReadOnly Property Output As Output
        End Class

        Public Event RoiOutputSaveComplete As EventHandler(Of RoiOutputSaveCompleteEventArgs)
        ''' <summary>Raised once when every output has been written (or the writer was cancelled).</summary>
        Public Event SaveComplete As EventHandler

        Private ReadOnly mAnalysis As AnalysisRecipe
        Private ReadOnly mPathTemplate As String
        Private ReadOnly mFilenameTemplate As String
        Private ReadOnly mValues As Dictionary(Of String, String)
        Private mCancelled As Boolean
        Private mThread As Thread

        ''' <summary>
        ''' A writer of Analysis's outputs. PathTemplate gives the folder and FilenameTemplate the file
        ''' name (without extension) of each output; Values fills their tags (TestId, Timestamp,
        ''' ProfileRuntime ...); each output adds RoiName and the gauge values of its node.
        ''' </summary>
        Public Sub New(Analysis As AnalysisRecipe, PathTemplate As String, FilenameTemplate As String, Values As Dictionary(Of String, String))
            mAnalysis = Analysis
            mPathTemplate = If(PathTemplate, "")
            mFilenameTemplate = If(String.IsNullOrWhiteSpace(FilenameTemplate), "<TestId>_<RoiName>", FilenameTemplate)
            mValues = If(Values, New Dictionary(Of String, String))
        End Sub

        ''' <summary>The full-field intensity images of the acquisition (Intensity16), for OutputConfigIntensityImages.</summary>
        Public Property IntensityImages As IList

        ''' <summary>The folder the outputs go to (the path template filled).</summary>
        Public ReadOnly Property OutputPath As String
            Get
                Return ToLocalPath(OutputTemplates.Fill(mPathTemplate, mValues))
            End Get
        End Property

        ''' <summary>The full paths of the files written so far.</summary>
        Public ReadOnly Property SavedFiles As New List(Of String)

        Public ReadOnly Property Cancelled As Boolean
            Get
                Return mCancelled
            End Get
        End Property

        ''' <summary>Stops writing: outputs not yet written are skipped.</summary>
        Public Sub Cancel()
            mCancelled = True
        End Sub

        ''' <summary>Writes the outputs on a background thread.</summary>
        Public Sub Start()
            mThread = New Thread(AddressOf Write) With {.IsBackground = True, .Name = "OutputWriter"}
            mThread.Start()
        End Sub

        ''' <summary>Writes every output whose save conditions hold, raising RoiOutputSaveComplete after each file.</summary>
        Public Sub Write()
            Try
                ForEachTarget(AddressOf WriteTarget)
            Finally
                RaiseEvent SaveComplete(Me, EventArgs.Empty)
            End Try
        End Sub

        ''' <summary>Draws the images that are not saved, for the windows that show them at the analysis end.</summary>
        Public Sub Draw()
            ForEachTarget(AddressOf DrawTarget)
        End Sub

        Private Sub ForEachTarget(Job As Action(Of Output))
            For Each target As Output In OutputTemplates.Targets(mAnalysis)
                If mCancelled Then Exit For
                Try
                    Job(target)
                Catch ex As Exception
                    ' One output that cannot be drawn or written (no data, a template tag without
                    ' value, a full disk) is logged and the others still are.
                    Dim message As String = target.Config.ToString() & " of '" & target.Node.Name & "': " & ex.Message
                    SyncLock Errors
                        Errors.Add(message)
                    End SyncLock
                    LogFile.error("OutputWriter", message)
                End Try
            Next
        End Sub

        ''' <summary>Why outputs could not be written, one line each.</summary>
        Public ReadOnly Property Errors As New List(Of String)

        ''' <summary>Images that are not saved are still drawn (Draw), for the windows that show them.</summary>
        Private Sub DrawTarget(Target As Output)
            Dim imageConfig As OutputConfigImage = TryCast(Target.Config, OutputConfigImage)
            If imageConfig Is Nothing OrElse TypeOf imageConfig Is OutputConfigIntensityImages OrElse Target.Config.ShouldSave(Target.Node) OrElse Target.Node.Data Is Nothing Then Return
            Record(New Output(Target.Config, Target.Node) With {.Image = ResultImages.Render(Target.Node, imageConfig, OutputTemplates.ValuesFor(Target, mValues))})
        End Sub

        Private Sub WriteTarget(Target As Output)
            If Not Target.Config.ShouldSave(Target.Node) Then Return
            Dim values As Dictionary(Of String, String) = OutputTemplates.ValuesFor(Target, mValues)
            Dim template As String = mPathTemplate.TrimEnd("\"c, "/"c) & If(mPathTemplate = "", "", "\") & mFilenameTemplate
            Dim names As List(Of String) = OutputTemplates.FileNames(Target, template, values)
            For i As Integer = 0 To names.Count - 1
                If mCancelled Then Return
                Dim filename As String = ToLocalPath(names(i))
                Dim dir As String = Path.GetDirectoryName(Path.GetFullPath(filename))
                If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
                Dim written As New Output(Target.Config, Target.Node)
                WriteOne(written, filename, i, values)
                written.SavedFilename = filename
                SyncLock SavedFiles
                    SavedFiles.Add(filename)
                End SyncLock
                Record(written)
                RaiseEvent RoiOutputSaveComplete(Me, New RoiOutputSaveCompleteEventArgs(written))
            Next
        End Sub

        ''' <summary>Adds an output to its node's Outputs and to the analysis root's.</summary>
        Private Sub Record(Item As Output)
            SyncLock Item.Node.Outputs
                Item.Node.Outputs.Add(Item)
            End SyncLock
            If Item.Node IsNot mAnalysis Then
                SyncLock mAnalysis.Outputs
                    mAnalysis.Outputs.Add(Item)
                End SyncLock
            End If
        End Sub

        Private Shared Function ToLocalPath(Text As String) As String
            Return Text.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
        End Function

        Private Sub WriteOne(Target As Output, Filename As String, Index As Integer, Values As Dictionary(Of String, String))
            Dim config As OutputConfig = Target.Config
            Select Case True
                Case TypeOf config Is OutputConfigAkxPhase
                    ResultData.SavePhase(Target.Node, Filename, DirectCast(config, OutputConfigAkxPhase).SaveOptions)
                Case TypeOf config Is OutputConfigAkxDisp
                    ResultData.SaveDisplacement(Target.Node, Filename, DirectCast(config, OutputConfigAkxDisp).SaveOptions)
                Case TypeOf config Is OutputConfigRecipeReport
                    File.WriteAllText(Filename, Report(Target.Node, DirectCast(config, OutputConfigRecipeReport)))
                Case TypeOf config Is OutputConfigIntensityImages
                    If IntensityImages Is Nothing OrElse Index >= IntensityImages.Count Then Throw New InvalidOperationException("No intensity image " & Index & " to save.")
                    SaveImage(Target, ResultData.IntensityBitmap(IntensityImages(Index)), Filename)
                Case TypeOf config Is OutputConfigImage
                    SaveImage(Target, ResultImages.Render(Target.Node, DirectCast(config, OutputConfigImage), Values), Filename)
            End Select
        End Sub

        Private Shared Sub SaveImage(Target As Output, Image As Bitmap, Filename As String)
            Target.Image = Image
            Image.Save(Filename, DirectCast(Target.Config, OutputConfigImage).ImageFormat)
        End Sub

        ''' <summary>The report: a summary line, then one line per gauge result of each region (comma separated).</summary>
        Friend Shared Function Report(Node As AnalysisRecipeBase, Config As OutputConfigRecipeReport) As String
            Dim sb As New StringBuilder
            If Config.Summary Then sb.AppendLine("Summary," & Node.GaugeResultSummary.ToString())
            If (Config.Content And OutputConfigRecipeReport.ContentValue.GaugeResults) <> 0 Then
                sb.AppendLine("Region,Gauge,Value,Unit,Result")
                Dim nodes As New List(Of AnalysisRecipeBase) From {Node}
                nodes.AddRange(Node.Descendants)
                For Each n As AnalysisRecipeBase In nodes
                    For Each r As AnalysisGaugeResult In n.CalculatedGauges
                        If Config.GaugeName.HasValue AndAlso Not String.Equals(r.GaugeDef.Gauge.name.ToString(), Config.GaugeName.Value.ToString(), StringComparison.OrdinalIgnoreCase) Then Continue For
                        Dim unit As String = If(r.Value Is Nothing OrElse r.Value.unit Is Nothing, "", r.Value.unit.abbr)
                        sb.AppendLine(String.Join(",", {Csv(If(n.FullNameWithinRecipe = "", n.Name, n.FullNameWithinRecipe)), Csv(r.GaugeDef.Name), r.FormattedValue, unit, r.Result.ToString()}))
                    Next
                Next
            End If
            Return sb.ToString()
        End Function

        Private Shared Function Csv(Text As String) As String
            If Text.IndexOfAny({","c, """"c}) < 0 Then Return Text
            Return """" & Text.Replace("""", """""") & """"
        End Function
    End Class

End Namespace
