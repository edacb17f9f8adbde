' Part of the VelmeRel.PartTracking stand-in: the Data Matrix code reader's settings, results and settings
' dialog. Decoding (behind the code-reader licence, which the stand-in refuses) uses ZXing.Net.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization

Namespace VelmeRel.PartTracking

    Partial Public Class PartTracker

        Public Class DatamatrixCodeReaderSettings
            <Description("Spend more time looking for a code.")>
            Public Property TryHarder As Boolean = True
            <Description("Also look for light codes on a dark background.")>
            Public Property TryInverted As Boolean = True
            <Description("Codes must have exactly this many characters (0: any).")>
            Public Property ExpectedLength As Integer

            Public Sub New()
            End Sub

            Public Sub New(Other As DatamatrixCodeReaderSettings)
                TryHarder = Other.TryHarder
                TryInverted = Other.TryInverted
                ExpectedLength = Other.ExpectedLength
            End Sub

            Public Function ToXmlString() As String
                Using w As New StringWriter()
                    Serializer.Serialize(w, Me)
                    Return w.ToString()
                End Using
            End Function

            Public Shared Function FromXmlString(Xml As String) As DatamatrixCodeReaderSettings
                Using r As New StringReader(Xml)
                    Return DirectCast(Serializer.Deserialize(r), DatamatrixCodeReaderSettings)
                End Using
            End Function

            Public Sub Save(Filename As String)
                File.WriteAllText(Filename, ToXmlString())
            End Sub

            Private Shared ReadOnly Serializer As New XmlSerializer(GetType(DatamatrixCodeReaderSettings))
        End Class

        Public Class DatamatrixReadResult
            Public Enum StatusValue
                ReadOK
                NotFound
                WrongLength
            End Enum

            Public Property DecodedString As String = String.Empty
            Public Property Status As StatusValue
            Public Property SourceImage As Bitmap

            Friend Shared Function Read(Image As Bitmap, Settings As DatamatrixCodeReaderSettings) As DatamatrixReadResult
                Dim reader As New ZXing.BarcodeReader()
                reader.Options.PossibleFormats = New List(Of ZXing.BarcodeFormat) From {ZXing.BarcodeFormat.DATA_MATRIX}
                reader.Options.TryHarder = Settings.TryHarder
                reader.Options.TryInverted = Settings.TryInverted
                Dim found = reader.Decode(Image)
                Dim result As New DatamatrixReadResult With {.SourceImage = Image, .Status = StatusValue.NotFound}
                If found IsNot Nothing Then
                    result.DecodedString = found.Text
                    result.Status = If(Settings.ExpectedLength > 0 AndAlso found.Text.Length <> Settings.ExpectedLength,
                                       StatusValue.WrongLength, StatusValue.ReadOK)
                End If
                Return result
            End Function
        End Class

        ''' <summary>Edits a copy of its Settings in a property grid.</summary>
        Public Class DatamatrixCodeReaderSettingsGui
            Inherits UserControl

            Private ReadOnly mGrid As New PropertyGrid With {.Dock = DockStyle.Fill, .ToolbarVisible = False, .HelpVisible = True}

            Public Sub New()
                Controls.Add(mGrid)
                Settings = New DatamatrixCodeReaderSettings()
            End Sub

            Public Property Settings As DatamatrixCodeReaderSettings
                Get
                    Return New DatamatrixCodeReaderSettings(DirectCast(mGrid.SelectedObject, DatamatrixCodeReaderSettings))
                End Get
                Set(value As DatamatrixCodeReaderSettings)
                    mGrid.SelectedObject = New DatamatrixCodeReaderSettings(If(value, New DatamatrixCodeReaderSettings()))
                End Set
            End Property
        End Class

        Public Class frmDatamatrixCodeReaderSettingsDialog
            Inherits Form

            Public ReadOnly Property DatamatrixCodeReaderSettingsGui As New DatamatrixCodeReaderSettingsGui With {.Dock = DockStyle.Fill}

            Public Sub New()
                Text = "Code Reader Settings"
                ClientSize = New Size(360, 260)
                StartPosition = FormStartPosition.CenterParent
                FormBorderStyle = FormBorderStyle.FixedDialog
                MinimizeBox = False
                MaximizeBox = False
                Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
                Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
                buttons.Controls.AddRange({cancel, ok})
                Controls.Add(DatamatrixCodeReaderSettingsGui)
                Controls.Add(buttons)
                AcceptButton = ok
                CancelButton = cancel
            End Sub
        End Class

    End Class

End Namespace
