' Stand-in for PC-DMIS's automation library (a COM library on Windows), with only what the bridge's
' PcdAdapter calls. PC-DMIS itself is not rebuilt: the PCDLRN stand-in console (stubs/PCDLRN) plays
' it. New Application() connects to that console on loopback; the lines typed there arrive here and
' are applied to PC-DMIS's state, which lives once per process, and each action the bridge takes
' through this library (not its polling reads) is sent back there as a line with its arguments.
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Friend Module Pcd
    Friend Events As ApplicationObjectEvents
    Friend Programs As List(Of PartProgram)
    Friend AAngle, BAngle As Double
    Friend Hits As Integer
    Friend Visible As Boolean
    Private Link As TextWriter

    ' Connects once, and again after the console has gone, with PC-DMIS's state started afresh.
    Friend Sub Connect()
        If Link IsNot Nothing Then Return
        Dim client As New TcpClient("127.0.0.1", CInt(If(Environment.GetEnvironmentVariable("PCDLRN_PORT"), "2223")))
        Events = New ApplicationObjectEvents()
        Programs = New List(Of PartProgram)()
        AAngle = 0 : BAngle = 0 : Hits = 0
        SetVisible(True)
        Link = TextWriter.Synchronized(New StreamWriter(client.GetStream()) With {.AutoFlush = True})
        Dim reader As New Thread(Sub() Listen(New StreamReader(client.GetStream()))) With {.IsBackground = True}
        reader.Start()
    End Sub

    Friend Sub Report(ParamArray items() As Object)
        Link.WriteLine(String.Join(" ", items))
    End Sub

    ' The window counts as visible unless PCDLRN_HIDDEN is set in this process (see stubs/user32).
    Private Sub SetVisible(bVisible As Boolean)
        Visible = bVisible
        Environment.SetEnvironmentVariable("PCDLRN_HIDDEN", If(bVisible, Nothing, "1"))
    End Sub

    Private Sub Listen(reader As StreamReader)
        Try
            Dim line As String = reader.ReadLine()
            Do Until line Is Nothing
                Try
                    Apply(line)
                Catch ex As Exception
                    Report("failed:", line, ex.Message)
                End Try
                line = reader.ReadLine()
            Loop
        Catch
        End Try
        Link = Nothing
    End Sub

    Private Sub Apply(line As String)
        Dim words() As String = line.Split(" "c)
        Dim text As String = Mid(line, words(0).Length + 2)
        Dim active As PartProgram = Programs.LastOrDefault()
        Select Case words(0)
            Case "open" : Programs.Add(New PartProgram())
            Case "close"
                Events.Raise(words(0), active)
                Programs.Remove(active)
            Case "hide" : SetVisible(False)
            Case "show" : SetVisible(True)
            Case "angles" : AAngle = Val(words(1)) : BAngle = Val(words(2))
            Case "hits" : Hits = CInt(Val(text))
            Case "move" : active.ActiveMachine.Move(Val(words(1)), Val(words(2)), Val(words(3)))
            Case Else : Events.Raise(words(0), active, text)
        End Select
    End Sub
End Module

Public Class Application
    Public Sub New()
        Connect()
    End Sub

    Public Function ApplicationEvents() As ApplicationObjectEvents
        Return Events
    End Function

    Public Function ActivePartProgram() As PartProgram
        Return Programs.LastOrDefault()
    End Function

    Public Function PartPrograms() As List(Of PartProgram)
        Return Programs
    End Function

    Public Function Visible() As Boolean
        Return Pcd.Visible
    End Function
End Class

