' Handles the ISM-specific menu items and machine events of the main MDI form. The settings item
' turns the chosen vacuum configuration into a new akx_recipe, built from the camera form's
' current profile acquisitions, and loads it. The window items toggle MDI child windows. PLC
' alarm, warning and status events are marshalled onto the UI thread. Network connection changes
' lock or unlock the local UI and swap a user setting while a client is connected.
#Region "Velmerel Standard Imports"

Option Explicit On
Option Strict On

Imports VelmeRel.Algorithms
Imports VelmeRel.Engine
Imports VelmeRel.Recipe
Imports VelmeRel.Utility.VB
Imports VelmeRel.Utility.CPP
Imports System.Deployment.Application
Imports System.Drawing
Imports System.ComponentModel

#End Region

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Fields"

#End Region

#Region "Methods, Subs & Functions"

#Region "Event Handlers"

#Region "BackgroundWorker"

#End Region

    ''' <summary>
    ''' Edits a copy of the current ISM settings and, on OK, builds a recipe whose manual
    ''' measurements and OnDemand entry are each a separate new AnalysisRecipe made from one chosen
    ''' profile acquisition. With two acquisitions, entry 0 serves VacuumOff and entry 1 serves
    ''' VacuumOn. With any other count, only entry 0 is used.
    ''' </summary>
    Private Sub tsmiIsmSettings_Click(sender As Object, e As EventArgs)
        Dim IsmSettings As New frmIsmSettings : IsmSettings.Settings = Globals.Singleton.CurrentIsmSettings
        Dim IsmRecipe As akx_recipe
        Dim Recipe As AnalysisRecipe
        If IsmSettings.ShowDialog() = DialogResult.OK Then
            Globals.Singleton.CurrentIsmSettings = IsmSettings.Settings : IsmSettings.Dispose()
            If myCameraForm.RecipeTool.Recipe.ProfileAcq.Count = 2 Then
                ' With two acquisitions and the VacuumOffThenVacuumOn configuration, neither
                ' branch matches, so Recipe stays Nothing and no recipe is loaded.
                If Globals.Singleton.CurrentIsmSettings.MeasurementConfiguration = frmIsmSettings.IsmSettings.MeasurementConfigurationValue.VacuumOff Then
                    Recipe = New AnalysisRecipe(myCameraForm.RecipeTool.Recipe.ProfileAcq(0), AnalysisRecipe.CopyFilter.CopyReportingOnly)
                ElseIf Globals.Singleton.CurrentIsmSettings.MeasurementConfiguration = frmIsmSettings.IsmSettings.MeasurementConfigurationValue.VacuumOn Then
                    Recipe = New AnalysisRecipe(myCameraForm.RecipeTool.Recipe.ProfileAcq(1), AnalysisRecipe.CopyFilter.CopyReportingOnly)
                End If
                If Recipe IsNot Nothing Then
                    IsmRecipe = New akx_recipe
                    IsmRecipe.InsertManualMeasurement(New AnalysisRecipe(Recipe, AnalysisRecipeBase.CopyFilter.CopyReportingOnly), 0)
                    IsmRecipe.OnDemand = New AnalysisRecipe(Recipe, AnalysisRecipeBase.CopyFilter.CopyReportingOnly)
                End If
            Else
                ' Both the "Vacuum On" and "Vacuum Off" measurements are copies of entry 0 that
                ' differ only by name. They are inserted at position 0 in that order.
                If Globals.Singleton.CurrentIsmSettings.MeasurementConfiguration = frmIsmSettings.IsmSettings.MeasurementConfigurationValue.VacuumOffThenVacuumOn Then
                    Recipe = New AnalysisRecipe(myCameraForm.RecipeTool.Recipe.ProfileAcq(0), AnalysisRecipe.CopyFilter.CopyReportingOnly)
                    IsmRecipe = New akx_recipe
                    IsmRecipe.InsertManualMeasurement(New AnalysisRecipe(Recipe, AnalysisRecipeBase.CopyFilter.CopyReportingOnly) With {.Name = "Vacuum On"}, 0)
                    IsmRecipe.InsertManualMeasurement(New AnalysisRecipe(Recipe, AnalysisRecipeBase.CopyFilter.CopyReportingOnly) With {.Name = "Vacuum Off"}, 0)
                    IsmRecipe.OnDemand = New AnalysisRecipe(Recipe, AnalysisRecipeBase.CopyFilter.CopyReportingOnly)
                Else
                    ' A single acquisition is only relabelled when its name is the opposite of the
                    ' chosen configuration. If the name already matches, or is anything else,
                    ' IsmRecipe stays Nothing and the current recipe is kept.
                    If myCameraForm.RecipeTool.Recipe.ProfileAcq(0).Name = "Vacuum On" And Globals.Singleton.CurrentIsmSettings.MeasurementConfiguration = frmIsmSettings.IsmSettings.MeasurementConfigurationValue.VacuumOff Then
                        Recipe = New AnalysisRecipe(myCameraForm.RecipeTool.Recipe.ProfileAcq(0), AnalysisRecipe.CopyFilter.CopyReportingOnly)
                        IsmRecipe = New akx_recipe
                        IsmRecipe.InsertManualMeasurement(New AnalysisRecipe(Recipe, AnalysisRecipeBase.CopyFilter.CopyReportingOnly) With {.Name = "Vacuum Off"}, 0)
                        IsmRecipe.OnDemand = New AnalysisRecipe(Recipe, AnalysisRecipeBase.CopyFilter.CopyReportingOnly)
                    End If
                    If myCameraForm.RecipeTool.Recipe.ProfileAcq(0).Name = "Vacuum Off" And Globals.Singleton.CurrentIsmSettings.MeasurementConfiguration = frmIsmSettings.IsmSettings.MeasurementConfigurationValue.VacuumOn Then
                        Recipe = New AnalysisRecipe(myCameraForm.RecipeTool.Recipe.ProfileAcq(0), AnalysisRecipe.CopyFilter.CopyReportingOnly)
                        IsmRecipe = New akx_recipe
                        IsmRecipe.InsertManualMeasurement(New AnalysisRecipe(Recipe, AnalysisRecipeBase.CopyFilter.CopyReportingOnly) With {.Name = "Vacuum On"}, 0)
                        IsmRecipe.OnDemand = New AnalysisRecipe(Recipe, AnalysisRecipeBase.CopyFilter.CopyReportingOnly)
                    End If
                End If
            End If
            ' Runs only if one of the branches above built a recipe. Otherwise the settings are
            ' saved but the camera form's recipe is untouched.
            If IsmRecipe IsNot Nothing Then myCameraForm.RecipeTool.LoadRecipe(IsmRecipe)
        Else
            ' On cancel the dialog is disposed here; on OK it was disposed right after its
            ' settings were copied out.
            IsmSettings.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Toggles the machine status window: show it if hidden, hide it if it is the active child,
    ''' otherwise bring it to the front.
    ''' </summary>
    Private Sub tsmiIsmMachineStatus_Click(sender As Object, e As EventArgs)
        If Not mfrmIsmMachineStatus.Visible Then
            ' Point.Empty means the window has not been placed yet, so it is docked near the
            ' bottom-left only the first time. Example: Bottom 800, strips 22 and 24, window
            ' height 200 gives Y = 800 - 22 - 24 - 200 - 6 = 548.
            If mfrmIsmMachineStatus.Location = Point.Empty Then
                mfrmIsmMachineStatus.Location = New Point(Me.ClientRectangle.Left, Me.ClientRectangle.Bottom - StatusStrip1.Height - MenuStrip1.Height - mfrmIsmMachineStatus.Height - 6)
            End If
            mfrmIsmMachineStatus.Show()
        Else
            If ActiveMdiChild Is mfrmIsmMachineStatus Then
                mfrmIsmMachineStatus.Hide()
            Else
                mfrmIsmMachineStatus.Activate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same show/hide/activate toggle as the machine status window, without initial positioning.
    ''' </summary>
    Private Sub tsmiExternalInspectionCamera_Click(sender As Object, e As EventArgs)
        If Not mExternalInspectionWindow.Visible Then
            mExternalInspectionWindow.Show()
        Else
            If ActiveMdiChild Is mExternalInspectionWindow Then
                mExternalInspectionWindow.Hide()
            Else
                mExternalInspectionWindow.Activate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Control.Invoke runs the handler synchronously on the UI thread. While the form is not
    ''' visible the event is dropped rather than marshalled.
    ''' </summary>
    Private Sub mIsmPlc_AlarmChanged(sender As Object, Alarms As System.Collections.Generic.List(Of Integer))
        If Me.Visible Then Me.Invoke(New IsmPlc_EventDelegate1(AddressOf mIsmPlc_AlarmChanged_Handler), New Object() {sender, Alarms})
    End Sub
    Private Sub mIsmPlc_AlarmChanged_Handler(sender As Object, Alarms As List(Of Integer))
        If Me.Handle = IntPtr.Zero Then Exit Sub
    End Sub
    Private Sub mIsmPlc_WarningChanged(sender As Object, Warnings As List(Of Integer))
        If Me.Visible Then Me.Invoke(New IsmPlc_EventDelegate1(AddressOf mIsmPlc_WarningChanged_Handler), New Object() {sender, Warnings})
    End Sub
    Private Sub mIsmPlc_WarningChanged_Handler(sender As Object, Warnings As List(Of Integer))
        If Me.Handle = IntPtr.Zero Then Exit Sub
    End Sub
    Private Sub mIsmPlc_StatusChanged(sender As Object, Status As List(Of Integer))
        If Me.Visible Then Me.Invoke(New IsmPlc_EventDelegate1(AddressOf mIsmPlc_StatusChanged_Handler), New Object() {sender, Status})
    End Sub
    ''' <summary>
    ''' Maps PLC status codes to control enablement. Example: {2, 128} enables both the chuck pins
    ''' and the grating buttons; {2, 8, 128} disables the pins because code 8 is present.
    ''' </summary>
    Private Sub mIsmPlc_StatusChanged_Handler(sender As Object, Status As List(Of Integer))
        If mIsmMachineControls IsNot Nothing Then
            mIsmMachineControls.ExtendRetractChuckPinsEnabled = Status.Contains(128) And Not Status.Contains(8)
            mIsmMachineControls.GratingMovementButtonsEnabled = Status.Contains(2)
        End If
        ' Motion control enablement follows status code 2, but only once myHeightControl exists.
        If myHeightControl IsNot Nothing Then Globals.Singleton.MotionControl.Control.Enabled = Status.Contains(2)
    End Sub

    ''' <summary>
    ''' Same show/hide/activate toggle for the network terminal window.
    ''' </summary>
    Private Sub tsmiRemoteNetworkConnection_Click(sender As Object, e As EventArgs)
        If Not mNetworkTerminal.Visible Then
            mNetworkTerminal.Show()
        Else
            If ActiveMdiChild Is mNetworkTerminal Then
                mNetworkTerminal.Hide()
            Else
                mNetworkTerminal.Activate()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs before a client connection is accepted. On ISM equipment without light compensation
    ''' data, it shows an error and throws, so the exception propagates to the code that raised the
    ''' event.
    ''' </summary>
    Private Sub mNetworkTerminal_ImpendingClientConnection(sender As Object)
        If AnalysisEngine.singleton.Equipment = AnalysisEngine.Equipment_t.ISM AndAlso Globals.Singleton.IsmExternalCameraLightCompensation Is Nothing Then
            MessageBox.Show("ISM External Camera 'Light Compensation' data is required before connecting to ORCAS.", "Hardware Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw New Exception
        End If
    End Sub

    ''' <summary>
    ''' Saves the user's CloseAllWindowsOnAcquire on connect and forces it off, then restores it on
    ''' disconnect. Two connects without a disconnect between them would save False over the user's
    ''' value.
    ''' </summary>
    Private Sub mNetworkTerminal_ConnectionStateChanged(sender As Object, Connected As Boolean)
        If Connected Then
            PreviousCloseAllWindowsOnAcquire = UserConfiguration.singleton.CloseAllWindowsOnAcquire
            UserConfiguration.singleton.CloseAllWindowsOnAcquire = False
        Else
            UserConfiguration.singleton.CloseAllWindowsOnAcquire = PreviousCloseAllWindowsOnAcquire
            ClientAuthenticated = False
        End If
        ' The machine status window may not exist yet. While connected, it reports the
        ' host-not-ready alarm and its PLC reset button is disabled.
        If mfrmIsmMachineStatus IsNot Nothing Then
            mfrmIsmMachineStatus.ReportHostEquipmentNotReadyAlarm = Connected
            mfrmIsmMachineStatus.ResetPlcButtonEnabled = Not Connected
        End If
        ' While a client is connected, the inspection status label is shown. The File menu, the
        ' Tools menu, the ISM settings item and the whole camera form are disabled, and all of
        ' them are re-enabled on disconnect.
        lblInspectionStatus.Visible = Connected
        FileToolStripMenuItem.Enabled = Not Connected
        ToolsToolStripMenuItem.Enabled = Not Connected
        If tsmiIsmSettings IsNot Nothing Then tsmiIsmSettings.Enabled = Not Connected

        myCameraForm.Enabled = Not Connected
    End Sub

#End Region

#Region "Control Event Handlers"

#End Region

#End Region

End Class
