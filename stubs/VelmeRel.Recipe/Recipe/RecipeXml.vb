' Part of the VelmeRel.Recipe stand-in: the plain XML form of a recipe file (.akx_recipe).
'
' <AkxRecipe Version="1" Name="" Id="{guid}" ExposureTime="1500" MotionSystemMeasurementPosition="2.5 mm">
'   <AdditionalParameters><Section Name="Autosave"><Value Key="FileType">Phase</Value></Section></AdditionalParameters>
'   <OnDemand>
'     <AnalysisRecipe DataUnit="micron" DualPhase="False">
'       <Gauge Kind="Coplanarity" Name="Coplanarity" Unit="micron" Precision="2" FailHigh="25 um" />
'       <Output Type="VelmeRel.Recipe.OutputConfigAkxPhase" />
'       <ROI Name="0001"><Rectangle Type="VelmeRel.Algorithms.NormalizedRectangleWithShape" ... /></ROI>
'       <Group Name="Tracked Parts"><DisplacementFilter Type="VelmeRel.Algorithms.Filters.LSFRotate" /></Group>
'     </AnalysisRecipe>
'   </OnDemand>
'   <ProfileAcq><AnalysisRecipe Name="00120s (150C)"> ... </AnalysisRecipe></ProfileAcq>
'   <InputProfile> ... as in a .akx_profile file ... </InputProfile>
'   <AkxTrack>base64</AkxTrack>  <AKMFile>base64 of further named entries</AKMFile>
' </AkxRecipe>
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports VelmeRel.Algorithms
Imports VelmeRel.ThermalProfile
Imports VelmeRel.Utility

