' Stand-in for the PLC at the far end of the maker's VelmeRel.Modbus serial link (not served by any
' registry): a plain in-process simulation of one PLC station's register block and its program.
' There is one SimulatedPlc per port name and station address, so the devices that open that port
' and a test or the program can preset and inspect the same registers.
Namespace VelmeRel.Modbus

    Public Class SimulatedPlc

        ' Register 0 holds a command code, registers 1 to 19 its arguments and then its results.
        Public Const CommandBlockSize As Integer = 20

        Private Shared ReadOnly mStations As New Dictionary(Of String, SimulatedPlc)(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly mRegisters(65535) As Short
        Private ReadOnly mCommands As New Dictionary(Of Short, Func(Of Short(), Short()))

        ' RUN mode: the program scans the command block. In PROG mode (False) commands stay pending.
        Public Property Running As Boolean = True

        Public Shared Function Station(portName As String, Optional address As Integer = 1) As SimulatedPlc
            SyncLock mStations
                Dim key As String = portName & "#" & address
                Dim plc As SimulatedPlc = Nothing
                If Not mStations.TryGetValue(key, plc) Then
                    plc = New SimulatedPlc()
                    mStations.Add(key, plc)
                End If
                Return plc
            End SyncLock
        End Function

        ' Loads one command of the PLC program: it gets the 19 argument registers and returns the
        ' values to put from register 1 onward.
        Public Sub DefineCommand(code As Short, program As Func(Of Short(), Short()))
            SyncLock mRegisters
                mCommands(code) = program
            End SyncLock
        End Sub

        Public Function Read(address As Short, count As Integer) As Short()
            SyncLock mRegisters
                Scan()
                Dim values(count - 1) As Short
                For index As Integer = 0 To count - 1
                    values(index) = mRegisters((address + index) And &HFFFF)
                Next
                Return values
            End SyncLock
        End Function

        Public Sub Write(address As Short, values As Short())
            SyncLock mRegisters
                For index As Integer = 0 To values.Length - 1
                    mRegisters((address + index) And &HFFFF) = values(index)
                Next
            End SyncLock
        End Sub

        ' One scan of the program, made before each read: a command code in register 0 runs on the
        ' argument registers, its results go to register 1 onward and register 0 returns to 0 (idle);
        ' a code the program does not know sets register 0 to -1 (error).
        Private Sub Scan()
            Dim code As Short = mRegisters(0)
            If Not Running OrElse code = 0 OrElse code = -1 Then Return
            Dim program As Func(Of Short(), Short()) = Nothing
            If Not mCommands.TryGetValue(code, program) Then
                mRegisters(0) = -1
                Return
            End If
            Dim arguments(CommandBlockSize - 2) As Short
            Array.Copy(mRegisters, 1, arguments, 0, arguments.Length)
            Dim results As Short() = program(arguments)
            Array.Copy(results, 0, mRegisters, 1, results.Length)
            mRegisters(0) = 0
        End Sub

    End Class

End Namespace
