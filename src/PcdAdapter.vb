' Attaches to a running PC-DMIS through the pcdlrn_ujb automation library, polls it on a timer and
' reports its state as short strings raised through PCDNotify. Each tick of MainTimerLoop uses
' IsPcdRunning to decide whether the PCDLRN process is up, creates the Application object and
' hooks its events, then binds the active part program, machine and readout window with
' SetPartPointers before polling probe angles and hit count. Application and machine events are
' forwarded with one-character prefixes such as "!", "#", "S", ";", "A", "B" and "H", or as X/Y/Z
' readout lines. The flags bPcdOk, bWeHavePartProgram and bInExecute decide what each tick does,
' and the Reset methods clear the pointers together with those flags. StartLoop must run before
' StopLoop, and the Msg methods and RotateProbe act on objects bound by SetPartPointers.
Imports pcdlrn_ujb
Imports Microsoft.Win32
Imports System.Text.Encoding
Imports System.Diagnostics

Public Class PcdAdapter
  ''' <summary>
  ''' Poll period in milliseconds; replaced by the argument of StartLoop.
  ''' </summary>
  Private loopTime As Integer = 1000
  Private MyPCDMIS As Object
  ''' <summary>
  ''' Assigning an object to these WithEvents fields wires up their Handles methods, and setting
  ''' them to Nothing unwires them, so rebinding also moves event handling.
  ''' </summary>
  Private WithEvents AppEvents As ApplicationObjectEvents
  Private WithEvents MyPartProgram As PartProgram
  Private WithEvents MyMachine As Machine
  Private WithEvents DRO As ReadoutWindow
  Private WithEvents MyExecWindow As ExecutionWindow

  '************************************************** internal use variables
  Private lastX, lastY, lastZ, lastmessage, FtPanelMessage As String
  Private Id As Integer
  Private AAngle As Double
  Private BAngle As Double
  ''' <summary>
  ''' The sentinels differ from any polled angle, so the first poll enters the change path.
  ''' </summary>
  Private PreviousAAngle As Double = -999
  Private PreviousBAngle As Double = -999
  ''' <summary>
  ''' Forces the next poll to resend angles and hit count at once; cleared only at the end of a poll
  ''' that did not throw.
  ''' </summary>
  Private bRefresh As Boolean = False
  ''' <summary>
  ''' Set by going_exec and cleared by going_man; while set, MainTimerLoop skips polling and
  ''' RotateProbe sends nothing.
  ''' </summary>
  Private bInExecute As Boolean = False
  Private HitCount As Integer
  ''' <summary>
  ''' Starts at -99 so the first polled hit count differs and is sent.
  ''' </summary>
  Private PreviousHitCount As Integer = -99
  Private strCurStatus As String
  Private WithEvents pcdLoopTimer As System.Timers.Timer


  Private bPcdOk As Boolean
  Public Event PCDNotify(ByVal message As String)
  Private WaitForWakeupFlag As Boolean = False     ' SIGNALS WAIT UP TO PCDMIS RUNNING
  Private bWeHavePartProgram As Boolean = False    ' SIGNALS INIT OF PARTPROGRAM
  Private bNotified As Boolean = False             ' SIGNALS / AVOIDS PP_ACTIVE multiple notify

  Private bClosedLastPP As Boolean = False
  ''' <summary>
  ''' Shared and starting True, so the first state with no part program raises PCD_NOPP once.
  ''' </summary>
  Private Shared bLastState As Boolean = True
  ''' <summary>
  ''' Holds the result of IsPcdRunning between calls.
  ''' </summary>
  Private bPCD_Already_Running As Boolean = False
  ''' <summary>
  ''' True only while MsgClp is adding its move command.
  ''' </summary>
  Public bInsertMovePt As Boolean = False

  Private Declare Function IsWindowVisible Lib "user32" (ByVal hwnd As IntPtr) As Integer


  '******************************************** TIMER EVENT
  Public Sub StartLoop(ByVal t As Integer)
    ' Listeners are told PCD_OFF before the first tick, so they start from the off state.
    RaiseEvent PCDNotify("PCD_OFF")
    loopTime = t
    ' AutoReset keeps its default, so Elapsed fires every loopTime ms on a pool thread until
    ' StopLoop.
    pcdLoopTimer = New System.Timers.Timer(loopTime)
    pcdLoopTimer.Enabled = True
  End Sub
  Public Sub StopLoop()
    pcdLoopTimer.Enabled = False
    ' Disabling the timer stops new ticks but not one already running; the pause gives such a tick
    ' time to end.
    Threading.Thread.Sleep(500)
  End Sub

  Public Sub MsgStop()
    Try
      ' The execution window is fetched fresh on every call; without a bound part program the call
      ' throws, and the exception is swallowed.
      MyExecWindow = MyPartProgram.GetExecutionWindow(1)
      MyExecWindow.Stop()
    Catch
    End Try

  End Sub

  Public Sub MsgContinue()
    Try
      MyMachine.PressDone()
      ' CLR tells listeners to clear the message they show.
      RaiseEvent PCDNotify("CLR")
    Catch
    End Try
  End Sub

  Public Sub MsgCancel()
    Try
      MyExecWindow = MyPartProgram.GetExecutionWindow(1)
      MyExecWindow.CancelExecution()
      RaiseEvent PCDNotify("CLR")
    Catch
    End Try
  End Sub
  Public Sub MsgDone()
    Try
      MyMachine.PressDone()
    Catch
    End Try
  End Sub
  Public Sub MsgDel()
    Try
      MyMachine.DeletePoint()
    Catch
    End Try
  End Sub

  Public Sub MsgClp()

    bInsertMovePt = True


    Try
      ' Adds a move-point command at the last readout position, which DROEvent keeps in
      ' lastX/lastY/lastZ as strings; before any readout arrives those strings are Nothing.
      Dim objCommands As pcdlrn_ujb.Commands = MyPartProgram.Commands
      Dim objCmd As pcdlrn_ujb.Command

      objCmd = objCommands.Add(OBTYPE.OB_MOVE_POINT, True)

      objCmd.Marked = True
      objCmd.SetToggleString(1, ENUM_FIELD_TYPES.AUTO_HOME, 0)
      objCmd.SetToggleString(1, ENUM_FIELD_TYPES.MOVE_TYPE, 0)
      objCmd.PutText(lastX, ENUM_FIELD_TYPES.X, 0)
      objCmd.PutText(lastY, ENUM_FIELD_TYPES.Y, 0)
      objCmd.PutText(lastZ, ENUM_FIELD_TYPES.Z, 0)

    Catch
    End Try

    bInsertMovePt = False
  End Sub


  '**************************************************************** REQUEST of REFRESH
  Public Sub RequestRefresh()
    bRefresh = True
  End Sub

  Public Sub ResetRefresh()
    bRefresh = False
  End Sub

  '******************************************************************* ROTATE PROBE
  Public Sub RotateProbe(ByVal A As Double, ByRef B As Double)
    Dim rotAB As pcdlrn_ujb.VariableArray
    Dim rtnAB As pcdlrn_ujb.VariableArray
    Dim params As pcdlrn_ujb.VariableArray
    Dim rtns As pcdlrn_ujb.VariableArray
    Dim nParams As Integer = 2
    Dim cmdNum As Integer

    rtns = MyMachine.GetArray
    rtnAB = MyMachine.GetArray
    params = MyMachine.GetArray
    rotAB = MyMachine.GetArray
    cmdNum = 80 'Set Probe Angle...


    ' The angles go into a two-element array filled at indices 1 and 2, while params stays empty.
    rotAB.SetSize(nParams)
    rotAB.SetValue(1, A)
    rotAB.SetValue(2, B)

    If Not bInExecute Then
      MyMachine.ExecuteCustomCommand(cmdNum, params, rotAB, rtns, rtnAB)
    End If
  End Sub

  '***************************************************************************** FT Panel NOTIFY
  Public Sub FtPanelNotify(ByVal part As pcdlrn_ujb.PartProgram, ByVal dialogId As Integer, ByVal hWnd As Integer, ByVal msg As String, ByVal bt1 As Integer, ByVal bt2 As Integer, ByVal bt3 As Integer, ByVal bt4 As Integer, ByVal bt0 As Integer) Handles AppEvents.PanelNotify


    ' Only panel notices with dialog id 0 are forwarded, with a ";" prefix.
    If dialogId = 0 Then

      swDebugger.Send("PCD_Event: PanelNotify:" + msg)

      RaiseEvent PCDNotify(";" + msg)

    End If
  End Sub
  '*********************************************************************************** EVENT HANDLERS
  'EXECUTION DIALOG ERROR & EXECUTION DIALOG STATUS
  Public Sub ErrorUpdated(ByVal msg As String) Handles AppEvents.ExecuteDialogError

    swDebugger.Send("PCD_Event: ExecuteDialogError:" + msg)

    ' "!" marks execution errors and "#" marks execution status.
    RaiseEvent PCDNotify("!" + msg)
  End Sub
  Public Sub MessageUpdated(ByVal msg As String) Handles AppEvents.ExecuteDialogStatus

    swDebugger.Send("PCD_Event: ExecuteDialogStatus:" + msg)

    RaiseEvent PCDNotify("#" + msg)
  End Sub

  '*************************************************** HANDLES READOUT CHANGE
  Private Sub DROEvent(ByVal x As Double, ByVal y As Double, ByVal z As Double) Handles MyMachine.ReadoutChanged
    ' The Static values persist across calls and start at 0; a readout within 0.01 of the last
    ' sent value on every axis is dropped. Example: last sent (0,0,0), new (0.005,0,0) is dropped,
    ' while (0.02,0,0) sends "X     0.020 Y     0.000 Z     0.000".
    Static prevX, prevY, prevZ As Double

    If (Math.Abs(prevX - x) > 0.01 Or Math.Abs(prevY - y) > 0.01 Or Math.Abs(prevZ - z) > 0.01) Then

      prevX = x : prevY = y : prevZ = z

      ' These strings use plain ToString rather than fformat because MsgClp writes them into a
      ' command.
      lastX = prevX.ToString
      lastY = prevY.ToString
      lastZ = prevZ.ToString

      Dim msg As String = "X " & fformat(x)
      msg &= " Y " & fformat(y)
      msg &= " Z " & fformat(z)
      RaiseEvent PCDNotify(msg)

    End If
  End Sub

  Private Sub going_exec() Handles AppEvents.OnStartExecution

    swDebugger.Send("PCD_Event: OnStartExecution")

    bInExecute = True
    RaiseEvent PCDNotify("EXECUTE")
  End Sub
  Private Sub going_man() Handles AppEvents.OnEndExecution

    swDebugger.Send("PCD_Event: OnEndExecution")

    bInExecute = False
    RaiseEvent PCDNotify("LEARN")
    ' Polling resumes after execution, and the refresh makes the next tick resend angles and hit
    ' count.
    RequestRefresh()
  End Sub
  Public Sub ProgClosed(ByVal P As PartProgram) Handles AppEvents.ProgramClosed
    Dim n As Integer = MyPCDMIS.partPrograms.count

    swDebugger.Send("PCD_Event: Program Closed")

    ' With more than one program open, the pointers are rebound to the one now active; with
    ' exactly one, only bClosedLastPP is set.
    If n > 1 Then
      bWeHavePartProgram = SetPartPointers()
      SignalNoActivePartProgram()
    End If
    If (n = 1) Then
      bClosedLastPP = True
    End If

  End Sub

  Public Sub StatusEvent(ByVal strNewStatus As String) Handles AppEvents.UpdateStatusMessage

    swDebugger.Send("PCD_Event: UpdateStatusMessage:" + strNewStatus)

    ' The status is made exactly 34 characters and then given a leading space. Example: "Ready"
    ' becomes " Ready" followed by 29 spaces, and a 40-character status keeps only its first 34.
    If strNewStatus.Length > 34 Then
      strCurStatus = " " + strNewStatus.Substring(0, 34)
    ElseIf strNewStatus.Length < 34 Then
      strCurStatus = " " + strNewStatus.PadRight(34)
    Else
      strCurStatus = " " + strNewStatus
    End If

    RaiseEvent PCDNotify("S" + strCurStatus)

  End Sub

  '************************************************************** MAIN LOOP MANAGEMENT
  Private Sub MainTimerLoop(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles pcdLoopTimer.Elapsed

    ' Static locals keep their values across ticks; bInner is the re-entry flag.
    Static bInner As Integer = 0
    Static angleChangeTicks As Integer = 0


    ' Atomically changes bInner from 0 to 1; a tick that finds 1 skips entirely, since Elapsed can
    ' fire on another pool thread while an earlier tick still runs.
    If Threading.Interlocked.CompareExchange(bInner, 1, 0) = 0 Then
      ' Cleared in Finally, so a tick that fails (PC-DMIS gone mid-tick) does not stop the loop.
      Try

      If IsPcdRunning() = True Then

        If bPcdOk = False Then
          Threading.Thread.Sleep(2000)
          Try
            ' If attaching fails, bPcdOk stays False, the pointers are cleared below, and the next
            ' tick retries after the same 2 s wait.
            MyPCDMIS = New pcdlrn_ujb.Application()
            AppEvents = MyPCDMIS.ApplicationEvents()
            MyPartProgram = MyPCDMIS.ActivePartProgram()
            bPcdOk = True
          Catch
            bPcdOk = False
          End Try
        End If
        ' On binding, PCD_NOPP is raised only on a change of state, and clearing bNotified lets a
        ' later tick announce PCD_PP_ACTIVE exactly once.
        If bPcdOk = True And bWeHavePartProgram = False Then
          bWeHavePartProgram = SetPartPointers()
          SignalNoActivePartProgram()
          bNotified = False

          If bClosedLastPP Then
            bClosedLastPP = False
          End If
        ElseIf bPcdOk = True And bWeHavePartProgram = True And bNotified = False Then
          bNotified = True
          RaiseEvent PCDNotify("PCD_PP_ACTIVE")
        End If
        If bPcdOk = False Then
          ResetAllPcdPointers()
        End If
      Else
        ResetPcdOk()
      End If

      '*************************************** THERE's A  BUG I cannot solve in PCDLRN: ********************
      ' CLOSING the LAST PART PROGRAM may crash PCD... This is the work around...
      If bPcdOk = True Then
        ' With no programs open, the part pointers are dropped so a later tick rebinds them. With
        ' the application hidden, everything is dropped and the tick blocks for 10 s, during which
        ' other ticks skip.
        Dim n As Integer = MyPCDMIS.PartPrograms.count
        If 0 = n Then
          ResetPartPointers()
        End If
        If (Not MyPCDMIS.Visible) Then

          ResetAllPcdPointers()
          Threading.Thread.Sleep(10000)
        End If
      End If
      '*************************************** THERE's A  BUG I cannot solve in PCDLRN: ********************


      If bPcdOk = True And bWeHavePartProgram = True And bInExecute = False Then

        Try

          Dim temp As String


          DRO = MyPartProgram.GetReadoutWindow(1)
          AAngle = DRO.GetAAngle(1)
          BAngle = DRO.GetBAngle(1)


          temp = "AAngle: " & AAngle & ", PrevA: " & PreviousAAngle & ", BAngle: " & BAngle & ", PrevB: " & PreviousBAngle
          swDebugger.Send("AAngle:" + temp)


          ' An angle change must be seen on six ticks before it is reported; a refresh sets the
          ' counter to 6 so the angles are sent at once. Example: with a 1000 ms loop, a new B
          ' angle is reported about 6 s later.
          If AAngle <> PreviousAAngle Or BAngle <> PreviousBAngle Or bRefresh = True Then
            If bRefresh = True Then angleChangeTicks = 6
            If angleChangeTicks < 5 Then
              angleChangeTicks += 1
            Else
              angleChangeTicks = 0
              PreviousAAngle = AAngle
              PreviousBAngle = BAngle

              RaiseEvent PCDNotify("A" + AAngle.ToString)
              RaiseEvent PCDNotify("B" + BAngle.ToString)

            End If
          End If

          HitCount = DRO.HitCount

          If HitCount <> PreviousHitCount Or bRefresh = True Then
            RaiseEvent PCDNotify("H" + HitCount.ToString)


            PreviousHitCount = HitCount
          End If

          ' Because this runs inside the Try, an exception earlier in the poll leaves bRefresh set
          ' for the next tick.
          ResetRefresh()
        Catch
        End Try
      End If

      Finally
        bInner = 0
      End Try
    End If

  End Sub
  ''' <summary>
  ''' Formats with three decimals in the current culture and left-pads to at least 9 characters.
  ''' Example: 1.5 becomes "    1.500", while -1234.5 gives "-1234.500" with no padding.
  ''' </summary>
  Private Shared Function fformat(ByVal d As Double) As String
    fformat = Format(d, "0.000")
    Do Until fformat.Length >= 9
      fformat = " " & fformat
    Loop
  End Function

  Private Sub ResetPcdOk()

    ' PCD_OFF is raised only on a change from the attached state.
    If bPcdOk = True Then
      RaiseEvent PCDNotify("PCD_OFF")
    End If
    ResetAllPcdPointers()
    WaitForWakeupFlag = True

  End Sub


  '****************************************************************************** LOCK on PCDLRN
  Private Function IsPcdRunning() As Boolean

    ' Counts consecutive checks that found the window visible; it is reset only when no PCDLRN
    ' process is found.
    Static c As Integer = 0
    ' More than one instance of the PCD LRN...?
    Dim myProcess = System.Diagnostics.Process.GetProcessesByName("PCDLRN")

    ' Only the first matching process is examined. A window already marked running but now hidden
    ' is checked twice more, 5 s apart, and PCD_CLOSED is raised only if it stays hidden, so this
    ' call can block for more than 10 s.
    If bPCD_Already_Running AndAlso myProcess.Length > 0 AndAlso Not CBool(IsWindowVisible(myProcess(0).MainWindowHandle)) Then
      Threading.Thread.Sleep(5000)

      myProcess = System.Diagnostics.Process.GetProcessesByName("PCDLRN")
      If myProcess.Length > 0 AndAlso Not CBool(IsWindowVisible(myProcess(0).MainWindowHandle)) Then

        Threading.Thread.Sleep(5000)

        myProcess = System.Diagnostics.Process.GetProcessesByName("PCDLRN")
        If myProcess.Length > 0 AndAlso Not CBool(IsWindowVisible(myProcess(0).MainWindowHandle)) Then

          RaiseEvent PCDNotify("PCD_CLOSED")
          bPCD_Already_Running = False
        End If
      End If

      Threading.Thread.Sleep(250)

    ElseIf myProcess.Length > 0 AndAlso CBool(IsWindowVisible(myProcess(0).MainWindowHandle)) Then
      ' The first ten checks with a visible window return False after 100 ms each; the eleventh
      ' returns True and raises PCD_NOPP once.
      If c < 10 Then
        Threading.Thread.Sleep(100)
        c += 1
        bPCD_Already_Running = False
      Else
        If Not bPCD_Already_Running Then
          RaiseEvent PCDNotify("PCD_NOPP")
        End If
        bPCD_Already_Running = True
      End If
    Else
      c = 0
      bPCD_Already_Running = False
    End If

    IsPcdRunning = bPCD_Already_Running
  End Function

  Private Function SetPartPointers() As Boolean
    SetPartPointers = False

    Try

      ' When there is no active program, the result is False and the other pointers are left
      ' untouched; an exception clears all part pointers.
      MyPartProgram = MyPCDMIS.ActivePartProgram
      If Not (MyPartProgram Is Nothing) Then
        MyMachine = MyPartProgram.ActiveMachine
        DRO = MyPartProgram.GetReadoutWindow(1)
        MyPartProgram.ReadoutEnabled = True
        SetPartPointers = True
      End If
    Catch
      ResetPartPointers()
      SetPartPointers = False
    End Try

  End Function
  Private Sub SignalNoActivePartProgram()
    ' Raises PCD_NOPP only when the state goes from having a program to having none.
    If bWeHavePartProgram = False And bLastState = True Then
      RaiseEvent PCDNotify("PCD_NOPP")
    End If
    bLastState = bWeHavePartProgram
  End Sub

  Private Sub ResetPartPointers()

    DRO = Nothing
    MyMachine = Nothing
    MyPartProgram = Nothing
    MyExecWindow = Nothing
    bWeHavePartProgram = False

  End Sub

  Private Sub ResetAllPcdPointers()

    ResetPartPointers()
    ' Clearing AppEvents unhooks the application events, and bPcdOk = False makes the next running
    ' tick reattach.
    AppEvents = Nothing
    MyPCDMIS = Nothing
    MyPartProgram = Nothing
    bPcdOk = False

  End Sub

End Class
