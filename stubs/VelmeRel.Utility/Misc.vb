' Stand-in for the maker's VelmeRel.Utility Misc helpers (not served by any registry).
Imports System.Reflection

Namespace VelmeRel.Utility

    Public Module Misc

        ''' <summary>The units a user picks for heights and positions (frmOptions lists mm and um by index);
        ''' named as the recipe editor's handler parses them: a unit's plural name in lower case.</summary>
        Public Enum ApplicationZunits
            mm = 0
            um = 1
            mils
            microns
            nanometers
            millimeters
        End Enum

        ''' <summary>
        ''' Calls every handler of an event's delegate on a pool thread, so the raiser does not wait for
        ''' them. Handler is Nothing when nothing handles the event. A handler's exception is traced.
        ''' </summary>
        Public Sub AsynchronousEventRaiser(Handler As [Delegate], Args As Object())
            If Handler Is Nothing Then Return
            For Each target As [Delegate] In Handler.GetInvocationList()
                Threading.ThreadPool.QueueUserWorkItem(
                    Sub(state As Object)
                        Try
                            target.DynamicInvoke(Args)
                        Catch ex As TargetInvocationException
                            Trace.WriteLine("Misc: event handler " & target.Method.Name & " failed: " & ex.InnerException.Message)
                        End Try
                    End Sub)
            Next
        End Sub

        ''' <summary>A ComboBox DropDown handler: widens the list to its widest item.</summary>
        Public Sub AdjustComboboxDropDownWidth(sender As Object, e As EventArgs)
            Dim combo As ComboBox = TryCast(sender, ComboBox)
            If combo Is Nothing Then Return
            Dim width As Integer = combo.Width
            Using g As Graphics = combo.CreateGraphics()
                For Each item As Object In combo.Items
                    Dim w As Integer = CInt(Math.Ceiling(g.MeasureString(combo.GetItemText(item), combo.Font).Width)) + Windows.Forms.SystemInformation.VerticalScrollBarWidth
                    If w > width Then width = w
                Next
            End Using
            combo.DropDownWidth = width
        End Sub

        Public Function Distance(A As PointF, B As PointF) As Single
            Return CSng(Math.Sqrt((A.X - B.X) ^ 2 + (A.Y - B.Y) ^ 2))
        End Function

        ''' <summary>The control named Name among Parent's children at any depth, or Nothing.</summary>
        Public Function GetControlByName(Parent As Control, Name As String) As Control
            Dim found As Control() = Parent.Controls.Find(Name, True)
            Return If(found.Length = 0, Nothing, found(0))
        End Function

        ''' <summary>Distinct colours for the curves of a graph, cycled by index.</summary>
        Public Function StandardLineColors(Index As Integer) As Color
            Dim colors As Color() = {Color.Red, Color.Blue, Color.Green, Color.DarkOrange, Color.Purple, Color.Brown, Color.Magenta, Color.Teal, Color.Olive, Color.Navy, Color.Maroon, Color.DarkCyan}
            Return colors(((Index Mod colors.Length) + colors.Length) Mod colors.Length)
        End Function

        ''' <summary>Writes the embedded resource ResourceName of Assembly to Filename.</summary>
        Public Sub SaveEmbeddedResourceToFile(Assembly As Assembly, ResourceName As String, Filename As String)
            Using source As IO.Stream = Assembly.GetManifestResourceStream(ResourceName)
                If source Is Nothing Then Throw New IO.FileNotFoundException("The resource " & ResourceName & " is not embedded in " & Assembly.GetName().Name & ".")
                Using target As IO.FileStream = IO.File.Create(Filename)
                    source.CopyTo(target)
                End Using
            End Using
        End Sub

        ''' <summary>Opens Folder in the file browser of the system (Explorer on Windows), selecting File when given.</summary>
        Public Sub LaunchExplorer(Folder As String, WindowState As FormWindowState, File As String)
            Dim info As ProcessStartInfo
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                info = New ProcessStartInfo("explorer.exe", If(String.IsNullOrEmpty(File), """" & Folder & """", "/select,""" & IO.Path.Combine(Folder, File) & """"))
                info.WindowStyle = If(WindowState = FormWindowState.Maximized, ProcessWindowStyle.Maximized, If(WindowState = FormWindowState.Minimized, ProcessWindowStyle.Minimized, ProcessWindowStyle.Normal))
            Else
                info = New ProcessStartInfo("xdg-open", """" & Folder & """") With {.UseShellExecute = False}
            End If
            Process.Start(info)
        End Sub

        ''' <summary>Asks for a file to save; returns its full name, or an empty string when cancelled.</summary>
        Public Function LaunchSaveAsDialog(Title As String, FileTypes As List(Of FileType), InitialDirectory As String, Filename As String) As String
            Using dialog As New SaveFileDialog
                dialog.Title = Title
                dialog.Filter = FileType.AssembleFileDialogFilter(FileTypes)
                If Not String.IsNullOrEmpty(InitialDirectory) Then dialog.InitialDirectory = InitialDirectory
                dialog.FileName = Filename
                If dialog.ShowDialog() <> DialogResult.OK Then Return String.Empty
                Return dialog.FileName
            End Using
        End Function

    End Module

End Namespace
