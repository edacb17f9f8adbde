' Stand-in for the maker's VelmeRel.Timing timers (not served by any registry).
Imports System.Threading

Namespace VelmeRel.Timing

    ''' <summary>Blocks the caller for a time, optionally keeping the window messages flowing.</summary>
    Public Class StopwatchTimer
        Private ReadOnly mStopwatch As New Stopwatch

        Public Sub Wait(Milliseconds As Integer)
            Wait(Milliseconds, False)
        End Sub

        Public Sub Wait(Milliseconds As Integer, DoEvents As Boolean)
            If Not DoEvents Then
                Thread.Sleep(Math.Max(0, Milliseconds))
                Return
            End If
            mStopwatch.Restart()
            While mStopwatch.ElapsedMilliseconds < Milliseconds
                Application.DoEvents()
                Thread.Sleep(1)
            End While
        End Sub
    End Class

    ''' <summary>Raises Tick on a pool thread every Interval milliseconds while Enabled.</summary>
    Public Class HiResTimer
        Public Event Tick()

        Private ReadOnly mLock As New Object
        Private mTimer As Timer
        Private mInterval As Integer

        Public Sub New(IntervalInMilliseconds As Integer)
            mInterval = IntervalInMilliseconds
        End Sub

        Public Property Interval As Integer
            Get
                Return mInterval
            End Get
            Set(value As Integer)
                mInterval = value
                SyncLock mLock
                    If mTimer IsNot Nothing Then mTimer.Change(mInterval, mInterval)
                End SyncLock
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return mTimer IsNot Nothing
            End Get
            Set(value As Boolean)
                SyncLock mLock
                    If value AndAlso mTimer Is Nothing Then
                        mTimer = New Timer(AddressOf OnTimer, Nothing, mInterval, mInterval)
                    ElseIf Not value AndAlso mTimer IsNot Nothing Then
                        mTimer.Dispose()
                        mTimer = Nothing
                    End If
                End SyncLock
            End Set
        End Property

        Private Sub OnTimer(State As Object)
            If mTimer Is Nothing Then Return
            Try
                RaiseEvent Tick()
            Catch ex As Exception
                Trace.WriteLine("HiResTimer: tick handler failed: " & ex.Message)
            End Try
        End Sub
    End Class

End Namespace
