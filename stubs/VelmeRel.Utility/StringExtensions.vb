' Stand-in for the maker's VelmeRel.Utility string helpers (not served by any registry): extension
' methods on String, plus the Path, Directory and RegExLibrary helpers. Path and Directory are
' namespaces holding modules, so that System.IO.Path and System.IO.Directory stay unambiguous in
' files that import both System.IO and VelmeRel.Utility.
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Namespace VelmeRel.Utility

    Public Module StringExtensions

        ''' <summary>Thrown by IsValidFilename for a name that the system reserves (CON, NUL, COM1 ...).</summary>
        Public Class ReservedFilenameException
            Inherits ArgumentException
            Public Sub New(Message As String)
                MyBase.New(Message)
            End Sub
        End Class

        Private ReadOnly mReserved As String() = {"CON", "PRN", "AUX", "NUL", "COM1", "COM2", "COM3", "COM4", "COM5", "COM6", "COM7", "COM8", "COM9", "LPT1", "LPT2", "LPT3", "LPT4", "LPT5", "LPT6", "LPT7", "LPT8", "LPT9"}
        ' The characters Windows refuses in a file name (the program's files travel between systems).
        Private ReadOnly mInvalid As Char() = IO.Path.GetInvalidFileNameChars().Union({"<"c, ">"c, ":"c, """"c, "/"c, "\"c, "|"c, "?"c, "*"c}).ToArray()

        ''' <summary>"ThisIsText" → "This Is Text".</summary>
        <Extension>
        Public Function FromCamelCase(Text As String) As String
            If String.IsNullOrEmpty(Text) Then Return Text
            Return Regex.Replace(Text, "(?<=[a-z0-9])(?=[A-Z])|(?<=[A-Z])(?=[A-Z][a-z])", " ")
        End Function

        ''' <summary>"this is text" → "ThisIsText".</summary>
        <Extension>
        Public Function ToCamelCase(Text As String) As String
            If String.IsNullOrEmpty(Text) Then Return Text
            Return String.Concat(Text.Split({" "c, "_"c, "-"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(w) Char.ToUpperInvariant(w(0)) & w.Substring(1)))
        End Function

        ''' <summary>True when Text is a number (invariant or current culture).</summary>
        <Extension>
        Public Function IsNumeric(Text As String) As Boolean
            Dim d As Double
            If String.IsNullOrWhiteSpace(Text) Then Return False
            Return Double.TryParse(Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) OrElse Double.TryParse(Text, d)
        End Function

        ''' <summary>Throws, saying why, when Text cannot be a file name; returns True otherwise.</summary>
        <Extension>
        Public Function IsValidFilename(Text As String) As Boolean
            If String.IsNullOrWhiteSpace(Text) Then Throw New ArgumentException("A file name cannot be empty.")
            Dim bad As Integer = Text.IndexOfAny(mInvalid)
            If bad >= 0 Then Throw New ArgumentException("A file name cannot contain the character '" & Text(bad) & "'.")
            If Text.EndsWith(".") OrElse Text.EndsWith(" ") Then Throw New ArgumentException("A file name cannot end with a period or a space.")
            Dim stem As String = Text.Split("."c)(0).Trim()
            If mReserved.Contains(stem.ToUpperInvariant()) Then Throw New ReservedFilenameException("'" & stem & "' is a reserved name and cannot be used as a file name.")
            Return True
        End Function

        <Extension>
        Public Function RemoveInvalidFilenameCharacters(Text As String) As String
            If Text Is Nothing Then Return Nothing
            Return New String(Text.Where(Function(c) Not mInvalid.Contains(c)).ToArray())
        End Function

        <Extension>
        Public Function RemoveNonPrintableASCII(Text As String) As String
            If Text Is Nothing Then Return Nothing
            Return New String(Text.Where(Function(c) c >= " "c AndAlso c <= "~"c).ToArray())
        End Function

        ''' <summary>True when a metadata tag ("&lt;Name&gt;") can go in at Position: not inside an existing tag.</summary>
        <Extension>
        Public Function CanInsertTag(Text As String, Position As Integer) As Boolean
            If String.IsNullOrEmpty(Text) OrElse Position <= 0 Then Return True
            Dim before As String = Text.Substring(0, Math.Min(Position, Text.Length))
            Return before.LastIndexOf("<"c) <= before.LastIndexOf(">"c)
        End Function

        ''' <summary>True when a tag can replace the text from SelectionStart to SelectionEnd: neither end lies inside a tag.</summary>
        <Extension>
        Public Function CanInsertTag(Text As String, SelectionStart As Integer, SelectionEnd As Integer) As Boolean
            Return CanInsertTag(Text, SelectionStart) AndAlso CanInsertTag(Text, SelectionEnd)
        End Function

        ''' <summary>True when A and B hold the same letters and digits, ignoring case and everything else.</summary>
        <Extension>
        Public Function SameAlphaNumeric(A As String, B As String) As Boolean
            Dim f As Func(Of String, String) = Function(s) New String(If(s, "").Where(Function(c) Char.IsLetterOrDigit(c)).Select(Function(c) Char.ToUpperInvariant(c)).ToArray())
            Return f(A) = f(B)
        End Function

        ''' <summary>The size Text takes drawn in Font.</summary>
        <Extension>
        Public Function Measure(Text As String, Font As Font, Graphics As Graphics) As SizeF
            Return Graphics.MeasureString(Text, Font)
        End Function

    End Module

    Public NotInheritable Class RegExLibrary
        Private Sub New()
        End Sub

        ''' <summary>An absolute path: a drive (C:\), a share (\\server\share) or a Unix root, then names.</summary>
        Public Const WellFormedPath As String = "^(([a-zA-Z]:|\\\\[^\\/:*?""<>|]+\\[^\\/:*?""<>|]+)([\\/][^\\/:*?""<>|]+)*[\\/]?|/([^/\0]+/?)*)$"
    End Class

    Namespace Path
        Public Module PathFunctions
            ''' <summary>Path cut to at most MaxLength characters by replacing middle folders with "...".</summary>
            Public Function ShortenPath(Path As String, MaxLength As Integer) As String
                If Path Is Nothing OrElse Path.Length <= MaxLength Then Return Path
                Dim sep As Char = If(Path.Contains("\"), "\"c, "/"c)
                Dim parts As String() = Path.Split(sep)
                For keep As Integer = parts.Length - 2 To 1 Step -1
                    Dim text As String = parts(0) & sep & "..." & sep & String.Join(sep, parts.Skip(parts.Length - keep))
                    If text.Length <= MaxLength Then Return text
                Next
                Return "..." & Path.Substring(Path.Length - Math.Max(0, MaxLength - 3))
            End Function
        End Module
    End Namespace

    Namespace Directory
        Public Module DirectoryFunctions
            ''' <summary>The deepest folder of Path that exists (Path itself if it does), or "" when none does.</summary>
            Public Function DeepestExistingSubfolder(Path As String) As String
                Dim p As String = Path
                While Not String.IsNullOrEmpty(p)
                    If IO.Directory.Exists(p) Then Return p
                    p = IO.Path.GetDirectoryName(p)
                End While
                Return ""
            End Function
        End Module
    End Namespace

End Namespace