Public Class ApplicationObjectEvents
    Public Event OnStartExecution(ByVal part As PartProgram)
    Public Event OnEndExecution(ByVal part As PartProgram)
    Public Event ProgramClosed(ByVal part As PartProgram)
    Public Event UpdateStatusMessage(ByVal status As String)
    Public Event ExecuteDialogError(ByVal msg As String)
    Public Event ExecuteDialogStatus(ByVal msg As String)
    Public Event PanelNotify(ByVal part As PartProgram, ByVal dialogId As Integer, ByVal hWnd As Integer, ByVal msg As String, ByVal bt1 As Integer, ByVal bt2 As Integer, ByVal bt3 As Integer, ByVal bt4 As Integer, ByVal bt0 As Integer)

    Friend Sub Raise(word As String, part As PartProgram, Optional text As String = "")
        Select Case word
            Case "execute" : RaiseEvent OnStartExecution(part)
            Case "end" : RaiseEvent OnEndExecution(part)
            Case "close" : RaiseEvent ProgramClosed(part)
            Case "status" : RaiseEvent UpdateStatusMessage(text)
            Case "error" : RaiseEvent ExecuteDialogError(text)
            Case "message" : RaiseEvent ExecuteDialogStatus(text)
            ' The panel comment dialog is dialog 0; \n stands for a line break.
            Case "comment" : RaiseEvent PanelNotify(part, 0, 0, text.Replace("\n", vbLf), 0, 0, 0, 0, 0)
            Case Else : Throw New ArgumentException("unknown line")
        End Select
    End Sub
End Class

Public Class PartProgram
    Public ReadoutEnabled As Boolean
    Public ReadOnly ActiveMachine As New Machine(Me)
    Public ReadOnly Commands As New Commands()

    Public Function GetReadoutWindow(n As Integer) As ReadoutWindow
        Return New ReadoutWindow()
    End Function

    Public Function GetExecutionWindow(n As Integer) As ExecutionWindow
        Return New ExecutionWindow()
    End Function
End Class

Public Class Machine
    Public Event ReadoutChanged(ByVal x As Double, ByVal y As Double, ByVal z As Double)
    Private ReadOnly Program As PartProgram

    Friend Sub New(part As PartProgram)
        Program = part
    End Sub

    Friend Sub Move(x As Double, y As Double, z As Double)
        If Program.ReadoutEnabled Then RaiseEvent ReadoutChanged(x, y, z)
    End Sub

    Public Sub PressDone()
        Report("PressDone")
    End Sub

    Public Sub DeletePoint()
        Report("DeletePoint")
    End Sub

    Public Function GetArray() As VariableArray
        Return New VariableArray()
    End Function

    ' Command 80 sets the probe angle to the A and B that values carries.
    Public Sub ExecuteCustomCommand(cmd As Integer, params As VariableArray, values As VariableArray, returns As VariableArray, returnValues As VariableArray)
        Report("ExecuteCustomCommand", cmd, params, values, returns, returnValues)
        If cmd = 80 Then AAngle = values.Items(0) : BAngle = values.Items(1)
    End Sub
End Class

Public Class ReadoutWindow
    Public Function GetAAngle(n As Integer) As Double
        Return AAngle
    End Function

    Public Function GetBAngle(n As Integer) As Double
        Return BAngle
    End Function

    Public Function HitCount() As Integer
        Return Hits
    End Function
End Class

Public Class ExecutionWindow
    Public Sub [Stop]()
        Report("Stop")
    End Sub

    Public Sub CancelExecution()
        Report("CancelExecution")
    End Sub
End Class

Public Class Commands
    Public Function Add(type As OBTYPE, bAutoUpdate As Boolean) As Command
        Report("Commands.Add", type, bAutoUpdate)
        Return New Command()
    End Function
End Class

Public Class Command
    Public Marked As Boolean

    Public Sub SetToggleString(index As Integer, field As ENUM_FIELD_TYPES, n As Integer)
        Report("SetToggleString", index, field, n)
    End Sub

    Public Sub PutText(text As String, field As ENUM_FIELD_TYPES, n As Integer)
        Report("PutText", text, field, n)
    End Sub
End Class

Public Class VariableArray
    Friend Items() As Object = {}

    Public Sub SetSize(n As Integer)
        ReDim Preserve Items(n - 1)
    End Sub

    Public Sub SetValue(index As Integer, value As Object)
        Items(index - 1) = value
    End Sub

    Public Overrides Function ToString() As String
        Return "(" & String.Join(" ", Items) & ")"
    End Function
End Class

Public Enum OBTYPE
    OB_MOVE_POINT
End Enum

Public Enum ENUM_FIELD_TYPES
    AUTO_HOME
    MOVE_TYPE
    X
    Y
    Z
End Enum
