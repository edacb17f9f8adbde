' Stand-in for the maker's VelmeRel.Recipe output configurations (not served by any registry): each
' configuration on a recipe node names one kind of result file (data file, image, report) that the
' OutputWriter writes for that node, and the conditions under which it is written.
Imports System.Drawing.Imaging
Imports VelmeRel.Algorithms
Imports VelmeRel.Utility

Namespace VelmeRel.Recipe

    ''' <summary>
    ''' How a ConditionList joins the other lists of a SaveCondition: an And (All) list must be met
    ''' together with every other And list. Within a list the conditions are alternatives.
    ''' </summary>
    Public Enum ConditionListType
        [And]
        All = [And]
    End Enum

    ''' <summary>
    ''' A condition on a node's gauge results. Pass, Warning and Fail test the node's overall result;
    ''' the Any* conditions test whether any gauge result at or below the node has that grade.
    ''' </summary>
    Public Enum ConditionType
        Never
        Pass
        Warning
        Fail
        AnyPass
        AnyWarning
        AnyFailure
        AnyFailureOrWarning
    End Enum

    Public Class Condition
        Public Sub New(Type As ConditionType)
            Me.Type = Type
        End Sub

        Public ReadOnly Property Type As ConditionType

        Public Function IsMet(Node As AnalysisRecipeBase) As Boolean
            Select Case Type
                Case ConditionType.Never
                    Return False
                Case ConditionType.Pass
                    Return Node.GaugeResultSummary = GaugeResultSummaryValue.PASS
                Case ConditionType.Warning
                    Return Node.GaugeResultSummary = GaugeResultSummaryValue.WARNING
                Case ConditionType.Fail
                    Return Node.GaugeResultSummary = GaugeResultSummaryValue.FAIL
                Case ConditionType.AnyPass
                    Return Results(Node).Any(Function(r) r.Result = AnalysisGaugeResult.GaugeResult.Pass)
                Case ConditionType.AnyWarning
                    Return Results(Node).Any(Function(r) r.Result = AnalysisGaugeResult.GaugeResult.Warning)
                Case ConditionType.AnyFailure
                    Return Results(Node).Any(Function(r) r.Result = AnalysisGaugeResult.GaugeResult.Fail)
                Case Else
                    Return Results(Node).Any(Function(r) r.Result = AnalysisGaugeResult.GaugeResult.Fail OrElse r.Result = AnalysisGaugeResult.GaugeResult.Warning)
            End Select
        End Function

        Private Shared Function Results(Node As AnalysisRecipeBase) As List(Of AnalysisGaugeResult)
            Dim all As New List(Of AnalysisGaugeResult)(Node.CalculatedGauges)
            For Each d As AnalysisRecipeBase In Node.Descendants
                all.AddRange(d.CalculatedGauges)
            Next
            Return all
        End Function
    End Class

    Public Class ConditionList
        Public Sub New(Type As ConditionListType)
            Me.Type = Type
        End Sub

        ''' <summary>A list that is never met: an output with it in its SaveCondition is never written.</summary>
        Public Shared ReadOnly Property Never As ConditionList
            Get
                Dim result As New ConditionList(ConditionListType.And)
                result.Add(New Condition(ConditionType.Never))
                Return result
            End Get
        End Property

        Public ReadOnly Property Type As ConditionListType
        Public ReadOnly Property Conditions As New List(Of Condition)

        Public Sub Add(Item As Condition)
            Conditions.Add(Item)
        End Sub

        ''' <summary>Whether the node meets any condition of this list; an empty list is always met.</summary>
        Public Function IsMet(Node As AnalysisRecipeBase) As Boolean
            Return Conditions.Count = 0 OrElse Conditions.Any(Function(c) c.IsMet(Node))
        End Function
    End Class

    ''' <summary>Thrown when a template holds a tag that has no value.</summary>
    Public Class TemplateUnknownVariablesException
        Inherits Exception

        Public Sub New(Template As String, Unknown As IEnumerable(Of String))
            MyBase.New("Unknown template tags " & String.Join(", ", Unknown) & " in '" & Template & "'.")
            Me.Template = Template
        End Sub

        Public ReadOnly Property Template As String
    End Class

    ''' <summary>Thrown when a filled template holds characters a file name or path may not hold.</summary>
    Public Class TemplateInvalidFilenameException
        Inherits Exception

        Public Sub New(Template As String)
            MyBase.New("'" & Template & "' contains invalid file name characters.")
            Me.Template = Template
        End Sub

        Public ReadOnly Property Template As String
    End Class

    ''' <summary>A result file the OutputWriter wrote (or would write) for one node.</summary>
    Public Class Output
        Public Sub New(Config As OutputConfig, Node As AnalysisRecipeBase)
            Me.Config = Config
            Me.Node = Node
        End Sub

        Public ReadOnly Property Config As OutputConfig
        Public ReadOnly Property Node As AnalysisRecipeBase
        ''' <summary>The image written, for image outputs.</summary>
        Public Property Image As Bitmap
        ''' <summary>The full path of the file written, or Nothing before it is written.</summary>
        Public Property SavedFilename As String
    End Class

    ''' <summary>One kind of result file to write for the node it is set on (and, unless TopLevelOnly, for each region below it).</summary>
    Public MustInherit Class OutputConfig
        Public Property Name As String = ""
        ''' <summary>Written once for the node it is set on, rather than once per region below it.</summary>
        Public Property TopLevelOnly As Boolean
        ''' <summary>With TopLevelOnly: written for the nodes below whose full name ends with this text instead.</summary>
        Public Property TopLevelPartitionFullPathEnding As String = ""
        ''' <summary>Appended to the file name the filename template gives.</summary>
        Public Property FilenameSuffix As String = ""
        ''' <summary>Written when every list of this SaveCondition is met (always when it is empty).</summary>
        Public ReadOnly Property SaveCondition As New List(Of ConditionList)

        ''' <summary>The file extension, without the dot.</summary>
        Public MustOverride ReadOnly Property Extension As String

        ''' <summary>The suffix used when FilenameSuffix is empty, so that two images of one region get different names.</summary>
        Protected Overridable ReadOnly Property DefaultSuffix As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>FilenameSuffix, or the kind's own suffix when it is empty.</summary>
        Public Function EffectiveSuffix() As String
            Return If(String.IsNullOrEmpty(FilenameSuffix), DefaultSuffix, FilenameSuffix)
        End Function

        Public Function ShouldSave(Node As AnalysisRecipeBase) As Boolean
            Return SaveCondition.All(Function(c) c.IsMet(Node))
        End Function

        Public Overrides Function ToString() As String
            Return If(Name <> "", Name, Me.GetType().Name)
        End Function
    End Class

    ''' <summary>The phase data (.akx_phase) of each region.</summary>
    Public Class OutputConfigAkxPhase
        Inherits OutputConfig

        Public Property SaveOptions As New AKMSaveOptions
        ''' <summary>Stores the gauge results in the data file as well.</summary>
        Public Property EmbedResults As Boolean

        Public Overrides ReadOnly Property Extension As String
            Get
                Return "akx_phase"
            End Get
        End Property
    End Class

    ''' <summary>The displacement data (.akx_disp) of each region.</summary>
    Public Class OutputConfigAkxDisp
        Inherits OutputConfig

        Public Property SaveOptions As New AKMSaveOptions

        Public Overrides ReadOnly Property Extension As String
            Get
                Return "akx_disp"
            End Get
        End Property
    End Class

    ''' <summary>Image outputs: the ImageFormat gives the file type.</summary>
    Public MustInherit Class OutputConfigImage
        Inherits OutputConfig

        Public Property ImageFormat As ImageFormat = ImageFormat.Png

        Public Overrides ReadOnly Property Extension As String
            Get
                If ImageFormat.Equals(ImageFormat.Tiff) Then Return "tif"
                If ImageFormat.Equals(ImageFormat.Jpeg) Then Return "jpg"
                If ImageFormat.Equals(ImageFormat.Bmp) Then Return "bmp"
                Return "png"
            End Get
        End Property
    End Class

    ''' <summary>A grey image of each region's phase.</summary>
    Public Class OutputConfigPhaseImage
        Inherits OutputConfigImage

        Protected Overrides ReadOnly Property DefaultSuffix As String
            Get
                Return "_Phase"
            End Get
        End Property
    End Class

    ''' <summary>A grey image of each region's displacement (height).</summary>
    Public Class OutputConfigDisplacementImage
        Inherits OutputConfigImage

        Protected Overrides ReadOnly Property DefaultSuffix As String
            Get
                Return "_Displacement"
            End Get
        End Property
    End Class

    ''' <summary>A colour contour image of each region's surface.</summary>
    Public Class OutputConfigSurfaceImage
        Inherits OutputConfigImage

        Protected Overrides ReadOnly Property DefaultSuffix As String
            Get
                Return "_Surface"
            End Get
        End Property
    End Class

    ''' <summary>The brightness (intensity) of the source data of each region.</summary>
    Public Class OutputConfigSourceDataBrightness
        Inherits OutputConfigImage

        Protected Overrides ReadOnly Property DefaultSuffix As String
            Get
                Return "_Brightness"
            End Get
        End Property
    End Class

    ''' <summary>A layout image of all regions over the phase of the acquisition.</summary>
    Public Class OutputConfigPhaseLayout
        Inherits OutputConfigImage

        Protected Overrides ReadOnly Property DefaultSuffix As String
            Get
                Return "_PhaseLayout"
            End Get
        End Property

        Public Sub New()
            TopLevelOnly = True
        End Sub
    End Class

    ''' <summary>A layout image of all regions over the displacement of the acquisition.</summary>
    Public Class OutputConfigDisplacementLayout
        Inherits OutputConfigImage

        Protected Overrides ReadOnly Property DefaultSuffix As String
            Get
                Return "_DisplacementLayout"
            End Get
        End Property

        Public Sub New()
            TopLevelOnly = True
        End Sub
    End Class

    ''' <summary>The full-field intensity images of the acquisition, one file each.</summary>
    Public Class OutputConfigIntensityImages
        Inherits OutputConfigImage

        Public Sub New()
            TopLevelOnly = True
        End Sub

        ''' <summary>Numbers the images from 0 rather than from 1.</summary>
        Public Property ZeroBasedFilename As Boolean
        ''' <summary>The images are numbered 0..MaxSuffix (or 1..MaxSuffix+1) within each prefix.</summary>
        Public Property MaxSuffix As Integer
        ''' <summary>One prefix per image, in order ("LeftRight", "LeftRight", ...); empty names by the template alone.</summary>
        Public Property FilenamePrefix As New List(Of String)
    End Class

    ''' <summary>Settings of a 3D surface graph image.</summary>
    Public Class SceneSettings3D
        Public Property ShowLateralAxesInPixels As Boolean = True
        Public Property xyDecimalPlaces As Integer = 1
        Public Property GraphSize As Size = New Size(800, 600)
        Public Property zUnit As units.length = units.length.micron()
        Public Property zDecimalPlaces As Integer = 1
    End Class

    ''' <summary>A surface graph image of each region with a title and footer made from templates.</summary>
    Public Class OutputConfigSurfaceGraph
        Inherits OutputConfigImage

        Protected Overrides ReadOnly Property DefaultSuffix As String
            Get
                Return "_3D"
            End Get
        End Property

        Public Property TitleTemplate As String = ""
        ''' <summary>Footer lines; the two characters \n separate lines.</summary>
        Public Property FooterTemplate As String = ""
        Public Property SceneSettings3D As New SceneSettings3D
    End Class

    ''' <summary>A report (comma-separated text) of the gauge results of the acquisition.</summary>
    Public Class OutputConfigRecipeReport
        Inherits OutputConfig

        ''' <summary>What the report shows beside the summary line.</summary>
        <Flags>
        Public Enum ContentValue
            None = 0
            GaugeResults = 1
        End Enum

        Public Sub New()
            TopLevelOnly = True
        End Sub

        ''' <summary>The gauge the report is about; every gauge when not set.</summary>
        Public Property GaugeName As Gauges.GaugeName?
        ''' <summary>Whether the report starts with the pass / warn / fail summary.</summary>
        Public Property Summary As Boolean = True
        Public Property Content As ContentValue = ContentValue.GaugeResults

        Public Overrides ReadOnly Property Extension As String
            Get
                Return "csv"
            End Get
        End Property
    End Class

End Namespace
