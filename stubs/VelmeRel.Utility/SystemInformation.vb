' Stand-in for the maker's VelmeRel.Utility system helpers (not served by any registry): what this
' machine is (read from the operating system, /proc and /sys on Linux, WMI on Windows; empty where
' nothing tells), whether the program runs as administrator, and the Windows API entry points
' that the program declares through it.
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Security.Principal

Namespace VelmeRel.Utility

    Public NotInheritable Class SystemInformation
        Private Sub New()
        End Sub

        ''' <summary>The operating system: name, version and word size.</summary>
        Public Class OSInfo
            Public ReadOnly Property Name As String
            Public ReadOnly Property Version As String
            Public ReadOnly Property Is64Bit As Boolean = Environment.Is64BitOperatingSystem

            Public Sub New()
                Version = Environment.OSVersion.VersionString
                Name = ReadKeyValue("/etc/os-release", "PRETTY_NAME")
                If Name = "" AndAlso IsWindows() Then Name = Wmi("Win32_OperatingSystem", "Caption")
                If Name = "" Then Name = Environment.OSVersion.Platform.ToString()
            End Sub

            Public Overrides Function ToString() As String
                Return Name & " (" & Version & ", " & If(Is64Bit, "64", "32") & "-bit)"
            End Function
        End Class

        ''' <summary>One display adapter.</summary>
        Public Class VideoInfo
            Public Sub New(Name As String, Driver As String)
                Me.Name = Name
                Me.Driver = Driver
            End Sub

            Public ReadOnly Property Name As String
            Public ReadOnly Property Driver As String

            Public Overrides Function ToString() As String
                Return If(String.IsNullOrEmpty(Driver), Name, Name & " (driver " & Driver & ")")
            End Function
        End Class

        Public Shared ReadOnly Property MotherboardManufacturer As String
            Get
                If IsWindows() Then Return Wmi("Win32_BaseBoard", "Manufacturer")
                Return ReadText("/sys/class/dmi/id/board_vendor")
            End Get
        End Property

        Public Shared ReadOnly Property MotherboardModel As String
            Get
                If IsWindows() Then Return Wmi("Win32_BaseBoard", "Product")
                Return ReadText("/sys/class/dmi/id/board_name")
            End Get
        End Property

        Public Shared ReadOnly Property Processor As String
            Get
                If IsWindows() Then Return Wmi("Win32_Processor", "Name")
                Return ReadKeyValue("/proc/cpuinfo", "model name", ":"c)
            End Get
        End Property

        ''' <summary>The display adapters (on Linux the PCI display devices of /sys); empty when none is known.</summary>
        Public Shared ReadOnly Property Video As List(Of VideoInfo)
            Get
                Dim result As New List(Of VideoInfo)
                If IsWindows() Then
                    Using searcher As New ManagementObjectSearcher("SELECT Name, DriverVersion FROM Win32_VideoController")
                        For Each o As ManagementObject In searcher.Get()
                            result.Add(New VideoInfo(CStr(o("Name")), CStr(o("DriverVersion"))))
                        Next
                    End Using
                ElseIf IO.Directory.Exists("/sys/bus/pci/devices") Then
                    For Each device As String In IO.Directory.GetDirectories("/sys/bus/pci/devices")
                        ' PCI class 0x03xxxx: display controllers.
                        If Not ReadText(IO.Path.Combine(device, "class")).StartsWith("0x03") Then Continue For
                        Dim driver As String = ""
                        Dim link As String = IO.Path.Combine(device, "driver")
                        If IO.Directory.Exists(link) Then driver = IO.Path.GetFileName(New IO.DirectoryInfo(link).FullName)
                        result.Add(New VideoInfo("PCI " & ReadText(IO.Path.Combine(device, "vendor")) & ":" & ReadText(IO.Path.Combine(device, "device")), driver))
                    Next
                End If
                Return result
            End Get
        End Property

        ''' <summary>The installed memory in whole GB (rounded), 0 when unknown.</summary>
        Public Shared ReadOnly Property TotalPhysicalMemory As Integer
            Get
                Dim bytes As Double
                If IsWindows() Then
                    Double.TryParse(Wmi("Win32_ComputerSystem", "TotalPhysicalMemory"), bytes)
                Else
                    Dim kb As String = ReadKeyValue("/proc/meminfo", "MemTotal", ":"c).Split(" "c)(0)
                    If Double.TryParse(kb, bytes) Then bytes *= 1024
                End If
                Return CInt(Math.Round(bytes / 1024 ^ 3))
            End Get
        End Property

        ' The screen metrics of System.Windows.Forms.SystemInformation, for files that import this
        ' namespace and name SystemInformation unqualified.
        Public Shared ReadOnly Property PrimaryMonitorSize As Size
            Get
                Return Windows.Forms.SystemInformation.PrimaryMonitorSize
            End Get
        End Property

        Public Shared ReadOnly Property VerticalScrollBarWidth As Integer
            Get
                Return Windows.Forms.SystemInformation.VerticalScrollBarWidth
            End Get
        End Property

        Public Shared ReadOnly Property HorizontalScrollBarHeight As Integer
            Get
                Return Windows.Forms.SystemInformation.HorizontalScrollBarHeight
            End Get
        End Property

        Public Shared ReadOnly Property Border3DSize As Size
            Get
                Return Windows.Forms.SystemInformation.Border3DSize
            End Get
        End Property

        Private Shared Function IsWindows() As Boolean
            Return Environment.OSVersion.Platform = PlatformID.Win32NT
        End Function

        Private Shared Function ReadText(Filename As String) As String
            Try
                If IO.File.Exists(Filename) Then Return IO.File.ReadAllText(Filename).Trim()
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            End Try
            Return ""
        End Function

        ''' <summary>The value of the first "Key=value" (or Key: value) line of a text file, unquoted; "" when absent.</summary>
        Private Shared Function ReadKeyValue(Filename As String, Key As String, Optional Separator As Char = "="c) As String
            For Each line As String In ReadText(Filename).Split(ControlChars.Lf)
                Dim i As Integer = line.IndexOf(Separator)
                If i > 0 AndAlso line.Substring(0, i).Trim() = Key Then Return line.Substring(i + 1).Trim().Trim(""""c)
            Next
            Return ""
        End Function

        Private Shared Function Wmi(ClassName As String, PropertyName As String) As String
            Using searcher As New ManagementObjectSearcher("SELECT " & PropertyName & " FROM " & ClassName)
                For Each o As ManagementObject In searcher.Get()
                    Return If(o(PropertyName), "").ToString().Trim()
                Next
            End Using
            Return ""
        End Function
    End Class

    Public NotInheritable Class AdministratorCheck
        Private Sub New()
        End Sub

        ''' <summary>True for a member of the Administrators group on Windows, or the root user elsewhere.</summary>
        Public Shared Function IsRunningAsAdmin() As Boolean
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
            End If
            Return Environment.UserName = "root"
        End Function
    End Class

    ''' <summary>Windows API entry points. Off Windows the power functions throw (no powrprof.dll).</summary>
    Public NotInheritable Class Win32API
        Private Sub New()
        End Sub

        Public Shared ReadOnly GUID_DISK_SUBGROUP As New Guid("0012ee47-9041-4b5d-9b77-535fba8b1442")
        Public Shared ReadOnly GUID_DISK_IDLE As New Guid("6738e2c4-e8a5-4a42-b16a-e040e769756e")
        Public Shared ReadOnly GUID_SLEEP_SUBGROUP As New Guid("238c9fa8-0aad-41ed-83f4-97be242c8f20")
        Public Shared ReadOnly GUID_SLEEP_AFTER As New Guid("29f6c1db-86da-48c5-9fdb-f2b67b1f44da")
        Public Shared ReadOnly GUID_HIBERNATE_AFTER As New Guid("9d7815a6-7ee4-497e-8888-515a05f02364")
        Public Shared ReadOnly GUID_USB_SETTINGS_SUBGROUP As New Guid("2a737441-1930-4402-8d77-b2bebba308a3")
        Public Shared ReadOnly GUID_USB_SELECTIVE_SUSPEND As New Guid("48e6b7a6-50f5-4782-a5d4-53bb8f07e226")
        Public Shared ReadOnly GUID_PCIEXPRESS_SETTINGS_SUBGROUP As New Guid("501a4d13-42af-4429-9fd1-a8218c268e20")
        Public Shared ReadOnly GUID_PCIEXPRESS_LINK_STATE_POWER_MANAGEMENT As New Guid("ee12f906-d277-404b-b6da-e5fa1a576df5")
        Public Shared ReadOnly GUID_PROCESSOR_SETTINGS_SUBGROUP As New Guid("54533251-82be-4824-96c1-47b60b740d00")
        Public Shared ReadOnly GUID_MINIMUM_PROCESSOR_STATE As New Guid("893dee8e-2bef-41e0-89c6-b55d0929964c")
        Public Shared ReadOnly GUID_MAXIMUM_PROCESSOR_STATE As New Guid("bc5038f7-23e0-4960-96da-33abaf5935ec")

        <DllImport("powrprof.dll")>
        Public Shared Function PowerGetActiveScheme(UserRootPowerKey As IntPtr, ByRef ActivePolicyGuid As IntPtr) As UInteger
        End Function

        <DllImport("powrprof.dll")>
        Public Shared Function PowerReadFriendlyName(RootPowerKey As IntPtr, ByRef SchemeGuid As Guid, SubGroupOfPowerSettingGuid As IntPtr, PowerSettingGuid As IntPtr, Buffer As IntPtr, ByRef BufferSize As UInteger) As UInteger
        End Function

        <DllImport("powrprof.dll")>
        Public Shared Function PowerReadACValue(RootPowerKey As IntPtr, ByRef SchemeGuid As Guid, ByRef SubGroupOfPowerSettingGuid As Guid, ByRef PowerSettingGuid As Guid, ByRef Type As Integer, ByRef Buffer As Integer, ByRef BufferSize As UInteger) As UInteger
        End Function

        <DllImport("powrprof.dll")>
        Public Shared Function PowerWriteACValueIndex(RootPowerKey As IntPtr, ByRef SchemeGuid As Guid, ByRef SubGroupOfPowerSettingGuid As Guid, ByRef PowerSettingGuid As Guid, AcValueIndex As Integer) As UInteger
        End Function

        <DllImport("user32.dll", EntryPoint:="SendMessage")>
        Private Shared Function NativeSendMessage(hWnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' Sends a window message. A window of this process gets it through its WndProc directly (this
        ''' works where there is no user32, as under Mono); other windows through user32.
        ''' </summary>
        Public Shared Function SendMessage(hWnd As Integer, Msg As Integer, wParam As Integer, lParam As Integer) As Integer
            Dim target As Control = Control.FromHandle(New IntPtr(hWnd))
            If target Is Nothing Then Return NativeSendMessage(New IntPtr(hWnd), Msg, New IntPtr(wParam), New IntPtr(lParam)).ToInt32()
            Dim m As Message = Message.Create(target.Handle, Msg, New IntPtr(wParam), New IntPtr(lParam))
            Dim wndProc = GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Dim args As Object() = {m}
            wndProc.Invoke(target, args)
            Return DirectCast(args(0), Message).Result.ToInt32()
        End Function
    End Class

End Namespace
