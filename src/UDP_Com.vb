Option Explicit On
Option Strict On

Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.Encoding
Imports System.String
Imports System.Threading

''' <summary>
''' Each instance owns one UdpClient bound to LocalPort, which it both receives on and sends from. A
''' background thread reads incoming datagrams from it.
''' </summary>
Public Class UDP_Com

    Const SpecificCloseMsg As String = "*#*CloseMe*#*"

    Private LocalPort As Integer
    Private RemoteAddress As String
    Private RemotePort As Integer

    Private Udp_Client As System.Net.Sockets.UdpClient

    Private thdUdp As Thread

    Private bRunning As Boolean
    Private bConnected As Boolean

    Event DatagramNotify(ByVal message As String)
    Event Sock_Error(ByVal Description As String)

    ''' <summary>
    ''' This only stores the ports and address. No socket exists until Open is called.
    ''' </summary>
    Public Sub New(ByVal lPort As Integer, ByVal rAdd As String, ByVal rPort As Integer)
        LocalPort = lPort
        RemoteAddress = rAdd
        RemotePort = rPort
    End Sub

    Public Sub Open()
        Try
            Udp_Client = New UdpClient(LocalPort)
            thdUdp = New Threading.Thread(AddressOf GetUdpData)
            thdUdp.Start()
            ' udp_send drops every message while bRunning is False, so nothing is sent before Open
            ' succeeds or after Close.
            bRunning = True
            bConnected = False
        Catch ex As Exception
            RaiseEvent Sock_Error(ex.ToString)
        End Try
    End Sub

    Public Sub Send(ByVal what As String)
        udp_send(RemoteAddress, RemotePort, what)
    End Sub

    Public Sub Close()
        ' The receive loop does not filter this marker, so it reaches DatagramNotify like any
        ' other text. Send may have connected the socket to the remote end; connecting again sends
        ' the marker to this instance's own port, not to the peer.
        bConnected = False
        udp_send("127.0.0.1", LocalPort, SpecificCloseMsg)
        ' This short pause gives the receive thread time to take the marker before the socket is
        ' closed.
        Thread.Sleep(30)

        Udp_Client?.Close()
        bRunning = False
        thdUdp?.Abort()
    End Sub

    Private Sub udp_send(ByVal Host As String, ByVal Port As Integer, ByVal Data As String)
        If bRunning = True Then
            Try
                If bConnected = False Then
                    Udp_Client.Connect(Host, Port)
                    bConnected = True
                End If

                ' ASCII turns any character above 127 into '?'.
                Dim byteData As Byte() = ASCII.GetBytes(Data)
                Udp_Client.Send(byteData, byteData.Length)

            Catch ex As Exception
                RaiseEvent Sock_Error(ex.ToString)
            End Try
        End If
    End Sub

    Private Sub GetUdpData()
        Dim groupEP As New System.Net.IPEndPoint(IPAddress.Any, LocalPort)
        Dim bytesRead() As Byte

        ' The thread ends when Receive fails: once the socket is closed, or once the peer's port is
        ' gone ("Connection refused").
        Try
            Do While True
                ' Receive blocks until a datagram arrives and overwrites groupEP with the sender's
                ' endpoint.
                bytesRead = Udp_Client.Receive(groupEP)
                ' Handlers run on this background thread, so Windows Forms code must marshal to the UI
                ' thread.
                RaiseEvent DatagramNotify(ASCII.GetString(bytesRead))
            Loop
        Catch
        End Try
    End Sub

End Class
