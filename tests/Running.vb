Imports System.IO

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A program of the build, run under Mono as the README runs it: what it prints is kept line by
''' line, and lines can be typed into it. Given a name, it runs through a copy of mono of that name,
''' so that its process has that name.
''' </summary>
Public Class Running
    Implements IDisposable

    Public ReadOnly Lines As New List(Of String)
    Private ReadOnly Proc As Process
    Private Seen As Integer

    Public Sub New(program As String, Optional name As String = "mono")
        If name <> "mono" Then
            name = Path.Combine(Path.GetTempPath(), name)
            If Not File.Exists(name) Then File.Copy("/usr/bin/mono", name)
        End If
        Proc = Process.Start(New ProcessStartInfo(name, program & ".exe") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True,
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory})
        AddHandler Proc.OutputDataReceived, Sub(sender, e)
                                                SyncLock Lines
                                                    If e.Data IsNot Nothing Then Lines.Add(e.Data)
                                                End SyncLock
                                            End Sub
        Proc.BeginOutputReadLine()
    End Sub

    Public Sub Type(ParamArray typed() As String)
        For Each line In typed
            Proc.StandardInput.WriteLine(line)
        Next
    End Sub

    ''' <summary>
    ''' Waits up to 40 s for a line, after the last one found, that ends with text (where * stands
    ''' for any characters), and returns it.
    ''' </summary>
    Public Function WaitFor(text As String) As String
        For i = 1 To 400
            SyncLock Lines
                For n = Seen To Lines.Count - 1
                    If Lines(n) Like "*" & text Then
                        Seen = n + 1
                        Return Lines(n)
                    End If
                Next
            End SyncLock
            Threading.Thread.Sleep(100)
        Next
        Throw New TimeoutException("No line ending in """ & text & """ came; after the last found: " & String.Join(" | ", Lines.Skip(Seen)))
    End Function

    Public Function HasExited() As Boolean
        Return Proc.WaitForExit(10000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Proc.HasExited Then Proc.Kill()
        Proc.WaitForExit()
    End Sub
End Class

''' <summary>
''' The bridge, started as the README starts it: the PCD_UJB_Util stand-in first, then the bridge,
''' with the panel stand-in connected to it. Pcd is the PCDLRN stand-in, once started.
''' </summary>
Public Class Bridge
    Implements IDisposable

    Public ReadOnly Util As New Running("PCD_UJB_Util", "PCD_UJB_Util")
    Public ReadOnly Program As New Running("UjbBridge")
    Public ReadOnly Panel As New Running("UjbPanel")
    Public Pcd As Running

    Public Sub StartPcdmis()
        Pcd = New Running("PCDLRN", "PCDLRN")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each started In {Pcd, Panel, Program, Util}
            If started IsNot Nothing Then started.Dispose()
        Next
    End Sub
End Class
