Imports Xunit

Public Class UdpComTests
    ' The test host lets a thread's unhandled exception pass, so the exchange runs in a process of
    ' its own: this test program, started through Main below.
    <Fact>
    Public Sub TwoInstances_ExchangeAndClose_WithTheProcessAlive()
        Using run As New Running("UjbBridge.Tests")
            run.WaitFor("second closed")
            Assert.Contains("second got to second", run.Lines)
            Assert.Contains("first got to first", run.Lines)
            Assert.Contains("third failed to open", run.Lines)
            Assert.DoesNotContain("second got *#*CloseMe*#*", run.Lines.TakeWhile(Function(l) l <> "first closed"))
        End Using
    End Sub

    Public Shared Sub Main()
        Dim first As New UjbBridge.UDP_Com(2301, "127.0.0.1", 2302)
        Dim second As New UjbBridge.UDP_Com(2302, "127.0.0.1", 2301)
        AddHandler first.DatagramNotify, Sub(m) Console.WriteLine("first got " & m)
        AddHandler second.DatagramNotify, Sub(m) Console.WriteLine("second got " & m)
        first.Open()
        second.Open()
        ' A third on a port beyond 65535 cannot open, and is closed all the same.
        Dim third As New UjbBridge.UDP_Com(65536, "127.0.0.1", 2302)
        AddHandler third.Sock_Error, Sub(m) Console.WriteLine("third failed to open")
        third.Open()
        third.Close()
        first.Send("to second")
        second.Send("to first")
        Threading.Thread.Sleep(200)
        first.Close()
        Threading.Thread.Sleep(200)
        Console.WriteLine("first closed")
        second.Close()
        Threading.Thread.Sleep(200)
        Console.WriteLine("second closed")
    End Sub
End Class
