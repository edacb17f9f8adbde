' Stand-in for the maker's VelmeRel.Recipe akx_recipe (not served by any registry): a measurement
' recipe file (.akx_recipe) with its on-demand analysis, one analysis per acquisition of a thermal
' profile, the profile itself and the program's additional settings. It is saved and loaded in the
' plain XML form written by RecipeXml (see the README).
Imports System.Collections.ObjectModel
Imports System.IO
Imports VelmeRel.Algorithms
Imports VelmeRel.ThermalProfile
Imports VelmeRel.Utility

Namespace VelmeRel.Recipe

    ''' <summary>Named sections of named text values that the program keeps in a recipe.</summary>
    Public Class ParameterDictionary
        Inherits Dictionary(Of String, Dictionary(Of String, String))

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Public Sub New(Other As ParameterDictionary)
            Me.New()
            For Each section As KeyValuePair(Of String, Dictionary(Of String, String)) In Other
                Add(section.Key, New Dictionary(Of String, String)(section.Value, StringComparer.OrdinalIgnoreCase))
            Next
        End Sub

        ''' <summary>Sets Key of Section to Value's text (invariant culture; an enum as its number), creating the section when needed.</summary>
        Public Sub SetValue(Section As String, Key As String, Value As Object)
            If Not ContainsKey(Section) Then Add(Section, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
            Me(Section)(Key) = If(Value Is Nothing, "", Convert.ToString(If(TypeOf Value Is [Enum], Convert.ToInt64(Value), Value), Globalization.CultureInfo.InvariantCulture))
        End Sub

        Public Function ContainsChildKey(Section As String, Key As String) As Boolean
            Return ContainsKey(Section) AndAlso Me(Section).ContainsKey(Key)
        End Function

        Public Sub RemoveChildKey(Section As String, Key As String)
            If ContainsKey(Section) Then Me(Section).Remove(Key)
        End Sub
    End Class

    ''' <summary>A measurement recipe.</summary>
    Public Class akx_recipe

        Public Sub New()
            Id = Guid.NewGuid()
            AKMFile = New AKMFile()
        End Sub

        ''' <summary>Loads a recipe file (.akx_recipe).</summary>
        Public Sub New(Filename As String)
            Me.New()
            RecipeXml.Load(Me, Filename)
            SourceFilename = Filename
        End Sub

        ''' <summary>A copy of Other (see AnalysisRecipeBase.CopyFilter); the copy keeps Other's Id.</summary>
        Public Sub New(Other As akx_recipe, Filter As AnalysisRecipeBase.CopyFilter)
            Id = Other.Id
            Name = Other.Name
            SourceFilename = Other.SourceFilename
            If Other.OnDemand IsNot Nothing Then OnDemand = New AnalysisRecipe(Other.OnDemand, Filter)
            For Each acq As AnalysisRecipe In Other.ProfileAcq
                ProfileAcq.Add(New AnalysisRecipe(acq, Filter))
            Next
            If Other.Profile IsNot Nothing Then Profile = New InputProfile(Other.Profile)
            If Other.AdditionalParameters IsNot Nothing Then AdditionalParameters = New ParameterDictionary(Other.AdditionalParameters)
            AKMFile = If(Other.AKMFile Is Nothing, New AKMFile(), New AKMFile(Other.AKMFile.save_to_byte_array()))
            akx_track = Other.akx_track
            For Each t As KeyValuePair(Of String, AKMFile) In Other.AdditionalAkxTrack
                AdditionalAkxTrack.Add(t.Key, t.Value)
            Next
            ExposureTime = Other.ExposureTime
            MotionSystemMeasurementPosition = Other.MotionSystemMeasurementPosition
            CommonPin1Location = Other.CommonPin1Location
            CommonMeasuredSide = Other.CommonMeasuredSide
            CommonInterfaceLocation = Other.CommonInterfaceLocation
            LotId = Other.LotId
            OperatorId = Other.OperatorId
            ProductId = Other.ProductId
            SerialNumberId = Other.SerialNumberId
            TestId = Other.TestId
        End Sub

        ''' <summary>Identifies a recipe and its copies (the results of one acquisition carry the recipe's Id).</summary>
        Public Property Id As Guid
        Public Property Name As String = ""
        ''' <summary>The file this recipe was loaded from or saved to, or empty.</summary>
        Public Property SourceFilename As String = ""

        ''' <summary>The analysis of an acquisition outside a profile (F12, Acquire).</summary>
        Public Property OnDemand As AnalysisRecipe = New AnalysisRecipe()
        ''' <summary>One analysis per acquisition of the profile (or per manual measurement), in order.</summary>
        Public ReadOnly Property ProfileAcq As New Collection(Of AnalysisRecipe)
        ''' <summary>The thermal profile, or Nothing.</summary>
        Public Property Profile As InputProfile

        Public Property AdditionalParameters As New ParameterDictionary
        ''' <summary>Further named entries (code scan regions, reference data, part tracking files ...) kept with the recipe.</summary>
        Public Property AKMFile As AKMFile
        ''' <summary>The part tracking settings, or Nothing.</summary>
        Public Property akx_track As Byte()
        ''' <summary>Further part tracking settings by name, read from the AKMFile entries named "&lt;name&gt;akx_track".</summary>
        Public ReadOnly Property AdditionalAkxTrack As New Dictionary(Of String, AKMFile)
        ''' <summary>The camera exposure the recipe was made with ("1500", or "1500,3000" for dual exposure).</summary>
        Public Property ExposureTime As String = ""
        ''' <summary>The stage height to measure at, or Nothing.</summary>
        Public Property MotionSystemMeasurementPosition As Single_w_length

        ''' <summary>The orientation shared by all regions, where the recipe gives one.</summary>
        Public Property CommonPin1Location As XYOrientation.Pin1Location_t?
        Public Property CommonMeasuredSide As XYOrientation.MeasuredSide_t?
        Public Property CommonInterfaceLocation As XYOrientation.InterfaceLocation_t?

        ''' <summary>The metadata of the run, filled into output templates.</summary>
        Public Property LotId As String = ""
        Public Property OperatorId As String = ""
        Public Property ProductId As String = ""
        Public Property SerialNumberId As String = ""
        Public Property TestId As String = ""

        ''' <summary>The length unit of the on-demand analysis.</summary>
        Public Property DataUnit As units.length
            Get
                Return OnDemand.DataUnit
            End Get
            Set(value As units.length)
                OnDemand.DataUnit = value
                For Each acq As AnalysisRecipe In ProfileAcq
                    acq.DataUnit = value
                Next
            End Set
        End Property

        Public Sub SetLotId(Value As String)
            LotId = If(Value, "")
        End Sub

        Public Sub SetOperatorId(Value As String)
            OperatorId = If(Value, "")
        End Sub

        Public Sub SetProductId(Value As String)
            ProductId = If(Value, "")
        End Sub

        Public Sub SetSerialNumberId(Value As String)
            SerialNumberId = If(Value, "")
        End Sub

        Public Sub SetTestId(Value As String)
            TestId = If(Value, "")
        End Sub

        ''' <summary>Adds a manual measurement (an acquisition the user starts) at Index of ProfileAcq.</summary>
        Public Sub InsertManualMeasurement(Analysis As AnalysisRecipe, Index As Integer)
            ProfileAcq.Insert(Index, Analysis)
        End Sub

        ''' <summary>Makes Profile this recipe's profile with one copy of Analysis per acquisition step, named by step time and setpoint.</summary>
        Public Sub ImportProfile(Profile As InputProfile, Analysis As AnalysisRecipe)
            Me.Profile = Profile
            ProfileAcq.Clear()
            For Each s As Integer In Profile.AcquisitionSteps()
                ProfileAcq.Add(New AnalysisRecipe(Analysis, AnalysisRecipeBase.CopyFilter.CopyReportingOnly) With {.Name = AcquisitionName(Profile, s)})
            Next
        End Sub

        ''' <summary>Replaces the profile, keeping one analysis per acquisition step (new ones copy the last one, or OnDemand).</summary>
        Public Sub UpdateProfile(Profile As InputProfile)
            Me.Profile = Profile
            Dim steps As List(Of Integer) = Profile.AcquisitionSteps()
            While ProfileAcq.Count > steps.Count
                ProfileAcq.RemoveAt(ProfileAcq.Count - 1)
            End While
            While ProfileAcq.Count < steps.Count
                Dim template As AnalysisRecipe = If(ProfileAcq.Count > 0, ProfileAcq(ProfileAcq.Count - 1), OnDemand)
                ProfileAcq.Add(New AnalysisRecipe(template, AnalysisRecipeBase.CopyFilter.CopyReportingOnly))
            End While
            For i As Integer = 0 To steps.Count - 1
                ProfileAcq(i).Name = AcquisitionName(Profile, steps(i))
            Next
        End Sub

        Private Shared Function AcquisitionName(Profile As InputProfile, StepIndex As Integer) As String
            Dim seconds As Integer = CInt(StepIndex * Profile.StepDuration.val_as(units.time.second()))
            Return seconds.ToString("D5") & "s (" & Profile.SetpointAt(StepIndex).val_as(units.temperature.celsius()).ToString("F0", Globalization.CultureInfo.InvariantCulture) & "C)"
        End Function

        ''' <summary>Drops the measured data of every analysis.</summary>
        Public Sub UnloadData()
            OnDemand?.UnloadData(False)
            For Each acq As AnalysisRecipe In ProfileAcq
                acq.UnloadData(False)
            Next
        End Sub

        ''' <summary>Whether the acquisitions of the profile define different regions (names, kinds, and positions unless Filter is NoElementPositions).</summary>
        Public Function DifferentDescendants(Filter As AnalysisRecipeBase.CopyFilter) As Boolean
            Dim first As String = Nothing
            For Each acq As AnalysisRecipe In ProfileAcq
                Dim text As String = RecipeXml.RegionsText(acq, Filter)
                If first Is Nothing Then
                    first = text
                ElseIf text <> first Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>Whether Other defines the same recipe (results and, with NoElementPositions, region positions aside).</summary>
        Public Function SameAs(Other As akx_recipe, Filter As AnalysisRecipeBase.CopyFilter) As Boolean
            If Other Is Nothing Then Return False
            Return RecipeXml.DefinitionText(Me, Filter) = RecipeXml.DefinitionText(Other, Filter)
        End Function

        ''' <summary>The files each acquisition of the profile would write with the filename template (see AnalysisRecipe.GenerateOutputFilenames).</summary>
        Public Function GenerateProfileOutputFilenames(Template As String) As List(Of AnalysisRecipeBase.OutputFilename)
            Dim result As New List(Of AnalysisRecipeBase.OutputFilename)
            Dim steps As List(Of Integer) = If(Profile Is Nothing, New List(Of Integer), Profile.AcquisitionSteps())
            For i As Integer = 0 To ProfileAcq.Count - 1
                Dim vars As Dictionary(Of String, String) = TemplateValues()
                If i < steps.Count Then
                    Dim seconds As Single = steps(i) * Profile.StepDuration.val_as(units.time.second())
                    Dim temperature As Single = Profile.SetpointAt(steps(i)).val_as(units.temperature.celsius())
                    vars("ProfileRuntime") = seconds.ToString(Globalization.CultureInfo.InvariantCulture)
                    vars("TemperatureReading") = temperature.ToString(Globalization.CultureInfo.InvariantCulture)
                    vars("TemperatureNominal") = vars("TemperatureReading")
                    vars("TemperatureSetpoint") = vars("TemperatureReading")
                Else
                    vars("ProfileRuntime") = i.ToString(Globalization.CultureInfo.InvariantCulture)
                    vars("TemperatureReading") = "0"
                    vars("TemperatureNominal") = "0"
                    vars("TemperatureSetpoint") = "0"
                End If
                result.AddRange(OutputTemplates.Generate(ProfileAcq(i), Template, vars))
            Next
            OutputTemplates.MarkDuplicates(result)
            Return result
        End Function

        ''' <summary>The metadata of this recipe as template values (TestId, LotId ...).</summary>
        Public Function TemplateValues() As Dictionary(Of String, String)
            Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"TestId", TestId}, {"LotId", LotId}, {"OperatorId", OperatorId}, {"ProductId", ProductId}, {"SerialNumberId", SerialNumberId}}
        End Function

        ''' <summary>Saves the recipe file and makes it this recipe's source.</summary>
        Public Sub save(Filename As String)
            RecipeXml.Save(Me, Filename)
            SourceFilename = Filename
        End Sub

        Public Overrides Function ToString() As String
            Return If(Name <> "", Name, Path.GetFileNameWithoutExtension(If(SourceFilename, "")))
        End Function
    End Class

End Namespace
