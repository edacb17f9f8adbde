' Declares, inside the form class frmMain, named delegate signatures for idle-time, activity, key,
' position, engine-event and PLC callbacks, plus two Integer-backed enums. No methods or state
' live here; the types only give the rest of the partial class fixed signatures and numeric codes.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Windows.Forms
Imports VelmeRel.Utility.Misc
Imports VelmeRel.Utility
Imports VelmeRel.Engine
Imports VelmeRel.Recipe
Imports VelmeRel.Timing
Imports VelmeRel.MotionSystems
Imports VelmeRel.MotionSystems.Animatics
Imports VelmeRel.MotionSystems.Misumi
Imports VelmeRel.MotionSystems.Mimelia
Imports VelmeRel.HeaterController
Imports VelmeRel.Utility.Controls.Dialogs
Imports VelmeRel.Utility.Win32
Imports VelmeRel.Utility.FileIO
Imports VelmeRel.LensController
Imports VelmeRel.Modbus
Imports VelmeRel.PortIO
Imports VelmeRel.MotionSystems.Interfaces.ExternalLift
Imports VelmeRel.PartTracking
Imports VelmeRel.Graphing
Imports VelmeRel.ThermalProfile
Imports VelmeRel.ThermalProfile.VB
Imports Atalasoft.Annotate.UI
Imports System.Security.Cryptography
Imports System.Xml.XPath
Imports VelmeRel.Utility.SystemInformation
Imports VelmeRel.dotAnnotateExtensions
Imports VelmeRel.TemperatureControllers
Imports Atalasoft.Annotate

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Data Members "

    Public Delegate Sub IdleTimeDelegate(sender As Object, e As VelmeRel.Utility.ApplicationIdle.IdleTimeEventArgs)
    Public Delegate Sub PositionDelegate(Position As VelmeRel.Utility.Single_w_length)
    Public Delegate Sub NoArgumentsDelegate()
    Public Delegate Sub SenderDelegate(sender As Object)
    Public Delegate Sub SenderEventArgsDelegate(sender As Object, e As System.EventArgs)
    Public Delegate Sub ActivityDelegate(sender As Object, e As VelmeRel.Utility.ApplicationIdle.ActivityEventArgs)
    Public Delegate Sub KeyDelegate(sender As Object, e As System.Windows.Forms.KeyEventArgs)
    Public Delegate Sub EngineEventDelegate(Param As VelmeRel.Engine.IEvent)

    ''' <summary>
    ''' Each member has an explicit value from 0 to 6, so casting to Integer gives a fixed index;
    ''' for example CInt(EquipmentLensController.DfpProjector) is 2. Renumbering a member would
    ''' change which device any stored or passed index selects.
    ''' </summary>
    Public Enum EquipmentLensController As Integer
        ShadowMoireCamera = 0
        DfpCamera = 1
        DfpProjector = 2
        LeftDicCamera = 3
        RightDicCamera = 4
        FrontDicCamera = 5
        BackDicCamera = 6
    End Enum

    ''' <summary>
    ''' The two PLC delegates differ only in whether a list of Integer message codes comes with the
    ''' sender.
    ''' </summary>
    Public Delegate Sub IsmPlc_EventDelegate1(sender As Object, Messages As System.Collections.Generic.List(Of Integer))
    Public Delegate Sub IsmPlc_EventDelegate2(sender As Object)

    ''' <summary>
    ''' Private, so these codes are visible only inside frmMain; Save, Close and Quit map to 0, 1
    ''' and 2.
    ''' </summary>
    Private Enum mdiActionValue As Integer
        Save = 0
        Close = 1
        Quit = 2
    End Enum

#End Region

End Class
