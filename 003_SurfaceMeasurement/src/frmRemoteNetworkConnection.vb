' Runs a NetworkListener behind a fixed tool window that holds a read-only, timestamped log and a
' single Connect/Disconnect button. The button's caption is the only record of whether the
' listener is running: Connect raises ImpendingClientConnection and then calls Init, while
' Disconnect asks for confirmation, disconnects the client and shuts the listener down. Each
' listener event is passed through Me.Invoke, so logging and the re-raised DataReceived and
' ConnectionStateChanged events run on the form's thread. The global IsmRemoteControlled flag is
' set or cleared before each connect or disconnect is marshalled.
Imports VelmeRel.Utility

Public Class frmRemoteNetworkConnection
  Inherits frmFixedToolWindow

  Public Event ImpendingClientConnection(ByVal sender As Object)
  Public Event DataReceived(ByVal sender As Object, ByVal Data As String)
  Public Event ConnectionStateChanged(ByVal sender As Object, ByVal Connected As Boolean)

  Private mNetworkListener As NetworkListener
  Private txtTerminalOutput As RichTextBox
  ''' <summary>
  ''' Written before every log entry rather than after it, so the first entry leaves an empty first
  ''' line and each later entry begins its own line.
  ''' </summary>
  Private LineDelimiter As String
  Private ValidConnection As Boolean
  Private mParent As Form
  Private btnConnectDisconnect As Button

  Public Sub New()
    Me.Text = "Remote Network Connection"

    txtTerminalOutput = New RichTextBox

    With txtTerminalOutput
      .BackColor = Color.White
      .Font = New System.Drawing.Font("Consolas", 8.0!)
      .ReadOnly = True
      .Multiline = True
      .WordWrap = False
      .Size = New Size(500, 460)
    End With

    Me.Controls.Add(txtTerminalOutput)

    btnConnectDisconnect = New Button
    AddHandler btnConnectDisconnect.Click, AddressOf btnConnectDisconnect_Click
    btnConnectDisconnect.Text = "Connect"
    btnConnectDisconnect.Width = 120
    ' Places the button 8 pixels below the text box, and the client size below adds another 8
    ' pixels beneath the button.
    btnConnectDisconnect.Location = New Point(txtTerminalOutput.Left, txtTerminalOutput.Bottom + 8)
    Me.Controls.Add(btnConnectDisconnect)

    Me.ClientSize = New Size(txtTerminalOutput.Width, btnConnectDisconnect.Bottom + 8)

    LineDelimiter = vbLf

    mNetworkListener = New NetworkListener

    AddHandler mNetworkListener.Ready, AddressOf mNetworkListener_Ready
    AddHandler mNetworkListener.ClientConnected, AddressOf mNetworkListener_ClientConnected
    AddHandler mNetworkListener.DataReceived, AddressOf mNetworkListener_DataReceived
    AddHandler mNetworkListener.ClientDisconnected, AddressOf mNetworkListener_ClientDisconnected
    AddHandler mNetworkListener.Error, AddressOf mNetworkListener_Error
  End Sub

  Private Sub btnConnectDisconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    ' The comparison uses the literal caption, so changing the "Connect" text in one place without
    ' the others stops the toggle from working.
    If btnConnectDisconnect.Text = "Connect" Then
      ' A handler of ImpendingClientConnection can cancel the start by throwing: the exception is
      ' swallowed, Init is never called, and the caption stays "Connect".
      Try
        'alert that a client connection is being established
        RaiseEvent ImpendingClientConnection(Me)
      Catch ex As Exception
        Exit Sub
      End Try
      mNetworkListener.Init()
      btnConnectDisconnect.Text = "Disconnect"
    Else
      ' Answering No leaves the listener running and the caption at "Disconnect".
      If MessageBox.Show(Me, "Are you sure you want to end remote access to Surface Measurement?", "Close Remote Network Connection Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.No Then
        Exit Sub
      End If

      'disconnect client
      mNetworkListener.DisconnectClient()
      AddLineToLog("Connection closed.")
      'shutdown
      mNetworkListener.ShutDown()
      btnConnectDisconnect.Text = "Connect"
    End If
  End Sub

  Public ReadOnly Property ClientConnected() As String
    Get
      Return mNetworkListener.ClientIPAddress
    End Get
  End Property

  ''' <summary>
  ''' Only title-bar double-clicks are dropped here, and every other message goes to the
  ''' frmFixedToolWindow WndProc, which still handles WM_MOUSEACTIVATE.
  ''' </summary>
  Protected Overrides Sub WndProc(ByRef m As Message)
    Const WM_NCLBUTTONDBLCLK As Integer = &HA3
    Const HTCAPTION As Integer = 2

    Select Case m.Msg
      Case WM_NCLBUTTONDBLCLK
        ' Intercept double clicks on the title bar
        If m.WParam.ToInt32() = HTCAPTION Then
          Return
        End If
        Exit Select
    End Select
    MyBase.WndProc(m)
  End Sub

  Private Function FormattedNow() As String
    ' Uses a 24-hour clock with milliseconds, so entries logged within the same second can still
    ' be told apart.
    Return Now().ToString("yyyy-MM-dd HH:mm:ss.fff")
  End Function

  Public Sub SendData(ByVal data As String)
    ' Whitespace-only data is rejected as well as null or empty data, even though the message
    ' mentions only null.
    If String.IsNullOrWhiteSpace(data) Then
      Throw New Exception("Data cannot be null.")
    End If
    ' The line is logged before the send is attempted, and a send failure is swallowed here, so
    ' the log shows the attempt even when no client is connected.
    AddLineToLog("SendData: " & data.Trim)
    Try
      'send data to client
      Me.mNetworkListener.SendData(data)
    Catch ex As Exception
      'Client is not connected.
    End Try
  End Sub

  Private Sub mNetworkListener_Ready(ByVal sender As Object, ByVal e As EventArgs)
    ' Invoke is synchronous, so the listener's raising call waits until the handler has finished
    ' on the form's thread.
    Me.Invoke(New EventHandler(AddressOf mNetworkListener_Ready_Handler), sender, e)
  End Sub

  Private Sub mNetworkListener_Ready_Handler(ByVal sender As Object, ByVal e As EventArgs)

    AddLineToLog("Network remoting initiated, waiting for client...")
  End Sub

  Private Sub mNetworkListener_ClientConnected(ByVal sender As Object, ByVal e As NetworkListener.ClientConnectedEventArgs)
    ' The flag is set on the listener's calling thread before marshalling, so it is already True
    ' when ConnectionStateChanged(True) reaches subscribers.
    Globals.Singleton.IsmRemoteControlled = True
    Me.Invoke(New EventHandler(AddressOf mNetworkListener_ClientConnected_Handler), sender, e)
  End Sub

  Private Sub mNetworkListener_ClientConnected_Handler(ByVal sender As Object, ByVal e As NetworkListener.ClientConnectedEventArgs)
    AddLineToLog("Client Connected: " & e.ClientIPAddress & ", Waiting for authentication...")
    RaiseEvent ConnectionStateChanged(Me, True)
  End Sub

  Private Sub mNetworkListener_DataReceived(ByVal sender As Object, ByVal e As NetworkListener.DataReceivedEventArgs)
    Me.Invoke(New EventHandler(AddressOf mNetworkListener_DataReceived_Handler), sender, e)
  End Sub

  Private Sub mNetworkListener_DataReceived_Handler(ByVal sender As Object, ByVal e As NetworkListener.DataReceivedEventArgs)
    ' Blank payloads are neither logged nor forwarded to DataReceived subscribers.
    If Not (String.IsNullOrWhiteSpace(e.Data)) Then
      AddLineToLog("DataReceived: " & e.Data)
      RaiseEvent DataReceived(Me, e.Data)
    End If
  End Sub

  Private Sub mNetworkListener_ClientDisconnected(ByVal sender As Object, ByVal e As NetworkListener.ClientDisconnectedEventArgs)
    Globals.Singleton.IsmRemoteControlled = False
    Me.Invoke(New EventHandler(AddressOf mNetworkListener_ClientDisconnected_Handler), sender, e)
  End Sub

  Private Sub mNetworkListener_ClientDisconnected_Handler(ByVal sender As Object, ByVal e As NetworkListener.ClientDisconnectedEventArgs)
    Dim Now As String = FormattedNow()
    AddLineToLog("Client Disconnected: " & e.ClientIPAddress)
    ' The listener is not shut down here, so it keeps accepting connections until Disconnect is
    ' pressed.
    AddLineToLog("Waiting for client...")
    RaiseEvent ConnectionStateChanged(Me, False)
  End Sub

  Private Sub mNetworkListener_Error(ByVal sender As Object, ByVal e As NetworkListener.ErrorEventArgs)
    Me.Invoke(New EventHandler(AddressOf mNetworkListener_Error_Handler), sender, e)
  End Sub

  Private Sub mNetworkListener_Error_Handler(ByVal sender As Object, ByVal e As NetworkListener.ErrorEventArgs)

    Dim errorMsg As String
    ' A non-blank DataToSend separates failed sends from general listener errors in the log.
    If Not String.IsNullOrWhiteSpace(e.DataToSend) Then
      errorMsg = "Error sending '" & e.DataToSend & "': " & e.Error.Message
    Else
      errorMsg = "Network Listener Error: " & e.Error.Message
    End If

    AddLineToLog(errorMsg)
  End Sub

  Public Sub AddLineToLog(ByVal lineContent As String)
    If String.IsNullOrWhiteSpace(lineContent) Then
      Exit Sub
    End If
    'trim line buffer
    If txtTerminalOutput.Lines.Count > 150 Then
      Dim lines As List(Of String) = txtTerminalOutput.Lines.ToList
      lines.RemoveAt(0)
      txtTerminalOutput.Lines = lines.ToArray
    End If
    txtTerminalOutput.AppendText(LineDelimiter & FormattedNow() & " " & lineContent)
    ' AppendText leaves the caret at the end of the text, so this keeps the newest entry in view.
    txtTerminalOutput.ScrollToCaret()
  End Sub

End Class
