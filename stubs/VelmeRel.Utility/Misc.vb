' Stand-in for the maker's VelmeRel.Utility Misc helpers (not served by any registry).
Namespace VelmeRel.Utility

    Partial Public Class Misc

        ''' <summary>
        ''' Calls every handler of an event's delegate on a pool thread, so the raiser does not wait for
        ''' them. Handler is Nothing when nothing handles the event. A handler's exception is logged.
        ''' </summary>
        Public Shared Sub AsynchronousEventRaiser(Handler As [Delegate], Args As Object())
            If Handler Is Nothing Then Return
            For Each target As [Delegate] In Handler.GetInvocationList()
                Threading.ThreadPool.QueueUserWorkItem(
                    Sub(state As Object)
                        Try
                            target.DynamicInvoke(Args)
                        Catch ex As Reflection.TargetInvocationException
                            LogFile.error("Misc", "Event handler " & target.Method.Name & " failed: " & ex.InnerException.Message)
                        End Try
                    End Sub)
            Next
        End Sub

    End Class

End Namespace
