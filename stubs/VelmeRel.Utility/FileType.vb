' Stand-in for the maker's VelmeRel.Utility file-type helpers (not served by any registry): file
' types for open/save dialogs, the recent-items menu, and small image and collection helpers.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace VelmeRel.Utility

    ''' <summary>A file type: its extension (without the dot) and a description.</summary>
    Public Class FileType
        Public Sub New(Extension As String, Description As String)
            Me.Extension = Extension.TrimStart("."c)
            Me.Description = Description
        End Sub

        Public ReadOnly Property Extension As String
        Public ReadOnly Property Description As String

        ''' <summary>The dialog filter of this type, e.g. "PNG (*.png)|*.png".</summary>
        Public ReadOnly Property FileDialogFilter As String
            Get
                Return Description & " (*." & Extension & ")|*." & Extension
            End Get
        End Property

        Public Shared Function AssembleFileDialogFilter(Types As IEnumerable(Of FileType)) As String
            Return String.Join("|", Types.Select(Function(t) t.FileDialogFilter))
        End Function

        ''' <summary>Phase data files (.akx_phase).</summary>
        Public Shared Function Phase() As FileType
            Return New FileType("akx_phase", "Phase Data")
        End Function

        ''' <summary>Displacement (height) data files (.akx_disp).</summary>
        Public Shared Function Displacement() As FileType
            Return New FileType("akx_disp", "Displacement Data")
        End Function
    End Class

    ''' <summary>The outline of a region of interest.</summary>
    Public Enum Shape
        Rectangle
        Ellipse
        RoundRectangle
        Diamond
        Triangle
        Circle
    End Enum

    ''' <summary>
    ''' A most-recent-first list of names shown as a menu item with one sub-item per name; choosing
    ''' one raises ItemSelected.
    ''' </summary>
    Public Class RecentItems
        Public Event ItemSelected(sender As Object, ItemName As String, ItemIndex As Integer)

        Private ReadOnly mItems As New List(Of String)
        Private ReadOnly mMenu As ToolStripMenuItem

        Public Sub New(Caption As String)
            mMenu = New ToolStripMenuItem(Caption)
            Refresh()
        End Sub

        Public Property MaximumCount As Integer = 8

        ''' <summary>The menu item holding the names.</summary>
        Public ReadOnly Property ContextMenuStripItem As ToolStripMenuItem
            Get
                Return mMenu
            End Get
        End Property

        ''' <summary>Puts Name first (moving it if listed), keeping at most MaximumCount names.</summary>
        Public Sub Add(Name As String)
            If String.IsNullOrWhiteSpace(Name) Then Return
            mItems.RemoveAll(Function(n) String.Equals(n, Name, StringComparison.OrdinalIgnoreCase))
            mItems.Insert(0, Name)
            If mItems.Count > MaximumCount Then mItems.RemoveRange(MaximumCount, mItems.Count - MaximumCount)
            Refresh()
        End Sub

        ''' <summary>Replaces the names with Names (most recent first); blank names are skipped.</summary>
        Public Sub Import(Names As IEnumerable(Of String))
            mItems.Clear()
            mItems.AddRange(Names.Where(Function(n) Not String.IsNullOrWhiteSpace(n)).Take(MaximumCount))
            Refresh()
        End Sub

        Public Sub RemoveAt(Index As Integer)
            mItems.RemoveAt(Index)
            Refresh()
        End Sub

        ''' <summary>The names, most recent first.</summary>
        Public Function Export() As List(Of String)
            Return New List(Of String)(mItems)
        End Function

        Private Sub Refresh()
            mMenu.DropDownItems.Clear()
            For i As Integer = 0 To mItems.Count - 1
                Dim index As Integer = i
                Dim name As String = mItems(i)
                mMenu.DropDownItems.Add(New ToolStripMenuItem((i + 1).ToString() & " " & Path.ShortenPath(name, 60), Nothing, Sub() RaiseEvent ItemSelected(Me, name, index)) With {.ToolTipText = name})
            Next
            mMenu.Enabled = mItems.Count > 0
        End Sub
    End Class

    Public NotInheritable Class CollectionHelpers
        Private Sub New()
        End Sub

        ''' <summary>Adds (or overwrites) each entry of Source in Target.</summary>
        Public Shared Sub AddRange(Of TKey, TValue)(Target As IDictionary(Of TKey, TValue), Source As IDictionary(Of TKey, TValue))
            If Source Is Nothing Then Return
            For Each pair As KeyValuePair(Of TKey, TValue) In Source
                Target(pair.Key) = pair.Value
            Next
        End Sub
    End Class

    Public NotInheritable Class ImageSupport
        Private Sub New()
        End Sub

        ''' <summary>The image format that a file name's extension names (png, bmp, jpg/jpeg, tif/tiff, gif).</summary>
        Public Shared Function ImageFilenameToImageFormat(Filename As String) As ImageFormat
            Select Case IO.Path.GetExtension(Filename).ToLowerInvariant()
                Case ".png" : Return ImageFormat.Png
                Case ".bmp" : Return ImageFormat.Bmp
                Case ".jpg", ".jpeg" : Return ImageFormat.Jpeg
                Case ".tif", ".tiff" : Return ImageFormat.Tiff
                Case ".gif" : Return ImageFormat.Gif
            End Select
            Throw New ArgumentException("Unsupported image file format: " & IO.Path.GetExtension(Filename))
        End Function

        ''' <summary>
        ''' Grey pixels (one byte each at 8 bits, else two bytes little-endian) as 32-bit BGRA bytes.
        ''' Saturated pixels (all BitDepth bits set) turn red and dark pixels (0) blue when asked.
        ''' </summary>
        Public Shared Function bytes_as_BGRA(Pixels As Byte(), BitDepth As Integer, ColorSaturated As Boolean, ColorDark As Boolean) As Byte()
            If Pixels Is Nothing Then Return Nothing
            Dim wide As Boolean = BitDepth > 8
            Dim count As Integer = If(wide, Pixels.Length \ 2, Pixels.Length)
            Dim full As Integer = (1 << BitDepth) - 1
            Dim result(count * 4 - 1) As Byte
            For i As Integer = 0 To count - 1
                Dim v As Integer = If(wide, Pixels(2 * i) Or (CInt(Pixels(2 * i + 1)) << 8), Pixels(i))
                Dim g As Byte = CByte(Math.Min(255, If(wide, v >> (BitDepth - 8), v)))
                Dim b As Byte = g, gr As Byte = g, r As Byte = g
                If ColorSaturated AndAlso v >= full Then b = 0 : gr = 0 : r = 255
                If ColorDark AndAlso v = 0 Then b = 255 : gr = 0 : r = 0
                result(4 * i) = b : result(4 * i + 1) = gr : result(4 * i + 2) = r : result(4 * i + 3) = 255
            Next
            Return result
        End Function
    End Class

    ''' <summary>The pixels of a 32-bit bitmap as bytes: setting ByteData copies BGRA bytes into it.</summary>
    Public Class BitmapData
        Private ReadOnly mBitmap As Bitmap

        Public Sub New(Bitmap As Bitmap)
            mBitmap = Bitmap
        End Sub

        Public Property ByteData As Byte()
            Get
                Dim data As Imaging.BitmapData = mBitmap.LockBits(New Rectangle(Point.Empty, mBitmap.Size), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                Try
                    Dim bytes(mBitmap.Width * mBitmap.Height * 4 - 1) As Byte
                    For y As Integer = 0 To mBitmap.Height - 1
                        Marshal.Copy(data.Scan0 + y * data.Stride, bytes, y * mBitmap.Width * 4, mBitmap.Width * 4)
                    Next
                    Return bytes
                Finally
                    mBitmap.UnlockBits(data)
                End Try
            End Get
            Set(value As Byte())
                If value Is Nothing Then Return
                Dim data As Imaging.BitmapData = mBitmap.LockBits(New Rectangle(Point.Empty, mBitmap.Size), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
                Try
                    Dim row As Integer = mBitmap.Width * 4
                    For y As Integer = 0 To Math.Min(mBitmap.Height, value.Length \ row) - 1
                        Marshal.Copy(value, y * row, data.Scan0 + y * data.Stride, row)
                    Next
                Finally
                    mBitmap.UnlockBits(data)
                End Try
            End Set
        End Property
    End Class

    ''' <summary>Text lookups of one element in XML text, without parsing the document.</summary>
    Public Module XmlText
        ''' <summary>True when Xml holds an element named Element (&lt;Element&gt;, &lt;Element/&gt; or with attributes).</summary>
        Public Function HasXmlElement(Element As String, Xml As String) As Boolean
            Return Text.RegularExpressions.Regex.IsMatch(If(Xml, ""), "<" & Text.RegularExpressions.Regex.Escape(Element) & "(\s[^>]*)?/?>")
        End Function

        ''' <summary>The text of the first element named Element in Xml (entities decoded), or Nothing when there is none.</summary>
        Public Function XmlElementTextContent(Element As String, Xml As String) As String
            Dim name As String = Text.RegularExpressions.Regex.Escape(Element)
            Dim m = Text.RegularExpressions.Regex.Match(If(Xml, ""), "<" & name & "(\s[^>]*)?(/>|>(.*?)</" & name & "\s*>)", Text.RegularExpressions.RegexOptions.Singleline)
            If Not m.Success Then Return Nothing
            Return Net.WebUtility.HtmlDecode(m.Groups(3).Value)
        End Function
    End Module

End Namespace
