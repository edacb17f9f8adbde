Imports Velmerel.StudioControls
Imports VelmeRel.Algorithms
Imports VelmeRel.AtalasoftSupport
Imports VelmeRel.Controls.VB
Imports VelmeRel.dotAnnotateExtensions
Imports VelmeRel.Engine
Imports VelmeRel.License
Imports VelmeRel.LensControllers
Imports VelmeRel.PartTracking
Imports VelmeRel.Processing
Imports VelmeRel.Recipe
Imports VelmeRel.TemperatureControllers
Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.Wizard.Annotations
Imports System.IO
Imports System.Text.RegularExpressions
Imports SurfaceMeasurement.frmIsmSettings

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Handles each text message from the network terminal as a line-based remote-control protocol
    ''' for the inspection tool. Until a client sends the handshake string, every other message is
    ''' dropped without a reply; after that, commands are matched case-insensitively in order and
    ''' each branch replies and exits. The external inspection runs as a sequence: START resets
    ''' shared state and replies with POS_1, and each AT_POS_n grabs one image, colours the wafer
    ''' indicator and asks for the next position. The last position evaluates and saves all images
    ''' and replies LOAD. LOAD_END then starts the internal acquisition, and UNLOAD_END replies
    ''' READY.
    ''' </summary>
    Private Sub mNetworkTerminal_DataReceived(ByVal sender As Object, ByVal data As String)
        '1. Handshake.
        If data.ToLower = "handshake_secret_placeholder" Then
            ClientAuthenticated = True
            mNetworkTerminal.SendData("VelmeRel")
            Exit Sub
        End If
        '2. Message.
        If ClientAuthenticated Then
            ' START checks its preconditions in a fixed order and reports only the first one that
            ' fails, as a START_ERROR reply, without changing any state. Every check must pass
            ' before shared inspection state is reset further down.
            If data.ToLower = "start" Then
                If String.IsNullOrWhiteSpace(mRecipeTool.Recipe.SourceFilename) Then
                    Dim response As String = "START_ERROR: NO_RECIPE_LOADED"
                    mNetworkTerminal.SendData(response)
                    Exit Sub
                End If
                ' The PLC checks for door, emergency stop, pins and grating are skipped entirely
                ' when no PLC object exists, so START can proceed without hardware.
                If mIsmPlc IsNot Nothing Then
                    If mIsmPlc.DoorOpen Then
                        Dim response As String = "START_ERROR: DOOR_OPEN"
                        mNetworkTerminal.SendData(response)
                        Exit Sub
                    End If
                    If mIsmPlc.ExternalEStopInput Then
                        Dim response As String = "START_ERROR: NO_MCR"
                        mNetworkTerminal.SendData(response)
                        Exit Sub
                    End If
                    If Not mIsmPlc.PinsInitialized Then
                        Dim response As String = "START_ERROR: PINS_NOT_INITIALIZED"
                        mNetworkTerminal.SendData(response)
                        Exit Sub
                    End If
                    If Not mIsmPlc.GratingUp Then
                        Dim response As String = "START_ERROR: GRATING_NOT_AT_LOAD_POSITION"
                        mNetworkTerminal.SendData(response)
                        Exit Sub
                    End If
                    If mIsmPlc.PinState <> IsmPlc.PinStateValue.Extended Then
                        Dim response As String = "START_ERROR: PINS_NOT_EXTENDED"
                        mNetworkTerminal.SendData(response)
                        Exit Sub
                    End If
                End If
                ' Each metadata field blocks START only when its Required flag is on and the value
                ' is empty or whitespace. The flags and values are the ones set by the REQUIRE_*
                ' and SET_* commands below.
                If UserConfiguration.Singleton.Metadata.LotIdRequired AndAlso String.IsNullOrWhiteSpace(UserConfiguration.Singleton.Metadata.LotId) Then
                    Dim response As String = "START_ERROR: MISSING_LOT_ID"
                    mNetworkTerminal.SendData(response)
                    Exit Sub
                End If
                If UserConfiguration.Singleton.Metadata.OperatorIdRequired AndAlso String.IsNullOrWhiteSpace(UserConfiguration.Singleton.Metadata.OperatorId) Then
                    Dim response As String = "START_ERROR: MISSING_OPERATOR_ID"
                    mNetworkTerminal.SendData(response)
                    Exit Sub
                End If
                If UserConfiguration.Singleton.Metadata.ProductIdRequired AndAlso String.IsNullOrWhiteSpace(UserConfiguration.Singleton.Metadata.ProductId) Then
                    Dim response As String = "START_ERROR: MISSING_PRODUCT_ID"
                    mNetworkTerminal.SendData(response)
                    Exit Sub
                End If
                If UserConfiguration.Singleton.Metadata.TestIdRequired AndAlso String.IsNullOrWhiteSpace(UserConfiguration.Singleton.Metadata.TestId) Then
                    Dim response As String = "START_ERROR: MISSING_TEST_ID"
                    mNetworkTerminal.SendData(response)
                    Exit Sub
                End If

                ' Closes the MDI children of the previous run but keeps tool windows, judged by
                ' FixedToolWindow or SizableToolWindow border style, so panels such as the camera
                ' or settings stay open.
                For Each f As Form In MdiChildren
                    Select Case f.FormBorderStyle
                        Case FormBorderStyle.FixedToolWindow, FormBorderStyle.SizableToolWindow
                        Case Else
                            f.Close()
                    End Select
                Next

                ' The yyyyMMddTHHmmss stamp uses only digits and a literal T, so it works as a
                ' folder name and as a file prefix that sorts by time. Together with the new GUID
                ' it identifies this run in the START reply and in the saved data path.
                Globals.Singleton.InspectionTimestamp = Now.ToString("yyyyMMddTHHmmss")
                Globals.Singleton.InspectionId = Guid.NewGuid
                ' Emptying the intensity list resets the position sequence, because AT_POS
                ' computes the expected position as the list count plus one. After START, only
                ' AT_POS_1 is accepted.
                IsmExternalInspectionIntensities.Clear()
                Dim configuration As WaferIndicator.ConfigurationValue
                ' Maps the wafer type in the current settings to the indicator layout, so the
                ' section count and shape match the wafer being inspected.
                Select Case Globals.Singleton.CurrentIsmSettings.WaferType
                    Case frmIsmSettings.IsmSettings.WaferTypeValue._200mmCircle
                        configuration = WaferIndicator.ConfigurationValue.W200mmCircle
                    Case frmIsmSettings.IsmSettings.WaferTypeValue._300mmCircle
                        configuration = WaferIndicator.ConfigurationValue.W300mmCircle
                    Case frmIsmSettings.IsmSettings.WaferTypeValue._340mmSquare
                        configuration = WaferIndicator.ConfigurationValue.Square340mm
                End Select
                mfrmWaferIndicator = New frmWaferIndicator(configuration)
                mfrmWaferIndicator.Text += " - " & Globals.Singleton.InspectionTimestamp
                ' Creates the per-run folder under My Documents where the final .akx_daq file is
                ' saved. CreateDirectory does nothing if the folder already exists.
                Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\" & Globals.Singleton.InspectionTimestamp)
                AddHandler mfrmWaferIndicator.WaferIndicator.SectionMouseClick, AddressOf mfrmWaferIndicator_SectionMouseClick
                AddHandler mfrmWaferIndicator.FormClosed, AddressOf mfrmWaferIndicator_FormClosed
                ' The indicator window is disabled while the run is in progress. Its click and
                ' close handlers are still attached above for when it is enabled.
                mfrmWaferIndicator.Enabled = False
                mfrmWaferIndicator.StartPosition = FormStartPosition.Manual
                mfrmWaferIndicator.MdiParent = Me
                mfrmWaferIndicator.Show()

                mIsmInspectionImages = New frmIsmInspectionImages
                mIsmInspectionImages.MdiParent = Me
                Globals.Singleton.Ism_Plc.ExternalLight = True
                lblInspectionStatus.Text = "External Inspection"
                ' Replies with the inspection GUID and timestamp, then asks the client to move to
                ' position 1. The client confirms arrival with AT_POS_1.
                mNetworkTerminal.SendData("START: " & Globals.Singleton.InspectionId.ToString & "," & Globals.Singleton.InspectionTimestamp)
                mNetworkTerminal.SendData("POS_1")
                Exit Sub
            End If
            ' Replies with the enum member name of the current wafer type.
            If data.ToLower = "wafer_type" Then
                mNetworkTerminal.SendData("WAFER_TYPE: " & Globals.Singleton.CurrentIsmSettings.WaferType.ToString)
                Exit Sub
            End If

            If data.ToLower.StartsWith("load_recipe ") Or data.ToLower.StartsWith("lr ") Then
                ' The StartsWith test guarantees a space, so removing everything before the first
                ' space leaves only the argument. For example, "LR  wafer1" loses "LR", trims to
                ' "wafer1" and becomes "wafer1.akx_recipe". A relative name is resolved against
                ' the process working directory.
                Dim recipeFilename As String = data.Remove(0, data.IndexOf(" "c)).Trim
                If String.IsNullOrWhiteSpace(recipeFilename) Then
                    Dim response As String = "LOAD_RECIPE_EMPTY_FILENAME"
                    mNetworkTerminal.SendData(response)
                    Exit Sub
                End If
                If Not recipeFilename.ToLower.EndsWith(".akx_recipe") Then recipeFilename &= ".akx_recipe"
                If Not IO.File.Exists(recipeFilename) Then
                    Dim response As String = "LOAD_RECIPE_FILE_NOT_FOUND: " & recipeFilename
                    mNetworkTerminal.SendData(response)
                    Exit Sub
                End If
                ' Loading has two stages. Constructing the recipe separates unsupported recipes
                ' from unreadable ones, and handing it to the recipe tool reports any failure as
                ' corrupt. Success is reported only after both stages finish.
                Dim loadedRecipe As akx_recipe
                Try
                    loadedRecipe = New akx_recipe(recipeFilename)
                Catch ex As RecipeTool.UnsupportedRecipeException
                    Dim response As String = "LOAD_RECIPE_UNSUPPORTED_RECIPE: " & recipeFilename
                    mNetworkTerminal.SendData(response)
                    Exit Sub
                Catch ex As Exception
                    Dim response As String = "LOAD_RECIPE_CORRUPT_RECIPE: " & recipeFilename
                    mNetworkTerminal.SendData(response)
                    Exit Sub
                End Try
                Try
                    mRecipeTool.LoadRecipe(loadedRecipe)
                Catch ex As Exception
                    Dim response As String = "LOAD_RECIPE_CORRUPT_RECIPE: " & recipeFilename
                    mNetworkTerminal.SendData(response)
                    Exit Sub
                End Try
                Dim responseString As String = "LOAD_RECIPE_SUCCESSFUL: " & recipeFilename
                mNetworkTerminal.SendData(responseString)
                Exit Sub
            End If
            If data.ToLower.StartsWith("set_lot_id ") Or data.ToLower.StartsWith("slid ") Then
                ' The value is everything after the first space, trimmed, and may be empty. For
                ' example, "slid " sets an empty lot ID and still replies successful unless the
                ' setter throws. After a successful set, the metadata object is pushed to the
                ' metadata form so the UI shows the new value.
                Dim lotId As String = data.Remove(0, data.IndexOf(" "c)).Trim
                Try
                    UserConfiguration.Singleton().Metadata.LotId = lotId
                Catch ex As Exception
                    mNetworkTerminal.SendData("SET_LOT_ID_FAILED: " & lotId)
                    Exit Sub
                End Try
                mNetworkTerminal.SendData("SET_LOT_ID_SUCCESSFUL: " & lotId)
                mfrmMetadata.MetadataSettings.Metadata = UserConfiguration.Singleton.Metadata
                Exit Sub
            End If
            If data.ToLower.StartsWith("require_lot_id ") Or data.ToLower.StartsWith("rlid ") Then
                ' Accepts on/yes/true or off/no/false in any case. Any other value replies FAILED
                ' and leaves both the flag and the metadata form unchanged.
                Dim lotIdRequired As String = data.Remove(0, data.IndexOf(" "c)).Trim
                Select Case lotIdRequired.ToLower
                    Case "on", "yes", "true"
                        UserConfiguration.Singleton().Metadata.LotIdRequired = True
                        mNetworkTerminal.SendData("REQUIRE_LOT_ID_ON")
                    Case "off", "no", "false"
                        UserConfiguration.Singleton().Metadata.LotIdRequired = False
                        mNetworkTerminal.SendData("REQUIRE_LOT_ID_OFF")
                    Case Else
                        mNetworkTerminal.SendData("REQUIRE_LOT_ID_FAILED: Unknown switch value '" & lotIdRequired & "'")
                        Exit Sub
                End Select
                mfrmMetadata.MetadataSettings.Metadata = UserConfiguration.Singleton.Metadata
                Exit Sub
            End If
            ' Follows the same pattern as the lot ID: the text after the first space is trimmed,
            ' stored, acknowledged, and the metadata form is refreshed.
            If data.ToLower.StartsWith("set_operator_id ") Or data.ToLower.StartsWith("soid ") Then
                Dim operatorId As String = data.Remove(0, data.IndexOf(" "c)).Trim
                Try
                    UserConfiguration.Singleton().Metadata.OperatorId = operatorId
                Catch ex As Exception
                    mNetworkTerminal.SendData("SET_OPERATOR_ID_FAILED: " & operatorId)
                    Exit Sub
                End Try
                mNetworkTerminal.SendData("SET_OPERATOR_ID_SUCCESSFUL: " & operatorId)
                mfrmMetadata.MetadataSettings.Metadata = UserConfiguration.Singleton.Metadata
                Exit Sub
            End If
            ' Same switch parsing as REQUIRE_LOT_ID. Only a recognised value changes the flag and
            ' refreshes the form.
            If data.ToLower.StartsWith("require_operator_id ") Or data.ToLower.StartsWith("roid ") Then
                Dim operatorIdRequired As String = data.Remove(0, data.IndexOf(" "c)).Trim
                Select Case operatorIdRequired.ToLower
                    Case "on", "yes", "true"
                        UserConfiguration.Singleton().Metadata.OperatorIdRequired = True
                        mNetworkTerminal.SendData("REQUIRE_OPERATOR_ID_ON")
                    Case "off", "no", "false"
                        UserConfiguration.Singleton().Metadata.OperatorIdRequired = False
                        mNetworkTerminal.SendData("REQUIRE_OPERATOR_ID_OFF")
                    Case Else
                        mNetworkTerminal.SendData("REQUIRE_OPERATOR_ID_FAILED: Unknown switch value '" & operatorIdRequired & "'")
                        Exit Sub
                End Select
                mfrmMetadata.MetadataSettings.Metadata = UserConfiguration.Singleton.Metadata
                Exit Sub
            End If
            ' Same pattern as the other ID setters. A failure in the setter replies FAILED and
            ' skips the form refresh.
            If data.ToLower.StartsWith("set_product_id ") Or data.ToLower.StartsWith("spid ") Then
                Dim productId As String = data.Remove(0, data.IndexOf(" "c)).Trim
                Try
                    UserConfiguration.Singleton().Metadata.ProductId = productId
                Catch ex As Exception
                    mNetworkTerminal.SendData("SET_PRODUCT_ID_FAILED: " & productId)
                    Exit Sub
                End Try
                mNetworkTerminal.SendData("SET_PRODUCT_ID_SUCCESSFUL: " & productId)
                mfrmMetadata.MetadataSettings.Metadata = UserConfiguration.Singleton.Metadata
                Exit Sub
            End If
            ' Same switch parsing as the other REQUIRE commands, here for the product ID
            ' requirement checked by START.
            If data.ToLower.StartsWith("require_product_id ") Or data.ToLower.StartsWith("rpid ") Then
                Dim productIdRequired As String = data.Remove(0, data.IndexOf(" "c)).Trim
                Select Case productIdRequired.ToLower
                    Case "on", "yes", "true"
                        UserConfiguration.Singleton().Metadata.ProductIdRequired = True
                        mNetworkTerminal.SendData("REQUIRE_PRODUCT_ID_ON")
                    Case "off", "no", "false"
                        UserConfiguration.Singleton().Metadata.ProductIdRequired = False
                        mNetworkTerminal.SendData("REQUIRE_PRODUCT_ID_OFF")
                    Case Else
                        mNetworkTerminal.SendData("REQUIRE_PRODUCT_ID_FAILED: Unknown switch value '" & productIdRequired & "'")
                        Exit Sub
                End Select
                mfrmMetadata.MetadataSettings.Metadata = UserConfiguration.Singleton.Metadata
                Exit Sub
            End If
            ' Same pattern as the other ID setters, for the test ID that START may require.
            If data.ToLower.StartsWith("set_test_id ") Or data.ToLower.StartsWith("stid ") Then
                Dim testId As String = data.Remove(0, data.IndexOf(" "c)).Trim
                Try
                    UserConfiguration.Singleton().Metadata.TestId = testId
                Catch ex As Exception
                    mNetworkTerminal.SendData("SET_TEST_ID_FAILED: " & testId)
                    Exit Sub
                End Try
                mNetworkTerminal.SendData("SET_TEST_ID_SUCCESSFUL: " & testId)
                mfrmMetadata.MetadataSettings.Metadata = UserConfiguration.Singleton.Metadata
                Exit Sub
            End If
            ' Same switch parsing as the other REQUIRE commands, here for the test ID requirement.
            If data.ToLower.StartsWith("require_test_id ") Or data.ToLower.StartsWith("rtid ") Then
                Dim testIdRequired As String = data.Remove(0, data.IndexOf(" "c)).Trim
                Select Case testIdRequired.ToLower
                    Case "on", "yes", "true"
                        UserConfiguration.Singleton().Metadata.TestIdRequired = True
                        mNetworkTerminal.SendData("REQUIRE_TEST_ID_ON")
                    Case "off", "no", "false"
                        UserConfiguration.Singleton().Metadata.TestIdRequired = False
                        mNetworkTerminal.SendData("REQUIRE_TEST_ID_OFF")
                    Case Else
                        mNetworkTerminal.SendData("REQUIRE_TEST_ID_FAILED: Unknown switch value '" & testIdRequired & "'")
                        Exit Sub
                End Select
                mfrmMetadata.MetadataSettings.Metadata = UserConfiguration.Singleton.Metadata
                Exit Sub
            End If

            ' Any message starting with at_pos_ or atp is handled here and never reaches the final
            ' catch-all. The full match then needs one or two digits and nothing else. For
            ' example, "AT_POS_3" gives 3 and "atp12" gives 12, while "at_pos_3x" is rejected as
            ' unrecognized.
            If Regex.IsMatch(data.ToLower, "^(at_pos_|atp)") Then
                Dim m As Match = Regex.Match(data.ToLower, "^(at_pos_|atp)(\d{1,2})$")
                If Not m.Success Then
                    mNetworkTerminal.SendData("UNRECOGNIZED_COMMAND: " & data)
                    Exit Sub
                End If
                Dim atPos As Integer = CInt(m.Groups(2).Value)
                Dim positionCount As Integer = frmIsmSettings.IsmSettings.RequiredInspectionImages(Globals.Singleton.CurrentIsmSettings.WaferType)
                ' Positions above the required image count for the wafer type are rejected. For
                ' example, with 4 required images, AT_POS_5 is refused.
                If atPos > positionCount Then
                    mNetworkTerminal.SendData("INVALID_COMMAND: " & data & " (maximum is AT_POS_" & positionCount)
                    Exit Sub
                End If
                ' Enforces strict order. After START the list is empty, so 1 is expected; after
                ' AT_POS_1 stores its image, 2 is expected. Repeats, skips and position 0 are all
                ' refused without touching any state.
                Dim expectedPos As Integer = IsmExternalInspectionIntensities.Count + 1
                If atPos <> expectedPos Then
                    mNetworkTerminal.SendData("INVALID_COMMAND: " & data & " (expecting AT_POS" & IsmExternalInspectionIntensities.Count + 1)
                    Exit Sub
                End If
                Dim extCamInt As Intensity16
                If mExternalInspectionWindow IsNot Nothing Then
                    ' With an external camera window, a live averaged and filtered grab is taken.
                    ' Without one, a stored simulated frame is used, indexed from zero, so
                    ' AT_POS_1 uses frame 0.
                    extCamInt = mExternalInspectionWindow.Grab(Globals.Singleton.CurrentIsmSettings.ExternalCameraExposureCount, frmIsmExternalCamera.SmoothingFilter, Nothing, True)
                Else
                    extCamInt = New Intensity16(SimulatedIsmExternalCameraFrames(atPos - 1))
                End If
                ' Indicator sections are numbered from 1 and match the position numbers. The
                ' previous section goes back to the normal control colour and the current one is
                ' highlighted.
                If 1 < atPos Then mfrmWaferIndicator.WaferIndicator.SectionFillColor(atPos - 1) = Color.FromKnownColor(KnownColor.Control)
                mfrmWaferIndicator.WaferIndicator.SectionFillColor(atPos) = Color.LightBlue
                mfrmWaferIndicator.WaferIndicator.Invalidate()

                Dim occurrences As New List(Of Occurrence)
                ' Part tracking runs only when there is exactly one tracking model per position.
                ' The model for this position is taken at index atPos minus 1 and loaded into the
                ' shared part tracker before searching.
                If (Globals.Singleton.CurrentIsmSettings.PartTrackingSettings IsNot Nothing) AndAlso (Globals.Singleton.CurrentIsmSettings.PartTrackingSettings.Count = positionCount) Then
                    Dim akm As VelmeRel.Algorithms.AKMFile = Globals.Singleton.CurrentIsmSettings.PartTrackingSettings(atPos - 1)
                    Globals.Singleton.PartTrackingForm.PartTracker.Load(akm)
                    Dim mb As New MatrixByte(extCamInt)
                    mb.maskval = CByte(0)
                    ' The image is converted, cropped to the tracker's first search area and given
                    ' to the tracker as its target. The same search-area offset is used later when
                    ' the image is added to the inspection view.
                    mb.crop(Globals.Singleton.PartTrackingForm.PartTracker.SearchAreaBounds(0))
                    Globals.Singleton.PartTrackingForm.PartTracker.AssignTargetImage(mb.non(True))
                    Dim res As ModelFinderSearchResult = Globals.Singleton.PartTrackingForm.PartTracker.Search
                    ' The expected die occurrences are stored as XML inside the model file. Every
                    ' Occurrence element under the root is parsed into the occurrences list.
                    Dim occurrencesXml As String = akm.extract_data_as_string("OccurrencesXml")

                    Dim doc As New Xml.XmlDocument
                    doc.LoadXml(occurrencesXml)
                    If Not doc.DocumentElement.Name = "Occurrences" Then
                    End If
                    Dim nodes As Xml.XmlNodeList = doc.DocumentElement.SelectNodes("Occurrence")

                    Dim dies As New List(Of Occurrence)
                    Dim unknownOccurrences As New List(Of Occurrence)
                    For Each node As Xml.XmlNode In nodes
                        Dim nodeOccurrence As Occurrence = Occurrence.FromXmlString(node.OuterXml)
                        occurrences.Add(nodeOccurrence)
                    Next

                    ' A search with no hits shows a modal message box, so this handler waits for
                    ' the user to dismiss it before the position is stored and the next request is
                    ' sent.
                    If res.Occurrence.Count = 0 Then
                        MessageBox.Show("No dies found.")
                    ElseIf res.Occurrence.Count <> occurrences.Count Then
                        Dim resultOccurrence As VelmeRel.PartTracking.Occurrence
                        'Sort as we would for sorting.
                        Globals.Singleton.PartTrackingForm.PartTracker.SortResult(res.Occurrence, ArrangeStartingPosition.TopLeft, Orientation.Horizontal, CInt(Globals.Singleton.PartTrackingForm.PartTracker.ModelSize(0).Height / 2))
                        ' Results are sorted top-left first by rows, using half the model height
                        ' as the row tolerance. Each result is then matched to the first expected
                        ' occurrence whose X and Y both lie within 35 pixels. For example,
                        ' expected (100,200) matches found (120,230), but not found (140,200)
                        ' because the X difference is 40. A matched result takes the expected
                        ' name, and that expected entry is removed so it cannot match twice.
                        Dim tolerance As Integer = 35
                        For index As Integer = 0 To res.Occurrence.Count - 1
                            resultOccurrence = res.Occurrence(index)
                            Dim matchingOccurrence As Occurrence = occurrences.FirstOrDefault(Function(o As Occurrence)
                                                                                                  Return Math.Abs(o.Bounds.X - resultOccurrence.Bounds.X) <= tolerance AndAlso Math.Abs(o.Bounds.Y - resultOccurrence.Bounds.Y) <= tolerance
                                                                                                  End Function)
                            If matchingOccurrence Is Nothing Then
                                unknownOccurrences.Add(resultOccurrence)
                            Else
                                resultOccurrence.Name = matchingOccurrence.Name
                                dies.Add(resultOccurrence)
                                occurrences.Remove(matchingOccurrence)
                            End If
                        Next
                    End If
                End If

                ' Storing the image raises the list count to atPos, which is what makes the next
                ' position the expected one.
                IsmExternalInspectionIntensities.Add(extCamInt)
                ' The image is added to the inspection view only when a die size is configured. It
                ' is placed using the search area's top-left corner in absolute image coordinates.
                If Globals.Singleton.CurrentIsmSettings.DieSize IsNot Nothing Then mIsmInspectionImages.AddSingulatedWaferInspectionImage(extCamInt, occurrences, Globals.Singleton.PartTrackingForm.PartTracker.SearchAreaBounds(0).AbsoluteRectangle(extCamInt.Size).Location)
                ' Any position before the last asks the client for the next one and stops here.
                ' Only the final position falls through to evaluation.
                If atPos < positionCount Then
                    mNetworkTerminal.SendData("POS_" & atPos + 1)
                    Exit Sub
                End If
                mfrmWaferIndicator.WaferIndicator.Reset()
                If mIsmPlc IsNot Nothing AndAlso mIsmPlc.Initialized Then mIsmPlc.ExternalLight = False
                Dim ism As New akx_daq
                ' The light-compensation image, if present, is appended after the position images
                ' and before evaluation. The evaluated and saved list can therefore hold one more
                ' entry than the position count.
                If Globals.Singleton.IsmExternalCameraLightCompensation IsNot Nothing Then IsmExternalInspectionIntensities.Add(Globals.Singleton.IsmExternalCameraLightCompensation)
                Dim externalResults = mIsmInspectionImages.EvaluateMoldedWaferInspections(IsmExternalInspectionIntensities, Globals.Singleton.CurrentIsmSettings.WaferType)
                ism.intensity = IsmExternalInspectionIntensities
                ' Saves every stored image as one .akx_daq file in the run folder created at
                ' START. The file is named with the timestamp and the position count.
                ism.save(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\" & Globals.Singleton.InspectionTimestamp & "\" & Globals.Singleton.InspectionTimestamp & "_" & positionCount & "WaferSections.akx_daq")

                ' CBool of the count is True whenever evaluation returns any entries. Each entry's
                ' alignment key is mapped to a wafer section, which is coloured red.
                ExternalInspectionFailed = CBool(externalResults.Count)
                If ExternalInspectionFailed Then
                    For Each result As KeyValuePair(Of ContentAlignment, Integer) In externalResults
                        mfrmWaferIndicator.WaferIndicator.SectionFillColor(frmIsmInspectionImages.ContentAlignmentToWaferQuadrantIndex(result.Key, Globals.Singleton.CurrentIsmSettings.WaferType)) = Color.Red
                    Next
                    mfrmWaferIndicator.WaferIndicator.Invalidate()
                End If
                ' The ExternalInspectionFails switch, set by a licensed test command below, forces
                ' a failure on random sections. With SectionCount 4 and a draw of 0.7, failCount
                ' is floor(5 × 0.7) = 3, and each pick falls in 1..4. Duplicate picks are skipped,
                ' so fewer sections than failCount may turn red.
                If ExternalInspectionFails Then
                    ExternalInspectionFailed = True
                    Dim failCount As Integer = CInt(Math.Floor((mfrmWaferIndicator.WaferIndicator.SectionCount + 1) * myRandom.NextDouble))
                    If failCount < 1 Then failCount = 1
                    Dim failedSectionNumbers As New List(Of Integer)
                    Dim sectionNumber As Integer
                    For i As Integer = 0 To failCount - 1
                        sectionNumber = CInt(Math.Floor((mfrmWaferIndicator.WaferIndicator.SectionCount * myRandom.NextDouble()) + 1))
                        If Not failedSectionNumbers.Contains(sectionNumber) Then
                            failedSectionNumbers.Add(sectionNumber)
                        End If
                    Next
                    For Each sn As Integer In failedSectionNumbers
                        mfrmWaferIndicator.WaferIndicator.SectionFillColor(sn) = Color.Red
                    Next
                End If
                ' Tells the client the external part is done and it should load the wafer. The
                ' client answers with LOAD_END.
                mNetworkTerminal.SendData("LOAD")
                lblInspectionStatus.Text = "Loading..."
                'End request
                Exit Sub
            End If

            ' LOAD_END repeats the recipe check, turns on the internal light and retracts the pins
            ' when a PLC exists, and moves the grating to measurement position 1. It then starts
            ' internal acquisition at index 0. No network reply is sent from this branch.
            If data.ToLower = "load_end" Then
                If String.IsNullOrWhiteSpace(mRecipeTool.Recipe.SourceFilename) Then
                    Dim response As String = "ACQUIRE_SETUP_ERROR: NO_RECIPE_LOADED"
                    mNetworkTerminal.SendData(response)
                    Exit Sub
                End If
                If mIsmPlc IsNot Nothing Then
                    mIsmPlc.InternalLight = True
                    mIsmPlc.RetractPins(True)
                End If
                mIsmMachineControls_SetGratingToMeasurementPosition1(New Object)
                lblInspectionStatus.Text = "Internal Inspection"
                myCameraForm.IsmAcquire(0)
                Exit Sub
            End If
            ' UNLOAD_END closes the cycle with READY and appends Idle on a new line of the status
            ' label, keeping the previous status text above it.
            If data.ToLower = "unload_end" Then
                mNetworkTerminal.SendData("READY")
                lblInspectionStatus.Text = (lblInspectionStatus.Text & vbLf & "Idle")
                Exit Sub
            End If
            ' Incoming UNRECOGNIZED_COMMAND messages are ignored. Otherwise the catch-all below
            ' would echo them back, and two peers could keep bouncing the message between them.
            If data.ToLower.StartsWith("unrecognized_command:") Then
                Exit Sub
            End If

            ' These test switches take effect only with the internal license. Without it, control
            ' falls through to the catch-all and the client gets UNRECOGNIZED_COMMAND.
            If data.ToLower = "external_inspection_fails" Then
                If LicenseCheck.VelmeRel_Internal_License() Then
                    ExternalInspectionFails = True
                    Exit Sub
                End If
            ElseIf data.ToLower = "external_inspection_passes" Then
                If LicenseCheck.VelmeRel_Internal_License() Then
                    ExternalInspectionFails = False
                    Exit Sub
                End If
            ElseIf data.ToLower = "internal_inspection_fails" Then
                If LicenseCheck.VelmeRel_Internal_License() Then
                    InternalInspectionFails = True
                    Exit Sub
                End If
            ElseIf data.ToLower = "internal_inspection_passes" Then
                If LicenseCheck.VelmeRel_Internal_License() Then
                    InternalInspectionFails = False
                    Exit Sub
                End If
            End If

            ' Every authenticated message not handled above is echoed back with this prefix, so
            ' the client always gets some reply.
            mNetworkTerminal.SendData("UNRECOGNIZED_COMMAND: " & data)
        End If
    End Sub

End Class
