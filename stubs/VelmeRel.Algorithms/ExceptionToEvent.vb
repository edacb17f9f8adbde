' Stand-in for the maker's VelmeRel.Algorithms ExceptionToEvent (not served by any registry).
Namespace VelmeRel.Algorithms

    ''' <summary>
    ''' Runs a method, typically as a thread's start, and turns an exception that escapes it into the
    ''' ExceptionRaised event instead of an unhandled exception on that thread.
    ''' </summary>
    Public Class ExceptionToEvent
        Public Delegate Sub mDelegate()
        Public Event ExceptionRaised(e As Exception)

        Private ReadOnly mMethod As mDelegate

        Public Sub New(Method As mDelegate)
            mMethod = Method
        End Sub

        Public Sub Execute()
            Try
                mMethod()
            Catch ex As Exception
                RaiseEvent ExceptionRaised(ex)
            End Try
        End Sub
    End Class

End Namespace
