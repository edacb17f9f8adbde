' Stand-in for the maker's VelmeRel.Processing.BackgroundBitmapSaver (not served by any registry):
' writes bitmaps to their files on a background thread, so the caller does not wait for the disk.
Imports System.Drawing.Imaging
Imports System.Threading

Namespace VelmeRel.Processing

    Public Class BackgroundBitmapSaver

        ''' <summary>
        ''' Saves each bitmap to the file named by its key, in the format of the file's extension
        ''' (PNG when it names none of BMP, JPEG, TIFF, GIF). The bitmaps are copied first, so the
        ''' caller may go on using or disposing its own.
        ''' </summary>
        Public Sub SaveImages(Images As Dictionary(Of String, Bitmap))
            Dim copies As New List(Of KeyValuePair(Of String, Bitmap))
            For Each pair As KeyValuePair(Of String, Bitmap) In Images
                copies.Add(New KeyValuePair(Of String, Bitmap)(pair.Key, New Bitmap(pair.Value)))
            Next
            Dim worker As New Thread(Sub() Save(copies)) With {.IsBackground = True, .Name = "Background bitmap saver"}
            worker.Start()
        End Sub

        Private Sub Save(Images As List(Of KeyValuePair(Of String, Bitmap)))
            For Each pair As KeyValuePair(Of String, Bitmap) In Images
                Try
                    Dim folder As String = IO.Path.GetDirectoryName(pair.Key)
                    If Not String.IsNullOrEmpty(folder) Then IO.Directory.CreateDirectory(folder)
                    pair.Value.Save(pair.Key, FormatOf(pair.Key))
                Catch ex As Exception
                    VelmeRel.Algorithms.LogFile.error("BackgroundBitmapSaver", "Saving '" & pair.Key & "' failed: " & ex.Message)
                Finally
                    pair.Value.Dispose()
                End Try
            Next
        End Sub

        Private Shared Function FormatOf(Filename As String) As ImageFormat
            Select Case IO.Path.GetExtension(Filename).ToLowerInvariant()
                Case ".bmp" : Return ImageFormat.Bmp
                Case ".jpg", ".jpeg" : Return ImageFormat.Jpeg
                Case ".tif", ".tiff" : Return ImageFormat.Tiff
                Case ".gif" : Return ImageFormat.Gif
                Case Else : Return ImageFormat.Png
            End Select
        End Function

    End Class

End Namespace
