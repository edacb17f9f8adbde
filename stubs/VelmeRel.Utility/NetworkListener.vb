' Stand-in for the maker's VelmeRel.Utility NetworkListener (not served by any registry): a TCP
' listener on a port of this machine that serves one client at a time with text lines. The port is
' the Port property, by default the environment variable VELMEREL_LISTENER_PORT or 5000.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace VelmeRel.Utility

    Public Class NetworkListener

        Public Class ClientConnectedEventArgs
            Inherits EventArgs
            Public Sub New(ClientIPAddress As String)
                Me.ClientIPAddress = ClientIPAddress
            End Sub
            Public ReadOnly Property ClientIPAddress As String
        End Class

        Public Class ClientDisconnectedEventArgs
            Inherits EventArgs
            Public Sub New(ClientIPAddress As String)
                Me.ClientIPAddress = ClientIPAddress
            End Sub
            Public ReadOnly Property ClientIPAddress As String
        End Class

        ''' <summary>One line the client sent, without its line end.</summary>
        Public Class DataReceivedEventArgs
            Inherits EventArgs
            Public Sub New(Data As String)
                Me.Data = Data
            End Sub
            Public ReadOnly Property Data As String
        End Class

        ''' <summary>A failure: of sending DataToSend, or (DataToSend Nothing) of listening.</summary>
        Public Class ErrorEventArgs
            Inherits EventArgs
            Public Sub New(DataToSend As String, [Error] As Exception)
                Me.DataToSend = DataToSend
                Me.Error = [Error]
            End Sub
            Public ReadOnly Property DataToSend As String
            Public ReadOnly Property [Error] As Exception
        End Class

        ''' <summary>The listener accepts connections.</summary>
        Public Event Ready(sender As Object, e As EventArgs)
        Public Event ClientConnected(sender As Object, e As ClientConnectedEventArgs)
        Public Event DataReceived(sender As Object, e As DataReceivedEventArgs)
        Public Event ClientDisconnected(sender As Object, e As ClientDisconnectedEventArgs)
        Public Event [Error](sender As Object, e As ErrorEventArgs)

        Private ReadOnly mLock As New Object
        Private mListener As TcpListener
        Private mClient As TcpClient
        Private mThread As Threading.Thread

        ''' <summary>The TCP port listened on (0 picks a free one; Port then tells which after Init).</summary>
        Public Property Port As Integer = DefaultPort()

        Private Shared Function DefaultPort() As Integer
            Dim p As Integer
            If Integer.TryParse(Environment.GetEnvironmentVariable("VELMEREL_LISTENER_PORT"), p) Then Return p
            Return 5000
        End Function

        ''' <summary>The address of the connected client, or an empty string.</summary>
        Public ReadOnly Property ClientIPAddress As String
            Get
                SyncLock mLock
                    If mClient Is Nothing OrElse mClient.Client Is Nothing OrElse Not mClient.Connected Then Return String.Empty
                    Return DirectCast(mClient.Client.RemoteEndPoint, IPEndPoint).Address.ToString()
                End SyncLock
            End Get
        End Property

        ''' <summary>Starts listening on Port of every address of this machine; Ready follows.</summary>
        Public Sub Init()
            SyncLock mLock
                If mListener IsNot Nothing Then Return
                mListener = New TcpListener(IPAddress.Any, Port)
                mListener.Start()
                Port = DirectCast(mListener.LocalEndpoint, IPEndPoint).Port
            End SyncLock
            mThread = New Threading.Thread(AddressOf Serve) With {.IsBackground = True, .Name = "NetworkListener"}
            mThread.Start(mListener)
        End Sub

        ''' <summary>Sends Data and a line end to the client; throws when no client is connected.</summary>
        Public Sub SendData(Data As String)
            Dim client As TcpClient
            SyncLock mLock
                client = mClient
            End SyncLock
            If client Is Nothing OrElse Not client.Connected Then Throw New InvalidOperationException("No client is connected.")
            Try
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(Data & vbCrLf)
                client.GetStream().Write(bytes, 0, bytes.Length)
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is SocketException
                RaiseEvent [Error](Me, New ErrorEventArgs(Data, ex))
                Throw
            End Try
        End Sub

        ''' <summary>Closes the connection to the client; the listener goes on accepting.</summary>
        Public Sub DisconnectClient()
            SyncLock mLock
                If mClient IsNot Nothing Then mClient.Close()
            End SyncLock
        End Sub

        ''' <summary>Closes the client and stops listening.</summary>
        Public Sub ShutDown()
            Dim listener As TcpListener
            SyncLock mLock
                listener = mListener
                mListener = Nothing
                If mClient IsNot Nothing Then mClient.Close()
            End SyncLock
            If listener IsNot Nothing Then listener.Stop()
        End Sub

        Private Sub Serve(State As Object)
            Dim listener As TcpListener = DirectCast(State, TcpListener)
            RaiseEvent Ready(Me, EventArgs.Empty)
            While True
                Dim client As TcpClient
                Try
                    client = listener.AcceptTcpClient()
                Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                    ' Stopped by ShutDown, or failed: only a failure is reported.
                    Dim failed As Boolean
                    SyncLock mLock
                        failed = mListener Is listener
                    End SyncLock
                    If failed Then RaiseEvent [Error](Me, New ErrorEventArgs(Nothing, ex))
                    Return
                End Try
                SyncLock mLock
                    mClient = client
                End SyncLock
                Dim address As String = DirectCast(client.Client.RemoteEndPoint, IPEndPoint).Address.ToString()
                RaiseEvent ClientConnected(Me, New ClientConnectedEventArgs(address))
                Try
                    Using reader As New IO.StreamReader(client.GetStream(), Encoding.UTF8)
                        Dim line As String = reader.ReadLine()
                        While line IsNot Nothing
                            RaiseEvent DataReceived(Me, New DataReceivedEventArgs(line))
                            line = reader.ReadLine()
                        End While
                    End Using
                Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                    ' The connection was closed on either side.
                End Try
                SyncLock mLock
                    client.Close()
                    If mClient Is client Then mClient = Nothing
                End SyncLock
                RaiseEvent ClientDisconnected(Me, New ClientDisconnectedEventArgs(address))
            End While
        End Sub
    End Class

End Namespace
