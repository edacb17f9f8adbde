' Stand-in for the maker's VelmeRel.Recipe analysis-recipe tree (not served by any registry): an
' AnalysisRecipe holds Groups and ROIs (regions of the camera image) with their filters, gauge
' definitions, output configurations and orientation; after a measurement the same tree carries the
' results (data, calculated gauges, written outputs).
Imports System.Collections.ObjectModel
Imports VelmeRel.Algorithms
Imports VelmeRel.Utility

Namespace VelmeRel.Recipe

    ''' <summary>One node of a recipe: the analysis root, a group of regions or a region.</summary>
    Partial Public MustInherit Class AnalysisRecipeBase

        ''' <summary>
        ''' What a copy takes. None, ExactCopy, Everything and AllInstances copy definitions and results;
        ''' CopyReportingOnly, NoAcquisitionGroups and NoElementPositions copy the definitions only.
        ''' NoElementPositions also makes SameAs / DifferentDescendants ignore region positions.
        ''' </summary>
        Public Enum CopyFilter
            None
            ExactCopy
            Everything
            AllInstances
            CopyReportingOnly
            NoAcquisitionGroups
            NoElementPositions
        End Enum

        ''' <summary>A file name that GenerateOutputFilenames would write, and whether it can be written.</summary>
        Public Class OutputFilename
            Public Property Filename As String
            Public Property Valid As Boolean
            Public Property Duplicate As Boolean
        End Class

        Private mName As String = ""
        Private ReadOnly mChildren As AnalysisRecipeBaseCollection

        Protected Sub New(Name As String)
            mName = If(Name, "")
            mChildren = New AnalysisRecipeBaseCollection(Me)
        End Sub

        ''' <summary>Copies Other's definitions (and results, as Filter says) with copies of its children.</summary>
        Protected Sub New(Other As AnalysisRecipeBase, Filter As CopyFilter)
            Me.New(Other.Name)
            LocalPhaseFilters.AddRange(Other.LocalPhaseFilters)
            LocalDisplacementFilters.AddRange(Other.LocalDisplacementFilters)
            For Each g As AnalysisGaugeDefinition In Other.LocalGauges
                LocalGauges.Add(New AnalysisGaugeDefinition(g, True))
            Next
            LocalOutputConfig.AddRange(Other.LocalOutputConfig)
            MeasuredSide = Other.MeasuredSide
            Pin1Location = Other.Pin1Location
            InterfaceLocation = Other.InterfaceLocation
            Occurrence = Other.Occurrence
            If CopiesResults(Filter) Then
                mData = Other.mData
                mDataCache = Other.mDataCache
                mDataType = Other.mDataType
                mGaugeResultSummary = Other.mGaugeResultSummary
                For Each r As AnalysisGaugeResult In Other.CalculatedGauges
                    CalculatedGauges.Add(New AnalysisGaugeResult(r))
                Next
                Outputs.AddRange(Other.Outputs)
            End If
            For Each child As AnalysisRecipeBase In Other.Children
                mChildren.Add(child.Copy(Filter))
            Next
        End Sub

        Friend Shared Function CopiesResults(Filter As CopyFilter) As Boolean
            Select Case Filter
                Case CopyFilter.CopyReportingOnly, CopyFilter.NoAcquisitionGroups, CopyFilter.NoElementPositions
                    Return False
                Case Else
                    Return True
            End Select
        End Function

        ''' <summary>A copy of this node of the same type.</summary>
        Friend MustOverride Function Copy(Filter As CopyFilter) As AnalysisRecipeBase

        Public Property Name As String
            Get
                Return mName
            End Get
            Set(value As String)
                mName = If(value, "")
            End Set
        End Property

        Public Property Parent As AnalysisRecipeBase

        Public ReadOnly Property Children As AnalysisRecipeBaseCollection
            Get
                Return mChildren
            End Get
        End Property

        Public ReadOnly Property LocalPhaseFilters As New List(Of Filters.IFilter)
        Public ReadOnly Property LocalDisplacementFilters As New List(Of Filters.IFilter)
        Public ReadOnly Property LocalGauges As New List(Of AnalysisGaugeDefinition)
        Public ReadOnly Property LocalOutputConfig As New List(Of OutputConfig)

        ''' <summary>Orientation set on this node; Nothing takes the parent's.</summary>
        Public Property MeasuredSide As XYOrientation.MeasuredSide_t?
        Public Property Pin1Location As XYOrientation.Pin1Location_t?
        Public Property InterfaceLocation As XYOrientation.InterfaceLocation_t?

        Public ReadOnly Property EffectiveMeasuredSide As XYOrientation.MeasuredSide_t
            Get
                Dim n As AnalysisRecipeBase = Me
                While n IsNot Nothing
                    If n.MeasuredSide.HasValue Then Return n.MeasuredSide.Value
                    n = n.Parent
                End While
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property EffectivePin1Location As XYOrientation.Pin1Location_t
            Get
                Dim n As AnalysisRecipeBase = Me
                While n IsNot Nothing
                    If n.Pin1Location.HasValue Then Return n.Pin1Location.Value
                    n = n.Parent
                End While
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property EffectiveInterfaceLocation As XYOrientation.InterfaceLocation_t
            Get
                Dim n As AnalysisRecipeBase = Me
                While n IsNot Nothing
                    If n.InterfaceLocation.HasValue Then Return n.InterfaceLocation.Value
                    n = n.Parent
                End While
                Return Nothing
            End Get
        End Property

        ''' <summary>Phase filters of the ancestors (outermost first), then this node's own.</summary>
        Public ReadOnly Property EffectivePhaseFilters As List(Of Filters.IFilter)
            Get
                Dim result As List(Of Filters.IFilter) = If(Parent Is Nothing, New List(Of Filters.IFilter), Parent.EffectivePhaseFilters)
                result.AddRange(LocalPhaseFilters)
                Return result
            End Get
        End Property

        ''' <summary>Displacement filters of the ancestors (outermost first), then this node's own.</summary>
        Public ReadOnly Property EffectiveDisplacementFilters As List(Of Filters.IFilter)
            Get
                Dim result As List(Of Filters.IFilter) = If(Parent Is Nothing, New List(Of Filters.IFilter), Parent.EffectiveDisplacementFilters)
                result.AddRange(LocalDisplacementFilters)
                Return result
            End Get
        End Property

        ''' <summary>Position tracked for this node by part tracking (a VelmeRel.PartTracking.Occurrence), or Nothing.</summary>
        Public Property Occurrence As Object

        ' ---- results, set by the analysis engine ----

        Private mData As akx_phase
        Private mDataCache As String
        Private mDataType As Type

        ''' <summary>
        ''' The measured data of this node (an akx_phase, or an akx_disp for displacement data), or Nothing before a measurement.
        ''' After UnloadData(True) reading it loads the data back from its cache file, and throws
        ''' CachedDataNotFoundException when that file is gone.
        ''' </summary>
        Public Property Data As akx_phase
            Get
                If mData Is Nothing AndAlso mDataCache IsNot Nothing Then
                    If Not IO.File.Exists(mDataCache) Then Throw New CachedDataNotFoundException(mDataCache)
                    mData = DirectCast(Activator.CreateInstance(mDataType, mDataCache), akx_phase)
                End If
                Return mData
            End Get
            Set(value As akx_phase)
                mData = value
                mDataCache = Nothing
            End Set
        End Property
        Public ReadOnly Property CalculatedGauges As New List(Of AnalysisGaugeResult)
        Public ReadOnly Property Outputs As New List(Of Output)
        Private mGaugeResultSummary As GaugeResultSummaryValue = GaugeResultSummaryValue.NONE

        ''' <summary>The overall result: as set, or else the worst grade of the gauge results at and below this node.</summary>
        Public Property GaugeResultSummary As GaugeResultSummaryValue
            Get
                If mGaugeResultSummary <> GaugeResultSummaryValue.NONE Then Return mGaugeResultSummary
                Dim all As New List(Of AnalysisGaugeResult)(CalculatedGauges)
                For Each d As AnalysisRecipeBase In Descendants
                    all.AddRange(d.CalculatedGauges)
                Next
                If all.Any(Function(r) r.Result = AnalysisGaugeResult.GaugeResult.Fail) Then Return GaugeResultSummaryValue.FAIL
                If all.Any(Function(r) r.Result = AnalysisGaugeResult.GaugeResult.Warning) Then Return GaugeResultSummaryValue.WARNING
                If all.Any(Function(r) r.Result = AnalysisGaugeResult.GaugeResult.Pass) Then Return GaugeResultSummaryValue.PASS
                Return GaugeResultSummaryValue.NONE
            End Get
            Set(value As GaugeResultSummaryValue)
                mGaugeResultSummary = value
            End Set
        End Property

        ''' <summary>Names from below the analysis root down to this node, joined by "\" ("Tracked Parts\0001").</summary>
        Public ReadOnly Property FullNameWithinRecipe As String
            Get
                If Parent Is Nothing Then Return ""
                Dim above As String = Parent.FullNameWithinRecipe
                Return If(above = "", Name, above & "\" & Name)
            End Get
        End Property

        ''' <summary>Names from the analysis root down to this node, joined by "\".</summary>
        Public ReadOnly Property FullName As String
            Get
                If Parent Is Nothing Then Return Name
                Return Parent.FullName & "\" & Name
            End Get
        End Property

        ''' <summary>Every node below this one, depth first, parents before their children.</summary>
        Public ReadOnly Property Descendants As List(Of AnalysisRecipeBase)
            Get
                Dim result As New List(Of AnalysisRecipeBase)
                For Each child As AnalysisRecipeBase In mChildren
                    result.Add(child)
                    result.AddRange(child.Descendants)
                Next
                Return result
            End Get
        End Property

        Public ReadOnly Property RoiCount As Integer
            Get
                Return Descendants.OfType(Of ROI)().Count()
            End Get
        End Property

        Public Function GroupFromFullNameWithinRecipe(FullName As String) As Group
            Return Descendants.OfType(Of Group)().FirstOrDefault(Function(g) String.Equals(g.FullNameWithinRecipe, FullName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function RoiFromFullNameWithinRecipe(FullName As String) As ROI
            Return Descendants.OfType(Of ROI)().FirstOrDefault(Function(r) String.Equals(r.FullNameWithinRecipe, FullName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function RoiFromFullName(FullName As String) As ROI
            Return Descendants.OfType(Of ROI)().FirstOrDefault(Function(r) String.Equals(r.FullName, FullName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Drops the measured data of this node and its descendants from memory. With KeepCache the
        ''' data is first written to a cache file (its save method) that reading Data loads again;
        ''' without it the data is let go for good.
        ''' </summary>
        Public Sub UnloadData(Optional KeepCache As Boolean = True)
            If mData IsNot Nothing AndAlso KeepCache Then
                Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "VelmeRel.Recipe.Cache")
                IO.Directory.CreateDirectory(dir)
                Dim file As String = IO.Path.Combine(dir, Guid.NewGuid().ToString("N") & ".cache")
                mData.save(file)
                mDataType = mData.GetType()
                mData = Nothing
                mDataCache = file
            ElseIf Not KeepCache Then
                mData = Nothing
                mDataCache = Nothing
            End If
            For Each child As AnalysisRecipeBase In mChildren
                child.UnloadData(KeepCache)
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>Thrown when unloaded data is read and its cache file is gone.</summary>
    Public Class CachedDataNotFoundException
        Inherits Exception

        Public Sub New(Filename As String)
            MyBase.New("The cached data '" & Filename & "' was not found.")
        End Sub
    End Class

    ''' <summary>The children of a recipe node; adding a node makes this collection's owner its parent.</summary>
    Public Class AnalysisRecipeBaseCollection
        Inherits Collection(Of AnalysisRecipeBase)

        Private ReadOnly mOwner As AnalysisRecipeBase

        Friend Sub New(Owner As AnalysisRecipeBase)
            mOwner = Owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As AnalysisRecipeBase)
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            item.Parent = mOwner
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As AnalysisRecipeBase)
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            Items(index).Parent = Nothing
            item.Parent = mOwner
            MyBase.SetItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Items(index).Parent = Nothing
            MyBase.RemoveItem(index)
        End Sub

        Protected Overrides Sub ClearItems()
            For Each item As AnalysisRecipeBase In Items
                item.Parent = Nothing
            Next
            MyBase.ClearItems()
        End Sub
    End Class

    ''' <summary>A named group of regions; its filters, gauges and outputs apply to the regions below it.</summary>
    Public Class Group
        Inherits AnalysisRecipeBase

        Public Sub New(Name As String)
            MyBase.New(Name)
        End Sub

        Public Sub New(Other As Group, Filter As CopyFilter)
            MyBase.New(Other, Filter)
        End Sub

        Friend Overrides Function Copy(Filter As CopyFilter) As AnalysisRecipeBase
            Return New Group(Me, Filter)
        End Function
    End Class

    ''' <summary>A region of interest: a shaped rectangle of the camera image, normalized to the image size.</summary>
    Public Class ROI
        Inherits AnalysisRecipeBase

        Public Sub New(Name As String)
            MyBase.New(Name)
            NormalizedRectangle = New NormalizedRectangleWithShape(New NormalizedRectangle(0, 0, 1, 1))
        End Sub

        Public Sub New(Name As String, Rectangle As NormalizedRectangle)
            MyBase.New(Name)
            NormalizedRectangle = New NormalizedRectangleWithShape(Rectangle)
        End Sub

        Public Sub New(Name As String, Rectangle As NormalizedRectangleWithShape)
            MyBase.New(Name)
            NormalizedRectangle = Rectangle
        End Sub

        ''' <summary>A region named as the shaped rectangle is named.</summary>
        Public Sub New(Rectangle As NormalizedRectangleWithShape)
            Me.New(Rectangle.Name, Rectangle)
        End Sub

        Public Sub New(Other As ROI, Filter As CopyFilter)
            MyBase.New(Other, Filter)
            NormalizedRectangle = Other.NormalizedRectangle
        End Sub

        Friend Overrides Function Copy(Filter As CopyFilter) As AnalysisRecipeBase
            Return New ROI(Me, Filter)
        End Function

        Public Property NormalizedRectangle As NormalizedRectangleWithShape
    End Class

    ''' <summary>The root of one analysis: what one acquisition measures and reports.</summary>
    Public Class AnalysisRecipe
        Inherits AnalysisRecipeBase
        Implements AnalysisRecipe.IAnalysisRecipe

        ''' <summary>What a recipe root offers to code that only needs its children.</summary>
        Public Interface IAnalysisRecipe
            ReadOnly Property Children As AnalysisRecipeBaseCollection
        End Interface

        Public Sub New()
            MyBase.New("")
        End Sub

        Public Sub New(Other As AnalysisRecipe, Filter As CopyFilter)
            MyBase.New(Other, Filter)
            DataUnit = Other.DataUnit
            DualPhase = Other.DualPhase
            SourceSize = Other.SourceSize
        End Sub

        Friend Overrides Function Copy(Filter As CopyFilter) As AnalysisRecipeBase
            Return New AnalysisRecipe(Me, Filter)
        End Function

        Private ReadOnly Property IAnalysisRecipe_Children As AnalysisRecipeBaseCollection Implements IAnalysisRecipe.Children
            Get
                Return Children
            End Get
        End Property

        ''' <summary>The length unit of the measured heights.</summary>
        Public Property DataUnit As units.length = units.length.micron()

        ''' <summary>Whether the acquisition measures with two phase sets and averages them.</summary>
        Public Property DualPhase As Boolean

        ''' <summary>The size of the camera image the regions are normalized to.</summary>
        Public Property SourceSize As Size

        ''' <summary>Sets the unit of every length-valued gauge of this analysis.</summary>
        Public Sub SetLengthGaugeUnit(Unit As units.length)
            For Each g As AnalysisGaugeDefinition In AllGauges()
                g.Unit = Unit
            Next
        End Sub

        ''' <summary>Sets the number of decimals every length-valued gauge of this analysis reports.</summary>
        Public Sub SetLengthGaugePrecision(Precision As Integer)
            For Each g As AnalysisGaugeDefinition In AllGauges()
                g.Precision = Precision
            Next
        End Sub

        Public Sub SetLengthGaugeUnitAndPrecision(Unit As units.length, Precision As Integer)
            SetLengthGaugeUnit(Unit)
            SetLengthGaugePrecision(Precision)
        End Sub

        Private Function AllGauges() As List(Of AnalysisGaugeDefinition)
            Dim result As New List(Of AnalysisGaugeDefinition)(LocalGauges)
            For Each n As AnalysisRecipeBase In Descendants
                result.AddRange(n.LocalGauges)
            Next
            Return result
        End Function
    End Class

End Namespace
