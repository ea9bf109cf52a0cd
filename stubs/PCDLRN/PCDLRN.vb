' Stand-in for PC-DMIS, the measuring machine's program, which is not rebuilt: a console where a
' person types what PC-DMIS does (the lines are in the README). Run it through a copy of the mono
' executable named PCDLRN, so that the bridge finds a process of that name. The bridge's library
' (stubs/pcdlrn_ujb) connects on loopback port PCDLRN_PORT (2223 unless set); it gets the lines typed
' so far, then each line as it is typed, and each call it makes is printed here.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Module PCDLRN
    Private ReadOnly Typed As New List(Of String)
    Private Link As TextWriter

    Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(If(Environment.GetEnvironmentVariable("PCDLRN_PORT"), "2223")))
        listener.Start()
        Dim server As New Threading.Thread(Sub() Serve(listener)) With {.IsBackground = True}
        server.Start()
        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing
            SyncLock Typed
                Typed.Add(line)
                Try
                    If Link IsNot Nothing Then Link.WriteLine(line)
                Catch
                End Try
            End SyncLock
            line = Console.ReadLine()
        Loop
    End Sub

    ' One bridge at a time.
    Private Sub Serve(listener As TcpListener)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            SyncLock Typed
                Link = New StreamWriter(client.GetStream()) With {.AutoFlush = True}
                For Each line In Typed
                    Link.WriteLine(line)
                Next
            End SyncLock
            Try
                Dim reader As New StreamReader(client.GetStream())
                Dim line As String = reader.ReadLine()
                Do Until line Is Nothing
                    Console.WriteLine(line)
                    line = reader.ReadLine()
                Loop
            Catch
            End Try
            Link = Nothing
        Loop
    End Sub
End Module