Namespace VelmeRel.Recipe

    Friend Module RecipeXml

        Private Const AkxTrackSuffix As String = "akx_track"

        Public Sub Save(Recipe As akx_recipe, Filename As String)
            Dim doc As New XmlDocument
            doc.AppendChild(RecipeElement(doc, Recipe, AnalysisRecipeBase.CopyFilter.Everything, True))
            Dim dir As String = Path.GetDirectoryName(Path.GetFullPath(Filename))
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            Using xw As XmlWriter = XmlWriter.Create(Filename, New XmlWriterSettings With {.Indent = True, .Encoding = New UTF8Encoding(False)})
                doc.Save(xw)
            End Using
        End Sub

        Public Sub Load(Recipe As akx_recipe, Filename As String)
            Dim doc As New XmlDocument
            doc.Load(Filename)
            Dim root As XmlElement = doc.DocumentElement
            If root Is Nothing OrElse root.Name <> "AkxRecipe" Then Throw New FormatException("'" & Filename & "' is not a recipe file: the root element must be <AkxRecipe>.")
            Recipe.Name = root.GetAttribute("Name")
            If root.HasAttribute("Id") Then Recipe.Id = New Guid(root.GetAttribute("Id"))
            Recipe.ExposureTime = root.GetAttribute("ExposureTime")
            If root.HasAttribute("MotionSystemMeasurementPosition") Then Recipe.MotionSystemMeasurementPosition = New Single_w_length(root.GetAttribute("MotionSystemMeasurementPosition"))
            If root.HasAttribute("CommonPin1Location") Then Recipe.CommonPin1Location = InputProfile.ParseEnum(Of XYOrientation.Pin1Location_t)(root.GetAttribute("CommonPin1Location"))
            If root.HasAttribute("CommonMeasuredSide") Then Recipe.CommonMeasuredSide = InputProfile.ParseEnum(Of XYOrientation.MeasuredSide_t)(root.GetAttribute("CommonMeasuredSide"))
            If root.HasAttribute("CommonInterfaceLocation") Then Recipe.CommonInterfaceLocation = InputProfile.ParseEnum(Of XYOrientation.InterfaceLocation_t)(root.GetAttribute("CommonInterfaceLocation"))
            Recipe.AdditionalParameters = New ParameterDictionary
            For Each section As XmlElement In root.SelectNodes("AdditionalParameters/Section")
                For Each value As XmlElement In section.SelectNodes("Value")
                    Recipe.AdditionalParameters.SetValue(section.GetAttribute("Name"), value.GetAttribute("Key"), value.InnerText)
                Next
            Next
            Dim onDemand As XmlElement = TryCast(root.SelectSingleNode("OnDemand/AnalysisRecipe"), XmlElement)
            Recipe.OnDemand = If(onDemand Is Nothing, New AnalysisRecipe(), DirectCast(ReadNode(onDemand), AnalysisRecipe))
            Recipe.ProfileAcq.Clear()
            For Each acq As XmlElement In root.SelectNodes("ProfileAcq/AnalysisRecipe")
                Recipe.ProfileAcq.Add(DirectCast(ReadNode(acq), AnalysisRecipe))
            Next
            Dim profile As XmlElement = TryCast(root.SelectSingleNode("InputProfile"), XmlElement)
            If profile IsNot Nothing Then
                Recipe.Profile = New InputProfile()
                Recipe.Profile.FromXml(profile)
            End If
            Dim track As XmlNode = root.SelectSingleNode("AkxTrack")
            Recipe.akx_track = If(track Is Nothing, Nothing, Convert.FromBase64String(track.InnerText))
            Dim akm As XmlNode = root.SelectSingleNode("AKMFile")
            Recipe.AKMFile = If(akm Is Nothing, New AKMFile(), New AKMFile(Convert.FromBase64String(akm.InnerText)))
            Recipe.AdditionalAkxTrack.Clear()
            For Each item As AKMFile.content_item_t In Recipe.AKMFile.contents
                If item.name.EndsWith(AkxTrackSuffix, StringComparison.OrdinalIgnoreCase) AndAlso item.name.Length > AkxTrackSuffix.Length Then
                    Recipe.AdditionalAkxTrack(item.name.Substring(0, item.name.Length - AkxTrackSuffix.Length)) = New AKMFile(Recipe.AKMFile.extract_data(item.name))
                End If
            Next
        End Sub

        ''' <summary>The recipe's definition (no results; no region positions with NoElementPositions) as text, for comparing recipes.</summary>
        Public Function DefinitionText(Recipe As akx_recipe, Filter As AnalysisRecipeBase.CopyFilter) As String
            Dim doc As New XmlDocument
            Return RecipeElement(doc, Recipe, Filter, False).OuterXml
        End Function

        ''' <summary>The regions and groups below Analysis (not Analysis itself) as text, for comparing acquisitions.</summary>
        Public Function RegionsText(Analysis As AnalysisRecipe, Filter As AnalysisRecipeBase.CopyFilter) As String
            Dim doc As New XmlDocument
            Dim sb As New StringBuilder
            For Each child As AnalysisRecipeBase In Analysis.Children
                sb.Append(NodeElement(doc, child, Filter).OuterXml)
            Next
            Return sb.ToString()
        End Function

        Private Function RecipeElement(Doc As XmlDocument, Recipe As akx_recipe, Filter As AnalysisRecipeBase.CopyFilter, WithIdentity As Boolean) As XmlElement
            Dim root As XmlElement = Doc.CreateElement("AkxRecipe")
            root.SetAttribute("Version", "1")
            root.SetAttribute("Name", Recipe.Name)
            If WithIdentity Then root.SetAttribute("Id", Recipe.Id.ToString("B"))
            root.SetAttribute("ExposureTime", If(Recipe.ExposureTime, ""))
            If Recipe.MotionSystemMeasurementPosition IsNot Nothing Then root.SetAttribute("MotionSystemMeasurementPosition", Recipe.MotionSystemMeasurementPosition.ToString())
            If Recipe.CommonPin1Location.HasValue Then root.SetAttribute("CommonPin1Location", Recipe.CommonPin1Location.Value.ToString())
            If Recipe.CommonMeasuredSide.HasValue Then root.SetAttribute("CommonMeasuredSide", Recipe.CommonMeasuredSide.Value.ToString())
            If Recipe.CommonInterfaceLocation.HasValue Then root.SetAttribute("CommonInterfaceLocation", Recipe.CommonInterfaceLocation.Value.ToString())
            If Recipe.AdditionalParameters IsNot Nothing AndAlso Recipe.AdditionalParameters.Count > 0 Then
                Dim parameters As XmlElement = Doc.CreateElement("AdditionalParameters")
                For Each section As KeyValuePair(Of String, Dictionary(Of String, String)) In Recipe.AdditionalParameters
                    Dim se As XmlElement = Doc.CreateElement("Section")
                    se.SetAttribute("Name", section.Key)
                    For Each value As KeyValuePair(Of String, String) In section.Value
                        Dim ve As XmlElement = Doc.CreateElement("Value")
                        ve.SetAttribute("Key", value.Key)
                        ve.InnerText = value.Value
                        se.AppendChild(ve)
                    Next
                    parameters.AppendChild(se)
                Next
                root.AppendChild(parameters)
            End If
            If Recipe.OnDemand IsNot Nothing Then root.AppendChild(Doc.CreateElement("OnDemand")).AppendChild(NodeElement(Doc, Recipe.OnDemand, Filter))
            If Recipe.ProfileAcq.Count > 0 Then
                Dim acqs As XmlElement = Doc.CreateElement("ProfileAcq")
                For Each acq As AnalysisRecipe In Recipe.ProfileAcq
                    acqs.AppendChild(NodeElement(Doc, acq, Filter))
                Next
                root.AppendChild(acqs)
            End If
            If Recipe.Profile IsNot Nothing Then
                root.AppendChild(Recipe.Profile.ToXmlElement(Doc, WithIdentity))
            End If
            If Recipe.akx_track IsNot Nothing Then root.AppendChild(Doc.CreateElement("AkxTrack")).InnerText = Convert.ToBase64String(Recipe.akx_track)
            If Recipe.AKMFile IsNot Nothing AndAlso Recipe.AKMFile.contents.Count > 0 Then root.AppendChild(Doc.CreateElement("AKMFile")).InnerText = Convert.ToBase64String(Recipe.AKMFile.save_to_byte_array())
            Return root
        End Function

        Private Function NodeElement(Doc As XmlDocument, Node As AnalysisRecipeBase, Filter As AnalysisRecipeBase.CopyFilter) As XmlElement
            Dim e As XmlElement = Doc.CreateElement(If(TypeOf Node Is AnalysisRecipe, "AnalysisRecipe", If(TypeOf Node Is ROI, "ROI", "Group")))
            If Node.Name <> "" Then e.SetAttribute("Name", Node.Name)
            Dim analysis As AnalysisRecipe = TryCast(Node, AnalysisRecipe)
            If analysis IsNot Nothing Then
                If analysis.DataUnit IsNot Nothing Then e.SetAttribute("DataUnit", analysis.DataUnit.name)
                e.SetAttribute("DualPhase", analysis.DualPhase.ToString())
            End If
            If Node.MeasuredSide.HasValue Then e.SetAttribute("MeasuredSide", Node.MeasuredSide.Value.ToString())
            If Node.Pin1Location.HasValue Then e.SetAttribute("Pin1Location", Node.Pin1Location.Value.ToString())
            If Node.InterfaceLocation.HasValue Then e.SetAttribute("InterfaceLocation", Node.InterfaceLocation.Value.ToString())
            Dim roi As ROI = TryCast(Node, ROI)
            If roi IsNot Nothing AndAlso roi.NormalizedRectangle IsNot Nothing AndAlso Filter <> AnalysisRecipeBase.CopyFilter.NoElementPositions Then
                e.AppendChild(SettingsXml.Write(Doc, "Rectangle", roi.NormalizedRectangle))
            End If
            For Each f As Filters.IFilter In Node.LocalPhaseFilters
                e.AppendChild(SettingsXml.Write(Doc, "PhaseFilter", f))
            Next
            For Each f As Filters.IFilter In Node.LocalDisplacementFilters
                e.AppendChild(SettingsXml.Write(Doc, "DisplacementFilter", f))
            Next
            For Each g As AnalysisGaugeDefinition In Node.LocalGauges
                e.AppendChild(GaugeElement(Doc, g))
            Next
            For Each o As OutputConfig In Node.LocalOutputConfig
                If o Is Nothing Then Continue For
                Dim oe As XmlElement = SettingsXml.Write(Doc, "Output", o)
                If o.SaveCondition.Count > 0 Then
                    Dim sc As XmlElement = Doc.CreateElement("SaveCondition")
                    For Each list As ConditionList In o.SaveCondition
                        Dim le As XmlElement = Doc.CreateElement("ConditionList")
                        le.SetAttribute("Type", list.Type.ToString())
                        For Each c As Condition In list.Conditions
                            le.AppendChild(Doc.CreateElement("Condition")).InnerText = c.Type.ToString()
                        Next
                        sc.AppendChild(le)
                    Next
                    oe.AppendChild(sc)
                End If
                e.AppendChild(oe)
            Next
            For Each child As AnalysisRecipeBase In Node.Children
                e.AppendChild(NodeElement(Doc, child, Filter))
            Next
            Return e
        End Function

        Private Function ReadNode(E As XmlElement) As AnalysisRecipeBase
            Dim node As AnalysisRecipeBase
            Dim name As String = E.GetAttribute("Name")
            Select Case E.Name
                Case "AnalysisRecipe"
                    Dim analysis As New AnalysisRecipe With {.Name = name}
                    If E.HasAttribute("DataUnit") Then analysis.DataUnit = units.length.create(E.GetAttribute("DataUnit"))
                    If E.HasAttribute("DualPhase") Then analysis.DualPhase = Boolean.Parse(E.GetAttribute("DualPhase"))
                    node = analysis
                Case "ROI"
                    Dim roi As New ROI(name)
                    Dim rect As XmlElement = TryCast(E.SelectSingleNode("Rectangle"), XmlElement)
                    If rect IsNot Nothing Then roi.NormalizedRectangle = DirectCast(SettingsXml.Read(rect), NormalizedRectangleWithShape)
                    node = roi
                Case "Group"
                    node = New Group(name)
                Case Else
                    Throw New FormatException("Unknown recipe element <" & E.Name & ">.")
            End Select
            If E.HasAttribute("MeasuredSide") Then node.MeasuredSide = InputProfile.ParseEnum(Of XYOrientation.MeasuredSide_t)(E.GetAttribute("MeasuredSide"))
            If E.HasAttribute("Pin1Location") Then node.Pin1Location = InputProfile.ParseEnum(Of XYOrientation.Pin1Location_t)(E.GetAttribute("Pin1Location"))
            If E.HasAttribute("InterfaceLocation") Then node.InterfaceLocation = InputProfile.ParseEnum(Of XYOrientation.InterfaceLocation_t)(E.GetAttribute("InterfaceLocation"))
            For Each child As XmlNode In E.ChildNodes
                Dim ce As XmlElement = TryCast(child, XmlElement)
                If ce Is Nothing Then Continue For
                Select Case ce.Name
                    Case "PhaseFilter"
                        node.LocalPhaseFilters.Add(DirectCast(SettingsXml.Read(ce), Filters.IFilter))
                    Case "DisplacementFilter"
                        node.LocalDisplacementFilters.Add(DirectCast(SettingsXml.Read(ce), Filters.IFilter))
                    Case "Gauge"
                        node.LocalGauges.Add(ReadGauge(ce))
                    Case "Output"
                        Dim o As OutputConfig = DirectCast(SettingsXml.Read(ce), OutputConfig)
                        For Each le As XmlElement In ce.SelectNodes("SaveCondition/ConditionList")
                            Dim list As New ConditionList(InputProfile.ParseEnum(Of ConditionListType)(le.GetAttribute("Type")))
                            For Each c As XmlElement In le.SelectNodes("Condition")
                                list.Add(New Condition(InputProfile.ParseEnum(Of ConditionType)(c.InnerText)))
                            Next
                            o.SaveCondition.Add(list)
                        Next
                        node.LocalOutputConfig.Add(o)
                    Case "ROI", "Group"
                        node.Children.Add(ReadNode(ce))
                End Select
            Next
            Return node
        End Function

        Private Function GaugeElement(Doc As XmlDocument, G As AnalysisGaugeDefinition) As XmlElement
            Dim e As XmlElement = Doc.CreateElement("Gauge")
            e.SetAttribute("Kind", G.Gauge.name.ToString())
            e.SetAttribute("Name", G.Name)
            If G.Unit IsNot Nothing Then e.SetAttribute("Unit", G.Unit.name)
            e.SetAttribute("Precision", G.Precision.ToString(CultureInfo.InvariantCulture))
            If G.LimitFailLow IsNot Nothing Then e.SetAttribute("FailLow", G.LimitFailLow.ToString())
            If G.LimitFailHigh IsNot Nothing Then e.SetAttribute("FailHigh", G.LimitFailHigh.ToString())
            If G.LimitWarnLow IsNot Nothing Then e.SetAttribute("WarnLow", G.LimitWarnLow.ToString())
            If G.LimitWarnHigh IsNot Nothing Then e.SetAttribute("WarnHigh", G.LimitWarnHigh.ToString())
            For Each item As property_item In G.Gauge.properties
                If item.val_obj Is Nothing Then Continue For
                Dim text As String = Nothing
                Dim se As XmlElement
                If SettingsXml.TryFormat(item.val_obj, text) Then
                    se = Doc.CreateElement("Setting")
                    se.InnerText = text
                Else
                    se = SettingsXml.Write(Doc, "Setting", item.val_obj)
                End If
                se.SetAttribute("Name", item.name)
                e.AppendChild(se)
            Next
            Return e
        End Function

        Private Function ReadGauge(E As XmlElement) As AnalysisGaugeDefinition
            Dim kind As String = E.GetAttribute("Kind")
            Dim g As New AnalysisGaugeDefinition(kind, If(E.HasAttribute("Name"), E.GetAttribute("Name"), kind))
            If E.HasAttribute("Unit") Then g.Unit = units.find_any(E.GetAttribute("Unit"))
            If E.HasAttribute("Precision") Then g.Precision = Integer.Parse(E.GetAttribute("Precision"), CultureInfo.InvariantCulture)
            If E.HasAttribute("FailLow") Then g.LimitFailLow = InputProfile.ParseValue(E.GetAttribute("FailLow"))
            If E.HasAttribute("FailHigh") Then g.LimitFailHigh = InputProfile.ParseValue(E.GetAttribute("FailHigh"))
            If E.HasAttribute("WarnLow") Then g.LimitWarnLow = InputProfile.ParseValue(E.GetAttribute("WarnLow"))
            If E.HasAttribute("WarnHigh") Then g.LimitWarnHigh = InputProfile.ParseValue(E.GetAttribute("WarnHigh"))
            For Each se As XmlElement In E.SelectNodes("Setting")
                Dim name As String = se.GetAttribute("Name")
                If Not g.Gauge.properties.exists(name) Then Continue For
                Dim item As property_item = g.Gauge.properties(name)
                If se.HasAttribute("Type") Then
                    item.set(SettingsXml.Read(se))
                Else
                    item.set(SettingsXml.Parse(se.InnerText, If(item.val_obj Is Nothing, GetType(String), item.val_obj.GetType())))
                End If
            Next
            Return g
        End Function

    End Module

End Namespace
