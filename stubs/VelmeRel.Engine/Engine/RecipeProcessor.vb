' Stand-in for the recipe processor of the maker's analysis engine (VelmeRel.Engine.RecipeProcessor,
' not served by any registry): it holds the recipe to measure and the save settings, and runs a
' measurement: grabs the simulated camera, gives every region of the recipe the data of its area and
' calculates its gauges, raises ANALYSIS_START / ROI_ANALYZED / ANALYSIS_END and saves the results
' through the recipe's output writer.
Imports VelmeRel.Algorithms
Imports VelmeRel.Recipe
Imports VelmeRel.ThermalProfile
Imports VelmeRel.Utility

Namespace VelmeRel.Engine

    Public Class RecipeProcessor

        Private Shared ReadOnly mSingleton As New RecipeProcessor

        Private mRecipe As akx_recipe
        Private mOnDemandAcqIndex As Integer
        Private mBackLog As Integer
        Private mTotalFilesSaved As Integer

        Public Shared Function singleton() As RecipeProcessor
            Return mSingleton
        End Function

        ''' <summary>The recipe that the next measurement runs (Nothing: the full field, no gauges).</summary>
        Public Property AkxRecipe As akx_recipe
            Get
                Return mRecipe
            End Get
            Set(value As akx_recipe)
                mRecipe = value
            End Set
        End Property

        ''' <summary>The steps of the current recipe's thermal profile, as the profiler runs them.</summary>
        Public ReadOnly Property ProcessedProfile As List(Of InputProfileStep)
            Get
                If mRecipe Is Nothing OrElse mRecipe.Profile Is Nothing Then Return New List(Of InputProfileStep)
                Return ThermalProfiler.ProfileSteps(mRecipe.Profile)
            End Get
        End Property

        Public Property SaveResults As Boolean = True
        Public Property SavePath As String = ""
        Public Property SaveFilename As String = ""
        Public Property ManualSavePath As String = ""
        Public Property ManualSaveFilename As String = ""
        ''' <summary>The folder the last results were written to (SavePath with its template filled).</summary>
        Public Property SavePathActual As String = ""
        Public Property ManualSavePathActual As String = ""
        Public Property TrackedPartsGroup As String = ""
        Public Property SkipRecipeAnalysis As Boolean
        Public Property OutputConfigZenvetraDispAddedByEngine As Boolean
        ''' <summary>The part-tracking window whose search areas restrict the measurement (or Nothing).</summary>
        Public Property PartTracker As Object
        Public ReadOnly Property BaselineOccurrence As New List(Of Object)
        Public Property MetadataOverrideGlobal As New Dictionary(Of String, String)
        Public Property MetadataOverridePerROI As New Dictionary(Of String, Dictionary(Of String, String))

        ''' <summary>True when no result files are waiting to be written.</summary>
        Public ReadOnly Property Idle As Boolean
            Get
                Return mBackLog = 0
            End Get
        End Property

        ''' <summary>The number of measurements whose result files are still being written.</summary>
        Public ReadOnly Property BackLog As Integer
            Get
                Return mBackLog
            End Get
        End Property

        Public ReadOnly Property TotalFilesSaved As Integer
            Get
                Return mTotalFilesSaved
            End Get
        End Property

        Public Sub ResetOnDemandAcqIndex()
            mOnDemandAcqIndex = 0
        End Sub

        ''' <summary>
        ''' One measurement (on the engine's worker thread): ProfileAcqIndex -1 measures the recipe's
        ''' on-demand part, else that thermal profile acquisition.
        ''' </summary>
        Friend Sub RunAcquisition(ProfileAcqIndex As Integer, Optional Manual As Boolean = False)
            Measurement.Run(Me, ProfileAcqIndex, mOnDemandAcqIndex, Manual)
            If ProfileAcqIndex < 0 Then mOnDemandAcqIndex += 1
        End Sub

        Friend Sub AddBackLog(Count As Integer)
            Threading.Interlocked.Add(mBackLog, Count)
        End Sub

        Friend Sub FilesSaved(Count As Integer)
            Threading.Interlocked.Add(mTotalFilesSaved, Count)
        End Sub

    End Class

End Namespace
