' Accepts one TCP connection and exchanges NUL-terminated ASCII messages over it. Open blocks
' until a peer connects and then starts a thread running GetTcpData, which raises DatagramNotify
' for each message received. Send needs a successful Open, because the stream is set there. Close
' sends a UDP datagram to the local port, stops the listener and aborts the reader thread.
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading
Imports System.Text.Encoding
Imports System.IO

Partial Public Class TCP_Com
  Const SpecificCloseMsg As String = "*#*CloseMe*#*"
  Private LocalPort As Integer
  Private RemoteAddress As String
  Private RemotePort As Integer
  Private tcp_Listener As TcpListener
  Private tcpClient As TcpClient
  Private thdTcp As Thread
  Private bRunning, bConnected As Boolean
  Private stream As NetworkStream
  Public Event DatagramNotify(ByVal message As String)
  Public Event Sock_Error(ByVal Description As String)

  Sub New(ByVal lPort As Integer, ByVal rAdd As String, ByVal rPort As Integer)
    LocalPort = lPort
    RemoteAddress = rAdd
    RemotePort = rPort
  End Sub

  Public Sub Open()
    Try

      ' The listener binds to the parsed RemoteAddress on LocalPort, and AcceptTcpClient blocks
      ' the caller until a peer connects.
      tcp_Listener = New TcpListener(IPAddress.Parse(RemoteAddress), LocalPort)
      tcp_Listener.Start()
      tcpClient = tcp_Listener.AcceptTcpClient()
      stream = tcpClient.GetStream()

      thdTcp = New Thread(AddressOf GetTcpData)
      thdTcp.Start()

      bRunning = True : bConnected = False

    Catch ex As Exception
      RaiseEvent Sock_Error(ex.ToString)
    End Try
  End Sub

  Public Sub Send(ByVal what As String)
    ' The trailing Chr(0) is the terminator GetTcpData splits on; ASCII encoding turns any
    ' non-ASCII character into "?".
    Dim str() As Byte = ASCII.GetBytes(what & Chr(0))
    stream.Write(str, 0, str.Length)
  End Sub

  Public Sub Close()
    udp_send("127.0.0.1", LocalPort, SpecificCloseMsg)
    Call Thread.Sleep(30)                                         ' SMALL TIME gap to allow terminating the thread

    '******************************************* FINISH
    tcp_Listener.Stop()
    bRunning = False
    thdTcp.Abort()
  End Sub

  Private Sub udp_send(ByVal Host As String, ByVal Port As Integer, ByVal Data As String)
    Using udp As New UdpClient()
      Dim byteData As Byte() = ASCII.GetBytes(Data)
      udp.Send(byteData, byteData.Length, Host, Port)
    End Using
  End Sub

  ' Raises DatagramNotify once for each NUL-ended message, until the stream ends or fails.
  Private Sub GetTcpData()
    Dim message As String = ""
    Try
      ' ReadByte returns -1 at the end of the stream, which ends the loop; any bytes after the
      ' last NUL are not raised.
      Dim b As Integer = stream.ReadByte()
      Do Until b < 0
        If b = 0 Then
          RaiseEvent DatagramNotify(message)
          message = ""
        Else
          message &= Chr(b)
        End If
        b = stream.ReadByte()
      Loop
    Catch
    End Try
  End Sub

End Class
