' Stand-in for the maker's VelmeRel.Recipe output naming (not served by any registry): path and file
' name templates with tags such as <TestId>, <RoiName> or <ProfileRuntime:D5>, filled per output.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace VelmeRel.Recipe

    Partial Public Class AnalysisRecipeBase

        ''' <summary>The tags every output template may use: the run metadata (when IncludeMetadata), &lt;RoiName&gt; and &lt;AcquireTimestamp&gt;.</summary>
        Public Shared Function TemplateVariables(IncludeMetadata As Boolean) As List(Of String)
            Dim result As New List(Of String)
            If IncludeMetadata Then result.AddRange({"<TestId>", "<LotId>", "<OperatorId>", "<ProductId>", "<SerialNumberId>"})
            result.Add("<RoiName>")
            result.Add("<AcquireTimestamp>")
            Return result
        End Function

        ''' <summary>Fills a path template with Values; throws TemplateUnknownVariablesException for a tag without value, TemplateInvalidFilenameException for a result a path cannot hold.</summary>
        Public Function FillAndCheckPathTemplate(Template As String, Values As Dictionary(Of String, String)) As String
            Dim filled As String = OutputTemplates.Fill(Template, Values)
            If Not OutputTemplates.IsValidPath(filled) Then Throw New TemplateInvalidFilenameException(filled)
            Return filled
        End Function

        ''' <summary>The files this analysis would write with the filename template (a full path template), with sample values for the run's tags.</summary>
        Public Function GenerateOutputFilenames(Template As String) As List(Of OutputFilename)
            Dim result As List(Of OutputFilename) = OutputTemplates.Generate(Me, Template, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
            OutputTemplates.MarkDuplicates(result)
            Return result
        End Function

        ''' <summary>The number of files the OutputWriter writes for this analysis: outputs whose save conditions hold (all outputs when IgnoreSaveConditions).</summary>
        Public Function OutputFileCount(IgnoreSaveConditions As Boolean) As Integer
            Return OutputTemplates.Targets(Me).Where(Function(o) IgnoreSaveConditions OrElse o.Config.ShouldSave(o.Node)).Sum(Function(o) OutputTemplates.FileCount(o))
        End Function
    End Class

    ''' <summary>Filling templates and finding which node each output configuration writes for.</summary>
    Friend Module OutputTemplates

        Private ReadOnly mTag As New Regex("<([A-Za-z_][A-Za-z0-9_ ]*)(?::([^<>]*))?>")

        ''' <summary>Replaces each &lt;Name&gt; / &lt;Name:format&gt; by its value (numbers formatted as asked).</summary>
        Public Function Fill(Template As String, Values As Dictionary(Of String, String)) As String
            Dim lookup As New Dictionary(Of String, String)(Values, StringComparer.OrdinalIgnoreCase)
            Dim unknown As New List(Of String)
            Dim filled As String = mTag.Replace(If(Template, ""),
                Function(m As Match)
                    Dim value As String = Nothing
                    If Not lookup.TryGetValue(m.Groups(1).Value, value) Then
                        unknown.Add(m.Value)
                        Return m.Value
                    End If
                    Return Format(value, m.Groups(2).Value)
                End Function)
            If unknown.Count > 0 Then Throw New TemplateUnknownVariablesException(Template, unknown)
            Return filled
        End Function

        Private Function Format(Value As String, Spec As String) As String
            If String.IsNullOrEmpty(Spec) Then Return Value
            Dim number As Double
            If Not Double.TryParse(Value, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Return Value
            If Spec.StartsWith("D", StringComparison.OrdinalIgnoreCase) OrElse Spec.StartsWith("X", StringComparison.OrdinalIgnoreCase) Then
                Return CLng(Math.Round(number)).ToString(Spec, CultureInfo.InvariantCulture)
            End If
            Return number.ToString(Spec, CultureInfo.InvariantCulture)
        End Function

        Public Function IsValidPath(PathText As String) As Boolean
            If String.IsNullOrWhiteSpace(PathText) Then Return False
            If PathText.IndexOfAny(Path.GetInvalidPathChars()) >= 0 OrElse PathText.IndexOfAny({"*"c, "?"c, """"c, "<"c, ">"c, "|"c}) >= 0 Then Return False
            ' A colon only after a drive letter.
            Dim colon As Integer = PathText.IndexOf(":"c)
            Return colon < 0 OrElse (colon = 1 AndAlso PathText.IndexOf(":"c, 2) < 0)
        End Function

        Public Function IsValidFilename(Name As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(Name) AndAlso Name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 AndAlso Name.IndexOfAny({"*"c, "?"c, """"c, "<"c, ">"c, "|"c, ":"c, "\"c, "/"c}) < 0
        End Function

        ''' <summary>Every (configuration, node) pair of the tree below Root: an output to write.</summary>
        Public Function Targets(Root As AnalysisRecipeBase) As List(Of Output)
            Dim result As New List(Of Output)
            Dim nodes As New List(Of AnalysisRecipeBase) From {Root}
            nodes.AddRange(Root.Descendants)
            For Each node As AnalysisRecipeBase In nodes
                For Each config As OutputConfig In node.LocalOutputConfig
                    If config Is Nothing Then Continue For
                    For Each target As AnalysisRecipeBase In TargetsOf(node, config)
                        result.Add(New Output(config, target))
                    Next
                Next
            Next
            Return result
        End Function

        Private Function TargetsOf(Node As AnalysisRecipeBase, Config As OutputConfig) As List(Of AnalysisRecipeBase)
            If Config.TopLevelOnly Then
                If String.IsNullOrEmpty(Config.TopLevelPartitionFullPathEnding) Then Return New List(Of AnalysisRecipeBase) From {Node}
                Dim all As New List(Of AnalysisRecipeBase) From {Node}
                all.AddRange(Node.Descendants)
                Return all.Where(Function(n) n.FullNameWithinRecipe.EndsWith(Config.TopLevelPartitionFullPathEnding, StringComparison.OrdinalIgnoreCase)).ToList()
            End If
            If TypeOf Node Is ROI Then Return New List(Of AnalysisRecipeBase) From {Node}
            Return Node.Descendants.Where(Function(n) TypeOf n Is ROI).ToList()
        End Function

        ''' <summary>How many files an output writes (intensity image sets write one file per image).</summary>
        Public Function FileCount(Target As Output) As Integer
            Dim images As OutputConfigIntensityImages = TryCast(Target.Config, OutputConfigIntensityImages)
            If images Is Nothing Then Return 1
            Return Math.Max(1, Math.Max(images.FilenamePrefix.Count, images.MaxSuffix + 1))
        End Function

        ''' <summary>The template values of an output: the run's Values, then the node's name and its gauges' results (NaN before a result).</summary>
        Public Function ValuesFor(Target As Output, Values As Dictionary(Of String, String)) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(Values, StringComparer.OrdinalIgnoreCase)
            For Each name As String In {"TestId", "LotId", "OperatorId", "ProductId", "SerialNumberId"}
                If Not result.ContainsKey(name) Then result(name) = name
            Next
            Dim stamp As String = DateTime.Now.ToString("yyyyMMddTHHmmss", CultureInfo.InvariantCulture)
            For Each name As String In {"Timestamp", "AcquireTimestamp", "ProfileStartTimestamp"}
                If Not result.ContainsKey(name) Then result(name) = stamp
            Next
            result("RoiName") = If(Target.Node.Name = "", "Recipe", Target.Node.Name)
            Dim n As AnalysisRecipeBase = Target.Node
            While n IsNot Nothing
                For Each g As AnalysisGaugeDefinition In n.LocalGauges
                    If Not result.ContainsKey(g.Name) Then result(g.Name) = "NaN"
                    If Not result.ContainsKey(g.Name & "_PwfResult") Then result(g.Name & "_PwfResult") = AnalysisGaugeResult.GaugeResult.NaN.ToString()
                Next
                n = n.Parent
            End While
            For Each r As AnalysisGaugeResult In Target.Node.CalculatedGauges
                result(r.GaugeDef.Name) = r.FormattedValue
                result(r.GaugeDef.Name & "_PwfResult") = r.Result.ToString()
            Next
            Return result
        End Function

        ''' <summary>The file names Template gives for each output of Root (the suffix and extension of its configuration added).</summary>
        Public Function Generate(Root As AnalysisRecipeBase, Template As String, Values As Dictionary(Of String, String)) As List(Of AnalysisRecipeBase.OutputFilename)
            Dim result As New List(Of AnalysisRecipeBase.OutputFilename)
            For Each target As Output In Targets(Root)
                For Each filename As String In FileNames(target, Template, ValuesFor(target, Values))
                    Dim name As String = Path.GetFileName(filename.Replace("\"c, Path.DirectorySeparatorChar))
                    result.Add(New AnalysisRecipeBase.OutputFilename With {.Filename = filename, .Valid = IsValidPath(filename) AndAlso IsValidFilename(name)})
                Next
            Next
            Return result
        End Function

        ''' <summary>The full file names of one output: the filled template, the configuration's suffix, an image number where it writes several, and its extension.</summary>
        Public Function FileNames(Target As Output, Template As String, Values As Dictionary(Of String, String)) As List(Of String)
            Dim stem As String = Fill(Template, Values) & Fill(Target.Config.EffectiveSuffix(), Values)
            Dim result As New List(Of String)
            Dim images As OutputConfigIntensityImages = TryCast(Target.Config, OutputConfigIntensityImages)
            If images Is Nothing Then
                result.Add(stem & "." & Target.Config.Extension)
                Return result
            End If
            Dim perPrefix As Integer = images.MaxSuffix + 1
            For i As Integer = 0 To FileCount(Target) - 1
                Dim prefix As String = If(i < images.FilenamePrefix.Count, images.FilenamePrefix(i), "")
                Dim number As Integer = (i Mod perPrefix) + If(images.ZeroBasedFilename, 0, 1)
                Dim dir As String = Path.GetDirectoryName(stem.Replace("\"c, Path.DirectorySeparatorChar))
                Dim file As String = Path.GetFileName(stem.Replace("\"c, Path.DirectorySeparatorChar))
                Dim name As String = If(prefix = "", "", prefix & "_") & file & "_" & number.ToString(CultureInfo.InvariantCulture) & "." & images.Extension
                result.Add(If(String.IsNullOrEmpty(dir), name, Path.Combine(dir, name)))
            Next
            Return result
        End Function

        Public Sub MarkDuplicates(Names As List(Of AnalysisRecipeBase.OutputFilename))
            For Each group As IGrouping(Of String, AnalysisRecipeBase.OutputFilename) In Names.GroupBy(Function(n) n.Filename.Replace("/"c, "\"c), StringComparer.OrdinalIgnoreCase)
                If group.Count() > 1 Then
                    For Each n As AnalysisRecipeBase.OutputFilename In group
                        n.Duplicate = True
                    Next
                End If
            Next
        End Sub
    End Module

End Namespace
