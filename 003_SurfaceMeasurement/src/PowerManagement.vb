' Checks, and on request enforces, a fixed set of power settings on the local machine, and gathers
' the results as text in a PowerSettingsInfo. PowerSettings first uses WMI to map USB hubs and
' controllers to their names. It then matches each MSPower_DeviceEnable instance against those
' device IDs, to report or clear per-device power management. Next it reads the active power
' scheme through the Win32 power API, records its friendly name and GUID, and compares seven AC
' settings against fixed targets. Problems and failed writes go into Warnings, while correct or
' changed settings go into Feedback, so a caller reads both lists after the call.
Imports System.Management
Imports VelmeRel

''' <summary>
''' Has only shared members and a nested result type, so it is used without making an instance.
''' </summary>
Public Class PowerManagement

    ''' <summary>
    ''' Result of one PowerSettings call. Both lists are created together with the object, so they
    ''' are never Nothing and start out empty.
    ''' </summary>
    Public Class PowerSettingsInfo
        Private mWarnings As New List(Of String)
        Private mFeedback As New List(Of String)
        Private mActivePowerPlan As String

#Region "Property Accessors"
        ''' <summary>
        ''' PowerSettings fills this as the plan's friendly name followed by its GUID in
        ''' parentheses.
        ''' </summary>
        Property ActivePowerPlan As String
            Get
                Return mActivePowerPlan
            End Get
            Set(value As String)
                mActivePowerPlan = value
            End Set
        End Property

        ''' <summary>
        ''' Only the reference is read-only: the list returned is the live one, and everything
        ''' PowerSettings adds goes through it.
        ''' </summary>
        ReadOnly Property Warnings As List(Of String)
            Get
                Return mWarnings
            End Get
        End Property

        ReadOnly Property Feedback As List(Of String)
            Get
                Return mFeedback
            End Get
        End Property
#End Region
    End Class

    ''' <summary>
    ''' Query (0) only inspects, and Configure (1) also writes; PowerSettings compares against these
    ''' two values alone.
    ''' </summary>
    Enum ActionValue
        Query = 0
        Configure = 1
    End Enum

    ''' <summary>
    ''' Query only reports. Configure writes the target value wherever a setting differs, then reads
    ''' it back, and finally sets the active scheme again so the written values take effect.
    ''' Configure without administrator rights throws before any WMI or power query runs.
    ''' Only AC values of the active scheme are read or written; DC values are left as they are.
    ''' </summary>
    Public Shared Function PowerSettings(Action As ActionValue) As PowerSettingsInfo
        ' Query runs for any user; only Configure is gated on administrator rights.
        If Action = PowerManagement.ActionValue.Configure Then
            If VelmeRel.Utility.AdministratorCheck.IsRunningAsAdmin() = False Then
                Throw New System.Exception("EquipmentPcPowerSettings cannot be configured without Admin rights.")
            End If
        End If

        Dim returnValue As New PowerSettingsInfo

        ' Maps PNPDeviceID to display name for each USB hub whose name lacks "Composite Device"
        ' and for each USB controller. It supplies the names in messages and, for hubs, also
        ' decides which hubs count at all. Dictionary.Add throws ArgumentException if an ID is
        ' added twice, so the two queries must return distinct IDs.
        Dim devices As New Dictionary(Of String, String)
        ' Kept open past this loop because the same hub query runs again inside the power loop
        ' further down.
        Dim seacher As New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_USBHub")
        For Each device As ManagementObject In seacher.Get()
            If device("Name").ToString().Contains("Composite Device") = False Then
                devices.Add(device("PNPDeviceID").ToString(), device("Name").ToString())
            End If
        Next

        Dim seacher2 As New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_USBController")
        For Each device As ManagementObject In seacher2.Get()
            ' Controllers are added without a name filter, so every controller returned here has
            ' an entry in devices.
            devices.Add(device("PNPDeviceID").ToString(), device("Name").ToString())
        Next


        ' Each MSPower_DeviceEnable instance has an InstanceName and an Enable flag. A device
        ' counts as matched when InstanceName contains its PNPDeviceID.
        Dim searcher1 As New ManagementObjectSearcher("root\WMI", "SELECT * FROM MSPower_DeviceEnable")
        For Each mo1 As ManagementObject In searcher1.Get
            ' Upper-cased once per power instance and reused by both inner loops.
            Dim instance1 = mo1.Item("InstanceName").ToString().ToUpper()

            ' Each Get call runs the hub query again and returns a fresh result set. ContainsKey
            ' then drops the hubs left out of devices, such as composite devices.
            For Each device As ManagementObject In seacher.Get()
                Dim PnpDeviceID As String = device("PNPDeviceID").ToString()
                If instance1.Contains(PnpDeviceID) AndAlso devices.ContainsKey(PnpDeviceID) Then
                    ' True is the state the messages call power management enabled; False is the
                    ' wanted state.
                    If CBool(mo1.GetPropertyValue("Enable")) = True Then
                        Select Case Action
                            Case PowerManagement.ActionValue.Query : returnValue.Warnings.Add("Power Management incorrectly enabled on '" + devices(PnpDeviceID) + "' (" + PnpDeviceID + ")")
                            Case PowerManagement.ActionValue.Configure
                                ' Put writes the changed instance back. The 50 ms pause and Get
                                ' then reload it, so the check below reads the stored flag and not
                                ' the local copy that was just set.
                                mo1.SetPropertyValue("Enable", "False")
                                mo1.Put()
                                System.Threading.Thread.Sleep(50)
                                mo1.Get()
                                If CBool(mo1.GetPropertyValue("Enable")) = True Then
                                    returnValue.Warnings.Add("Unable to disable Power Management on '" + devices(PnpDeviceID) + "' (" + PnpDeviceID + ")")
                                Else
                                    returnValue.Feedback.Add("Disabled Power Management on '" + devices(PnpDeviceID) + "' (" + PnpDeviceID + ")")
                                End If
                        End Select
                    Else
                        ' Devices that are already disabled give feedback only in Query. Configure
                        ' adds nothing for them, so its Feedback lists only actual changes.
                        If Action = PowerManagement.ActionValue.Query Then
                            returnValue.Feedback.Add("Power Management disabled on '" + devices(PnpDeviceID) + "' (" + PnpDeviceID + ")")
                        End If
                    End If
                End If
            Next

            ' Controllers get the same check without ContainsKey, since all of them were added to
            ' devices above. If one power instance matches both a hub and a controller and the
            ' first write succeeded, the second match reads Enable False and adds nothing in
            ' Configure.
            For Each device As ManagementObject In seacher2.Get()
                Dim PnpDeviceID As String = device("PNPDeviceID").ToString()
                If instance1.Contains(PnpDeviceID) Then
                    If CBool(mo1.GetPropertyValue("Enable")) = True Then
                        Select Case Action
                            Case PowerManagement.ActionValue.Query : returnValue.Warnings.Add("Power Management incorrectly enabled on '" + devices(PnpDeviceID) + "' (" + PnpDeviceID + ")")
                            Case PowerManagement.ActionValue.Configure
                                mo1.SetPropertyValue("Enable", "False")
                                mo1.Put()
                                System.Threading.Thread.Sleep(50)
                                mo1.Get()
                                If CBool(mo1.GetPropertyValue("Enable")) = True Then
                                    returnValue.Warnings.Add("Unable to disable Power Management on '" + devices(PnpDeviceID) + "' (" + PnpDeviceID + ")")
                                Else
                                    returnValue.Feedback.Add("Disabled Power Management on '" + devices(PnpDeviceID) + "' (" + PnpDeviceID + ")")
                                End If
                        End Select
                    Else
                        If Action = PowerManagement.ActionValue.Query Then
                            returnValue.Feedback.Add("Power Management disabled on '" + devices(PnpDeviceID) + "' (" + PnpDeviceID + ")")
                        End If
                    End If
                End If
            Next
        Next
        ' Disposed only after the outer loop ends, because the hub and controller searchers are
        ' queried again on each pass.
        searcher1.Dispose()
        seacher2.Dispose()
        seacher.Dispose()

        Dim activeScheme As IntPtr = IntPtr.Zero
        ' PowerGetActiveScheme allocates the GUID in native memory and returns a pointer to it in
        ' activeScheme.
        Utility.Win32API.PowerGetActiveScheme(IntPtr.Zero, activeScheme)

        ' The GUID is copied into a managed value before the native block is freed, and only this
        ' copy is used afterwards.
        Dim activeSchemeGuid As Guid = Runtime.InteropServices.Marshal.PtrToStructure(Of Guid)(activeScheme)
        Runtime.InteropServices.Marshal.FreeHGlobal(activeScheme)


        ' 1024 bytes hold up to 511 UTF-16 characters plus the terminator. The size is passed
        ' along so the native call knows the limit.
        Dim ibuffSize As UInt32 = 1024
        Dim buffhandle As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(CInt(ibuffSize))
        Dim sPlanName As String
        ' Finally frees the buffer even if the read or the conversion throws. In that case the
        ' exception propagates and sPlanName is never used.
        Try
            Utility.Win32API.PowerReadFriendlyName(IntPtr.Zero, activeSchemeGuid, IntPtr.Zero, IntPtr.Zero, buffhandle, ibuffSize)
            ' Reads UTF-16 characters up to the first null written into the buffer.
            sPlanName = Runtime.InteropServices.Marshal.PtrToStringUni(buffhandle)
        Finally
            Runtime.InteropServices.Marshal.FreeHGlobal(buffhandle)
        End Try

        ' For a plan named Balanced the result is "Balanced (" followed by the GUID in its
        ' hyphenated 36-character form and ")".
        returnValue.ActivePowerPlan = sPlanName + " (" + activeSchemeGuid.ToString() + ")"

        ' type, value and valuesize are shared by every read below, and each read overwrites
        ' value. valuesize 4 matches the 4-byte Integer receiving the setting.
        Dim type As Integer = 0
        Dim value As Integer = 0
        Dim valuesize As UInt32 = 4

        ' All seven settings follow the same pattern: read the AC value, compare it to a target,
        ' and in Configure write only on a mismatch. The target is 0 for the disk, sleep and
        ' hibernate timeouts, for selective suspend and for link state, and 100 for both processor
        ' states.
        Utility.Win32API.PowerReadACValue(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_DISK_SUBGROUP, Utility.Win32API.GUID_DISK_IDLE, type, value, valuesize)

        ' Any nonzero timeout counts as wrong, whatever its length.
        If value = 0 Then
            If Action = PowerManagement.ActionValue.Query Then returnValue.Feedback.Add("'Turn off hard disk after' set to Never.")
        Else
            Select Case Action
                ' The value is treated as seconds. '/' is floating-point division, so 1200 prints
                ' as 20 and 90 prints as 1.5.
                Case PowerManagement.ActionValue.Query : returnValue.Warnings.Add("'Turn off hard disk after' incorrectly set to " + CStr(value / 60) + " minutes (should be 'Never').")
                Case PowerManagement.ActionValue.Configure
                    ' After the write, a 50 ms pause and a fresh read follow, and only that
                    ' re-read decides between feedback and warning.
                    Utility.Win32API.PowerWriteACValueIndex(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_DISK_SUBGROUP, Utility.Win32API.GUID_DISK_IDLE, 0)
                    System.Threading.Thread.Sleep(50)
                    Utility.Win32API.PowerReadACValue(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_DISK_SUBGROUP, Utility.Win32API.GUID_DISK_IDLE, type, value, valuesize)
                    If value = 0 Then returnValue.Feedback.Add("'Turn off hard disk after' set to Never.") Else returnValue.Warnings.Add("Unable to set 'Turn off hard disk after' to Never.")
            End Select
        End If

        ' Same unit as the disk timeout: seconds, shown in minutes by dividing by 60.
        Utility.Win32API.PowerReadACValue(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_SLEEP_SUBGROUP, Utility.Win32API.GUID_SLEEP_AFTER, type, value, valuesize)

        If value = 0 Then
            If Action = PowerManagement.ActionValue.Query Then returnValue.Feedback.Add("'Sleep' set to Never.")
        Else
            Select Case Action
                Case PowerManagement.ActionValue.Query : returnValue.Warnings.Add("Sleep incorrectly set to turn off after " + CStr(value / 60) + " minutes (should be Never).")
                Case PowerManagement.ActionValue.Configure
                    Utility.Win32API.PowerWriteACValueIndex(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_SLEEP_SUBGROUP, Utility.Win32API.GUID_SLEEP_AFTER, 0)
                    System.Threading.Thread.Sleep(50)
                    Utility.Win32API.PowerReadACValue(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_SLEEP_SUBGROUP, Utility.Win32API.GUID_SLEEP_AFTER, type, value, valuesize)
                    If value = 0 Then returnValue.Feedback.Add("'Sleep' set to Never.") Else returnValue.Warnings.Add("Unable to set 'Sleep' to Never.")
            End Select
        End If

        ' Hibernate uses the sleep subgroup GUID with its own setting GUID; its messages use the
        ' same seconds-to-minutes division.
        Utility.Win32API.PowerReadACValue(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_SLEEP_SUBGROUP, Utility.Win32API.GUID_HIBERNATE_AFTER, type, value, valuesize)

        If value = 0 Then
            If Action = PowerManagement.ActionValue.Query Then returnValue.Feedback.Add("'Hibernate' is set to Never.")
        Else
            Select Case Action
                Case PowerManagement.ActionValue.Query : returnValue.Warnings.Add("'Hibernate' incorrectly set to turn off after " + CStr(value / 60) + " minutes (should be Never).")
                Case PowerManagement.ActionValue.Configure
                    Utility.Win32API.PowerWriteACValueIndex(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_SLEEP_SUBGROUP, Utility.Win32API.GUID_HIBERNATE_AFTER, 0)
                    System.Threading.Thread.Sleep(50)
                    Utility.Win32API.PowerReadACValue(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_SLEEP_SUBGROUP, Utility.Win32API.GUID_HIBERNATE_AFTER, type, value, valuesize)
                    If value = 0 Then returnValue.Feedback.Add("'Hibernate' set to Never.") Else returnValue.Warnings.Add("Unable to set 'Hibernate' to Never.")
            End Select
        End If

        ' 0 means disabled; any other value is reported as enabled.
        Utility.Win32API.PowerReadACValue(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_USB_SETTINGS_SUBGROUP, Utility.Win32API.GUID_USB_SELECTIVE_SUSPEND, type, value, valuesize)

        If value = 0 Then
            If Action = PowerManagement.ActionValue.Query Then returnValue.Feedback.Add("'Usb Selective Suspend' is Disabled.")
        Else
            Select Case Action
                Case PowerManagement.ActionValue.Query : returnValue.Warnings.Add("'Usb Selective Suspend' is incorrectly Enabled (should be Disabled).")
                Case PowerManagement.ActionValue.Configure
                    Utility.Win32API.PowerWriteACValueIndex(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_USB_SETTINGS_SUBGROUP, Utility.Win32API.GUID_USB_SELECTIVE_SUSPEND, 0)
                    System.Threading.Thread.Sleep(50)
                    Utility.Win32API.PowerReadACValue(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_USB_SETTINGS_SUBGROUP, Utility.Win32API.GUID_USB_SELECTIVE_SUSPEND, type, value, valuesize)
                    If value = 0 Then returnValue.Feedback.Add("'Usb Selective Suspend' is Disabled.") Else returnValue.Warnings.Add("Unable to set 'Usb Selective Suspend' to Disabled.")
            End Select
        End If

        ' 0 means Off, and any other value, whatever level it selects, is reported as On.
        Utility.Win32API.PowerReadACValue(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_PCIEXPRESS_SETTINGS_SUBGROUP, Utility.Win32API.GUID_PCIEXPRESS_LINK_STATE_POWER_MANAGEMENT, type, value, valuesize)

        If value = 0 Then
            If Action = PowerManagement.ActionValue.Query Then returnValue.Feedback.Add("'Link State Power Management' is Off.")
        Else
            Select Case Action
                Case PowerManagement.ActionValue.Query : returnValue.Warnings.Add("'Link State Power Management' is incorrectly On (should be Off).")
                Case PowerManagement.ActionValue.Configure
                    Utility.Win32API.PowerWriteACValueIndex(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_PCIEXPRESS_SETTINGS_SUBGROUP, Utility.Win32API.GUID_PCIEXPRESS_LINK_STATE_POWER_MANAGEMENT, 0)
                    System.Threading.Thread.Sleep(50)
                    Utility.Win32API.PowerReadACValue(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_PCIEXPRESS_SETTINGS_SUBGROUP, Utility.Win32API.GUID_PCIEXPRESS_LINK_STATE_POWER_MANAGEMENT, type, value, valuesize)
                    If value = 0 Then returnValue.Feedback.Add("'Link State Power Management' is Off.") Else returnValue.Warnings.Add("Unable to set 'Link State Power Management' to Off.")
            End Select
        End If

        ' The processor states are percentages and are printed without division, so a stored 5
        ' appears as "5%".
        Utility.Win32API.PowerReadACValue(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_PROCESSOR_SETTINGS_SUBGROUP, Utility.Win32API.GUID_MINIMUM_PROCESSOR_STATE, type, value, valuesize)

        ' Only exactly 100 counts as correct; 99 or a value read as 0 both produce a warning or a
        ' write.
        If value = 100 Then
            If Action = PowerManagement.ActionValue.Query Then returnValue.Feedback.Add("'Minimum Processor State' set to 100%.")
        Else
            Select Case Action
                Case PowerManagement.ActionValue.Query : returnValue.Warnings.Add("'Minimum Processor State' is incorrectly set to " + CStr(value) + "% (should be 100%).")
                Case PowerManagement.ActionValue.Configure
                    ' Writes 100 on any mismatch, whether the stored value was lower or otherwise
                    ' different.
                    Utility.Win32API.PowerWriteACValueIndex(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_PROCESSOR_SETTINGS_SUBGROUP, Utility.Win32API.GUID_MINIMUM_PROCESSOR_STATE, 100)
                    System.Threading.Thread.Sleep(50)
                    Utility.Win32API.PowerReadACValue(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_PROCESSOR_SETTINGS_SUBGROUP, Utility.Win32API.GUID_MINIMUM_PROCESSOR_STATE, type, value, valuesize)
                    If value = 100 Then returnValue.Feedback.Add("'Minimum Processor State' set to 100%.") Else returnValue.Warnings.Add("Unable to set 'Minimum Processor State' to 100%.")
            End Select
        End If

        ' Same check as the minimum state, against the same target of 100.
        Utility.Win32API.PowerReadACValue(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_PROCESSOR_SETTINGS_SUBGROUP, Utility.Win32API.GUID_MAXIMUM_PROCESSOR_STATE, type, value, valuesize)

        If value = 100 Then
            If Action = PowerManagement.ActionValue.Query Then returnValue.Feedback.Add("'Maximum Processor State' set to 100%.")
        Else
            Select Case Action
                Case PowerManagement.ActionValue.Query : returnValue.Warnings.Add("'Maximum Processor State' is incorrectly set to " + CStr(value) + "% (should be 100%).")
                Case PowerManagement.ActionValue.Configure
                    Utility.Win32API.PowerWriteACValueIndex(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_PROCESSOR_SETTINGS_SUBGROUP, Utility.Win32API.GUID_MAXIMUM_PROCESSOR_STATE, 100)
                    System.Threading.Thread.Sleep(50)
                    Utility.Win32API.PowerReadACValue(IntPtr.Zero, activeSchemeGuid, Utility.Win32API.GUID_PROCESSOR_SETTINGS_SUBGROUP, Utility.Win32API.GUID_MAXIMUM_PROCESSOR_STATE, type, value, valuesize)
                    If value = 100 Then returnValue.Feedback.Add("'Maximum Processor State' set to 100%.") Else returnValue.Warnings.Add("Unable to set 'Maximum Processor State' to 100%.")
            End Select
        End If

        ' Runs once after all the writes, and on every Configure call, even when no setting needed
        ' changing.
        If Action = PowerManagement.ActionValue.Configure Then PowerSetActiveScheme(IntPtr.Zero, activeSchemeGuid)

        Return returnValue
    End Function

    ''' <summary>
    ''' ByRef passes the GUID as a pointer, which is what the native function takes. The UInteger
    ''' result is the Win32 status code.
    ''' </summary>
    <Runtime.InteropServices.DllImport("powrprof.dll")>
    Private Shared Function PowerSetActiveScheme(UserRootPowerKey As IntPtr, ByRef SchemeGuid As Guid) As UInteger
    End Function
End Class
