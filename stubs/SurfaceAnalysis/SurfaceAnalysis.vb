' Stand-in for the maker's Surface Analysis program (SurfaceAnalysis.exe, not served by any
' registry), which Surface Measurement starts with "-t file" to open a measurement's temporary
' .akx_phase / .akx_disp file: it reads the file, deletes it when -t marks it temporary, and shows
' what it holds (the heights as a colour map with their range, the camera picture, the settings).
Imports System.Globalization
Imports System.IO
Imports VelmeRel.Algorithms
Imports VelmeRel.Utility

Namespace SurfaceAnalysis

    Public Module Program

        <STAThread>
        Public Sub Main(Args As String())
            ' Started through a path written with backslashes (MONO_IOMAP), Mono looks for the libraries
            ' beside the path's last slash: they are taken from this program's own folder.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve,
                Function(sender, e)
                    Dim dll As String = Path.Combine(Path.GetDirectoryName(GetType(Program).Assembly.Location.Replace("\"c, "/"c)), New Reflection.AssemblyName(e.Name).Name & ".dll")
                    Return If(File.Exists(dll), Reflection.Assembly.LoadFrom(dll), Nothing)
                End Function
            Open(Args)
        End Sub

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Private Sub Open(Args As String())
            Application.EnableVisualStyles()
            Dim temporary As Boolean = Args.Contains("-t")
            Dim filename As String = Args.LastOrDefault(Function(a) a <> "-t")
            If filename Is Nothing Then
                MessageBox.Show("Usage: SurfaceAnalysis [-t] file.akx_phase|file.akx_disp", "Surface Analysis")
                Return
            End If
            Dim data As akx_phase
            Try
                data = If(Path.GetExtension(filename).ToLowerInvariant() = ".akx_disp", New akx_disp(filename), New akx_phase(filename))
            Catch ex As Exception
                MessageBox.Show("'" & filename & "' cannot be opened: " & ex.Message, "Surface Analysis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            If temporary Then File.Delete(filename)
            Application.Run(New DataWindow(Path.GetFileName(filename), data))
        End Sub

    End Module

    ''' <summary>One opened file: its heights (colour map), its camera picture and a summary.</summary>
    Public Class DataWindow
        Inherits Form

        Public Sub New(Name As String, Data As akx_phase)
            Text = "Surface Analysis - " & Name
            ClientSize = New Size(900, 520)
            Dim heights As Displacement = Data.heights()
            Dim summary As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Right, .Width = 260, .Text = String.Join(Environment.NewLine, Describe(Name, Data, heights))}
            Dim pictures As New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal, .SplitterDistance = 260}
            pictures.Panel1.Controls.Add(New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom, .Image = HeightMap(heights)})
            If Data.intensity.Count > 0 Then pictures.Panel2.Controls.Add(New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom, .Image = Data.intensity(0).make_bitmap()})
            Controls.Add(pictures)
            Controls.Add(summary)
        End Sub

        ''' <summary>The lines of the summary: what the file is and the range of its heights.</summary>
        Public Shared Function Describe(Name As String, Data As akx_phase, Heights As Displacement) As List(Of String)
            Dim ci As CultureInfo = CultureInfo.InvariantCulture
            Dim lines As New List(Of String) From {Name, "Type: " & If(TypeOf Data Is akx_disp, "displacement", "phase"),
                                                   "Size: " & Data.size.Width & " x " & Data.size.Height & " pixels",
                                                   "Frames: " & Data.intensity.Count}
            If Data.FringeValue IsNot Nothing Then lines.Add("Fringe value: " & Data.FringeValue.ToString())
            If Data.lres IsNot Nothing Then lines.Add("Lateral resolution: " & Data.lres.ToString())
            Dim valid As List(Of Single) = If(Heights Is Nothing, New List(Of Single), Heights.valid_values().ToList())
            If valid.Count > 0 Then
                Dim unit As String = " " & Heights.unit.abbr
                lines.Add("Height min: " & valid.Min().ToString("G5", ci) & unit)
                lines.Add("Height max: " & valid.Max().ToString("G5", ci) & unit)
                lines.Add("Height mean: " & valid.Average().ToString("G5", ci) & unit)
                lines.Add("Peak to valley: " & (valid.Max() - valid.Min()).ToString("G5", ci) & unit)
            Else
                lines.Add("No heights.")
            End If
            Return lines
        End Function

        ''' <summary>The heights from blue (lowest) through green to red (highest); invalid points black.</summary>
        Private Shared Function HeightMap(Heights As Displacement) As Bitmap
            If Heights Is Nothing OrElse Heights.cols = 0 Then Return Nothing
            Dim valid As List(Of Single) = Heights.valid_values().ToList()
            Dim low As Single = If(valid.Count > 0, valid.Min(), 0), span As Single = If(valid.Count > 0, valid.Max() - low, 0)
            Dim map As New Bitmap(Heights.cols, Heights.rows)
            For r As Integer = 0 To Heights.rows - 1
                For c As Integer = 0 To Heights.cols - 1
                    Dim v As Single = Heights(r, c)
                    If Single.IsNaN(v) Then
                        map.SetPixel(c, r, Color.Black)
                    Else
                        Dim t As Double = If(span > 0, (v - low) / span, 0.5)
                        map.SetPixel(c, r, Color.FromArgb(CInt(255 * Math.Min(1, Math.Max(0, 2 * t - 1))), CInt(255 * (1 - Math.Abs(2 * t - 1))), CInt(255 * Math.Min(1, Math.Max(0, 1 - 2 * t)))))
                    End If
                Next
            Next
            Return map
        End Function

    End Class

End Namespace
