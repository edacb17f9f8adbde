' Stand-in for the maker's VelmeRel.Algorithms LogFile (not served by any registry): appends time-stamped
' info and error lines to the file given to init; before init, lines go to the trace listeners.
Namespace VelmeRel.Algorithms

    Public NotInheritable Class LogFile
        Private Shared mPath As String
        Private Shared ReadOnly mLock As New Object

        Private Sub New()
        End Sub

        Public Shared Sub init(Path As String)
            SyncLock mLock
                mPath = Path
            End SyncLock
        End Sub

        Public Shared Sub info(Source As String, Message As String)
            write("INFO", Source, Message)
        End Sub

        Public Shared Sub [error](Source As String, Message As String)
            write("ERROR", Source, Message)
        End Sub

        Private Shared Sub write(Level As String, Source As String, Message As String)
            Dim line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff}{1}{2}{1}{3}{1}{4}", DateTime.Now, vbTab, Level, Source, Message)
            SyncLock mLock
                If mPath Is Nothing Then
                    Trace.WriteLine(line)
                Else
                    IO.File.AppendAllText(mPath, line & Environment.NewLine)
                End If
            End SyncLock
        End Sub
    End Class

End Namespace
