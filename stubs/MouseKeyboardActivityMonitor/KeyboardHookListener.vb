' Stand-in for MouseKeyboardActivityMonitor (keyboard hooks): not served by any registry. It sets no OS hook:
' it sees the keys pressed in this application's own windows, modal dialogs included, through a message filter.

Namespace MouseKeyboardActivityMonitor.WinApi

    ''' <summary>Where a listener hears keys from: here always this application's message loop.</summary>
    Public MustInherit Class Hooker
        Friend Sub Subscribe(filter As IMessageFilter)
            Application.AddMessageFilter(filter)
        End Sub

        Friend Sub Unsubscribe(filter As IMessageFilter)
            Application.RemoveMessageFilter(filter)
        End Sub
    End Class

    Public Class GlobalHooker
        Inherits Hooker
    End Class

    Public Class AppHooker
        Inherits Hooker
    End Class

End Namespace

Namespace MouseKeyboardActivityMonitor

    ''' <summary>While Enabled, raises KeyDown for each key pressed; a handler that sets Handled swallows the key.</summary>
    Public Class KeyboardHookListener
        Implements IMessageFilter, IDisposable

        Private Const WM_KEYDOWN As Integer = &H100, WM_SYSKEYDOWN As Integer = &H104
        Private ReadOnly mHooker As WinApi.Hooker
        Private mEnabled As Boolean

        Public Event KeyDown As KeyEventHandler

        Public Sub New(hooker As WinApi.Hooker)
            If hooker Is Nothing Then Throw New ArgumentNullException("hooker")
            mHooker = hooker
        End Sub

        Public Property Enabled As Boolean
            Get
                Return mEnabled
            End Get
            Set(value As Boolean)
                If value = mEnabled Then Return
                mEnabled = value
                If value Then mHooker.Subscribe(Me) Else mHooker.Unsubscribe(Me)
            End Set
        End Property

        Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            If m.Msg <> WM_KEYDOWN AndAlso m.Msg <> WM_SYSKEYDOWN Then Return False
            Dim e As New KeyEventArgs(CType(m.WParam.ToInt32() And &HFFFF, Keys) Or Control.ModifierKeys)
            RaiseEvent KeyDown(Me, e)
            Return e.Handled
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Enabled = False
        End Sub
    End Class

End Namespace
