' Stand-in for the UJB operator panel, a device this machine lacks: a console that connects to the
' bridge on 127.0.0.1:2222, trying again until the bridge listens, prints each message it receives
' on a line of its own, and sends each line typed as a key, NUL-ended.
Imports System.Net.Sockets
Imports System.Text.Encoding

Module UjbPanel
    Sub Main()
        Dim client As TcpClient = Nothing
        Do Until client IsNot Nothing
            Try
                client = New TcpClient("127.0.0.1", 2222)
            Catch
                Threading.Thread.Sleep(500)
            End Try
        Loop
        Dim stream As NetworkStream = client.GetStream()
        Dim receiver As New Threading.Thread(Sub() Receive(stream)) With {.IsBackground = True}
        receiver.Start()
        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing
            Dim bytes() As Byte = ASCII.GetBytes(line & Chr(0))
            stream.Write(bytes, 0, bytes.Length)
            line = Console.ReadLine()
        Loop
    End Sub

    Private Sub Receive(stream As NetworkStream)
        Dim message As String = ""
        Dim b As Integer = stream.ReadByte()
        Do Until b < 0
            If b = 0 Then
                Console.WriteLine(message)
                message = ""
            Else
                message &= Chr(b)
            End If
            b = stream.ReadByte()
        Loop
    End Sub
End Module
