' Relays between the PCD adapter (PcdSide) and a remote panel reached through TcpSender, and logs
' the traffic to a text box. Panel keys arrive in PanelEvents and become adapter calls or A/B
' angle edits held in ABAngles. Adapter notifications arrive in PcdEvents, where each first
' character picks the tagged panel command (BANNER1, BANNER2, SCREEN, UPDATEAB and others) to
' send. Timer handlers can simulate readouts and drop an A/B selection after ten seconds. Another
' timer closes the form once no process with the utility's name is running.
Imports System.Timers


Imports pcdlrn_ujb

Public Class MainForm
    Private Delegate Sub LogDelegate(ByVal text As String)

    Const INVALID_ANGLE_LIMIT = -9999
    ''' <summary>
    ''' -1 means the screen is not yet known, 1 means learn and 0 means execute, so the first
    ''' setLearnScreen(True) always sends SCREEN:LEARN.
    ''' </summary>
    Dim InLearnScreen As Integer = -1
    ''' <summary>
    ''' Holds the last adapter notification so that repeats can be dropped in PcdEvents.
    ''' </summary>
    Dim PreviousMessage As String

    'Globals
    Private WithEvents TcpSender As TCP_Com
    Private WithEvents PcdSide As PcdAdapter

    Dim ABAngles As New ABcounter()
    ''' <summary>
    ''' Holds the A angle from an "A" notification until the matching "B" notification lets both be
    ''' preset together.
    ''' </summary>
    Dim AAngle As Double

    'Readout Properties
    Dim RO_Interval As Integer = 1000

    ''' <summary>
    ''' The latest status text and the three-wide hit count are joined to form the BANNER2 line.
    ''' </summary>
    Dim strCurStat As String
    Dim strHitCt As String
    Dim strVersion As String

    'Maximum and Minimum angles for the puck
    Dim iMaxA As Integer = INVALID_ANGLE_LIMIT
    Dim iMinA As Integer = INVALID_ANGLE_LIMIT
    Dim iMaxB As Integer = INVALID_ANGLE_LIMIT
    Dim iMinB As Integer = INVALID_ANGLE_LIMIT

    'Maximum And Minimum Flags
    Dim bMaxA As Boolean = False
    Dim bMaxB As Boolean = False
    Dim bMinA As Boolean = False
    Dim bMinB As Boolean = False

    'The Maximum will be plus the Minimum will be minus
    Dim iCurWrist As Integer = 0
    Dim bSimulateReadouts As Boolean = False
    ''' <summary>
    ''' Milliseconds (Ticks / 10000) at the last A/B selection; the readout timer measures the
    ''' selection timeout from it.
    ''' </summary>
    Dim lAngleSelectTime As Long = 0

    Dim strLastBanner2 As String = ""

    ''' <summary>
    ''' Builds a four-digit prefix plus a colon from a counter kept across calls, so after 9999 the
    ''' counter wraps back to 1. For example, the 5th call gives "0005:".
    ''' </summary>
    Private Function GetNextTag() As String
        Static iCtr As Integer = 0
        iCtr += 1
        If (iCtr > 9999) Then iCtr = 1
        GetNextTag = iCtr.ToString("D4") + ":"
    End Function

    '-------------------------------------------------------------
    'Send a tagged message to the panel
    '-------------------------------------------------------------
    Private Sub Send(text As String)
        ' With communications crippled, nothing is sent and the tag counter does not advance.
        If (bCrippleCommunications = False) Then TcpSender.Send(GetNextTag() & text)
    End Sub

    Private Sub MainForm_Activated(sender As System.Object, e As System.EventArgs) Handles Me.Activated
    End Sub

    ''' <summary>
    ''' When True, no TcpSender is ever created, so every direct use of it is guarded by this flag.
    ''' </summary>
    Dim bCrippleCommunications As Boolean = False

    Private Sub MainForm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        'Create a Debugging Object
        swDebugger = New DebugWriter("")

        'Load the Version
        strVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

        'Create the Sockets
        If (bCrippleCommunications = False) Then
            ' Both endpoints use the local loopback address.
            TcpSender = New TCP_Com(2222, "127.0.0.1", 3333)
            TcpSender.Open()
        Else
            Me.Opacity = 100
            Me.ShowInTaskbar = True
        End If

        'Create the PCD adapter and attach its events
        PcdSide = New PcdAdapter()
        ' The panel sender already exists when the adapter loop starts, because PcdEvents calls
        ' Send as soon as notifications arrive.
        PcdSide.StartLoop(200)

        'Initialize the Environment
        PcdSide.RequestRefresh()
    End Sub

    Private Sub rcvError(msg As String) Handles TcpSender.Sock_Error
        LogText("***** " + msg)
    End Sub

    '-------------------------------------------------------------
    'Keys come from the panel
    '-------------------------------------------------------------
    Private Sub PanelEvents(msg As String) Handles TcpSender.DatagramNotify
        ' Any exception is logged instead of escaping the event handler.
        Try
            LogText(msg)

            If (msg = "STOP") Then
                PcdSide.MsgStop()
            ElseIf (msg = "CONTINUE") Then
                PcdSide.MsgContinue()
            ElseIf (msg = "CANCEL") Then
                PcdSide.MsgCancel()
            ElseIf (msg = "DONE") Then
                PcdSide.MsgDone()
            ElseIf (msg = "DEL") Then
                PcdSide.MsgDel()
            ElseIf (msg = "CLP") Then
                PcdSide.MsgClp()
            ElseIf (msg = "ROTATE") Then
                ' The current totals are sent to the adapter, and then the selection is cleared,
                ' so further INCREMENT or DECREMENT keys are ignored until the next SELECTAB.
                Dim a, b As Double
                ABAngles.GetAB(a, b)
                PcdSide.RotateProbe(a, b)
                ABAngles.SelectAB("N")
            ElseIf (msg.StartsWith("SELECTAB:")) Then
                ' Stamps the selection time so that the readout timer can cancel the selection
                ' after 10000 ms.
                lAngleSelectTime = (DateTime.Now.Ticks / 10000)
                ' Substring(9) skips "SELECTAB:", so "SELECTAB:A" gives "A"; any letter other than
                ' A, B or N leaves the selection as it was.
                ABAngles.SelectAB(msg.Substring(9))
                ' The reply carries both totals, for example "UPDATEAB:12.5 -3.0".
                Send("UPDATEAB:" + ABAngles.GetAB())
            ElseIf (msg.StartsWith("INCREMENT:")) Then
                ' "INCREMENT:" and "DECREMENT:" are both ten characters long, so "DECREMENT:0.5"
                ' passes "0.5" and subtracts it.
                ABAngles.Increment(msg.Substring(10))
                Send("UPDATEAB:" + ABAngles.GetAB())
            ElseIf (msg.StartsWith("DECREMENT:")) Then
                ABAngles.Decrement(msg.Substring(10))
                Send("UPDATEAB:" + ABAngles.GetAB())
            End If

        Catch ex As Exception
            LogText("***** " + ex.Message)
        End Try
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The closing messages go out before TcpSender.Close, because after that Send has no open
        ' connection to use.
        Send("SCREEN:LEARN")
        Send("BANNER1: BRIDGE DEAD")
        Send("BANNER2:")

        If (bCrippleCommunications = False) Then TcpSender.Close()
        PcdSide.StopLoop()
    End Sub

    '-------------------------------------------------------------
    'Log an entry to the Text Window
    '-------------------------------------------------------------
    Private Sub LogText(text As String)

        ' InvokeRequired required compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.InvokeRequired Then
            ' Calls from other threads re-run this method on the form's thread through a blocking
            ' Invoke.
            Dim d As New LogDelegate(AddressOf LogText)
            Me.Invoke(d, New Object() {text})
        Else
            ' The newline is written before the text, so each entry begins on its own line.
            TextBox1.Text = TextBox1.Text + Environment.NewLine & text
            TextBox1.Select(TextBox1.TextLength, 0)
            TextBox1.ScrollToCaret()
        End If
    End Sub

    '-------------------------------------------------------------
    'Events come from the Core
    '-------------------------------------------------------------
    Private Sub PcdEvents(msg As String) Handles PcdSide.PCDNotify

        Dim strRawMsg As String
        Dim strDecode As String
        Dim s0 As String

        'If the message is the same as the last one, don't bother
        If (msg = PreviousMessage) Then
            Return
        End If
        PreviousMessage = msg

        ' The first character is a type code and the rest is its payload; for example, "H12" gives
        ' code "H" and payload "12".
        strRawMsg = msg.Substring(1)            'extract the message string
        strDecode = Mid(msg, 1, 1)              'extract the first charactor
        s0 = ""
        Static bMessageSent As Boolean = False

        ' STARTED is sent once, on the first notification that is not a repeat.
        If (bMessageSent = False) Then
            bMessageSent = True
            Send("STARTED")
        End If

        Try
            'Log the event
            LogText(msg)

            'Handle the event
            If (msg = "PCD_ON") Then
                Send("ROI")
                setLearnScreen(True)
                Send("BANNER1: PCDMIS Running OK")
                Send("BANNER2:")
                Return
            ElseIf (msg = "PCD_NOPP") Then
                setLearnScreen(True)
                Send("BANNER1:NO ACTIVE PART PROGRAM")
                Send("BANNER2:")
                Return
            ElseIf (msg = "PCD_CLOSED") Then
                s0 = "V" + strVersion + " NO PCDMIS"
                Send("BANNER1:" + s0)
                Send("BANNER2:")
                Return
            ElseIf (msg = "PCD_OFF") Then
                setLearnScreen(True)
                s0 = "V" + strVersion + " NO PCDMIS"
                Send("BANNER1:" + s0)
                Send("BANNER2:")
                Return
            ElseIf (msg = "PCD_PP_ACTIVE") Then
                setLearnScreen(True)
                Send("BANNER1:PC-DMIS and Part Program Active")
                Send("BANNER2:")
                ' Blocks this handler for 1.5 seconds before asking the adapter to refresh.
                System.Threading.Thread.Sleep(1500)
                PcdSide.RequestRefresh()
                Return
            ElseIf (strDecode = "X") Then
                'We've received readouts
                Send("BANNER1:" + msg)
                Return
            ElseIf (msg = "EXECUTE") Then
                ABAngles.SelectAB("N")
                PcdSide.RequestRefresh()
                Send("BANNER2:")
                setLearnScreen(False)
                Send("UPDATECOMMAND:")
                Send("UPDATEERROR:")
                Return
            ElseIf (msg = "LEARN") Then
                ABAngles.SelectAB("N")
                PcdSide.RequestRefresh()
                setLearnScreen(True)
                Return
            ElseIf (msg = "CLR") Then
                Send("UPDATECOMMAND:")
                Send("UPDATEERROR:")
                Return
            ElseIf (msg = "RESTART") Then
                Send("RESTART:")
                Return
            ElseIf (strDecode = "#") Then
                Send("UPDATECOMMAND:" + strRawMsg)
                Return
            ElseIf (strDecode = "!") Then
                Send("UPDATEERROR:" + strRawMsg)
                Return
            ElseIf (strDecode = "A") Then
                ' The A value is only stored; nothing is shown until the B value arrives.
                AAngle = Double.Parse(strRawMsg)
                Return
            ElseIf (strDecode = "B") Then
                Dim BAngle As Double = Double.Parse(strRawMsg)

                'Increment the AB angles
                ABAngles.Preset(AAngle, BAngle)
                Send("UPDATEAB:" + ABAngles.GetAB())

                ' A missing hit count becomes empty, and the result is right-aligned in 34
                ' columns.
                s0 = If(strHitCt, "").PadLeft(34)
                Send("BANNER2:" + s0)
                Return
            ElseIf (strDecode = ";") Then
                ' Multi-line comments reach the panel as a single line joined with "::".
                ParseComment(strRawMsg, s0)
                Send("SHOWPPCOMMENT:" + s0)
                Return
            ElseIf (strDecode = "H") Then
                ' A hit ends any pending angle selection.
                ABAngles.SelectAB("N")
                PcdSide.RequestRefresh()
                ' Pads to three characters, so "7" becomes "  7".
                strHitCt = strRawMsg.PadLeft(3)
                ' When there is a status, the hit count follows it; otherwise the count stands
                ' alone, right-aligned in 34 columns.
                If (Not String.IsNullOrEmpty(strCurStat)) Then
                    s0 = strCurStat + strHitCt
                Else
                    s0 = strHitCt.PadLeft(34)
                End If
                Send("BANNER2:" + s0)
                Return
            ElseIf (strDecode = "S") Then
                ABAngles.SelectAB("N")
                PcdSide.RequestRefresh()
                strCurStat = strRawMsg
                s0 = strRawMsg + strHitCt
                Send("BANNER2:" + s0)
                Return
            ElseIf (strDecode = "!") Then
                If (bCrippleCommunications = False) Then TcpSender.Send("UPDATEERROR:" + strRawMsg)
            End If

        Catch ex As Exception
            LogText("***** " + ex.Message)
        End Try

    End Sub


    '
    Private Sub ParseComment(sIn As String, ByRef S1 As String)
        Dim astrLines() As String
        Dim iLine As Integer

        S1 = ""
        ' Splits on carriage return and line feed separately, so "a" CRLF "b" yields "a", "" and
        ' "b", which are joined as "a::::b".
        astrLines = sIn.Split(vbCrLf.ToCharArray())     ' Split using line feed
        If (astrLines.Count > 0) Then
            While (iLine < astrLines.Count)
                If (iLine = 0) Then
                    S1 = astrLines(iLine)
                Else
                    S1 = S1 + "::" + astrLines(iLine)
                End If
                iLine += 1
            End While
        End If
    End Sub

    '-------------------------------------------------------------
    'This is used to trap learn screen changes
    '-------------------------------------------------------------
    Private Sub setLearnScreen(bYes As Boolean)
        ' SCREEN commands are sent only when the state changes, so repeated calls with the same
        ' value send nothing.
        If (bYes) Then
            If (InLearnScreen < 1) Then
                Send("SCREEN:LEARN")
                InLearnScreen = 1
            End If
        Else
            ' From the unknown state (-1), a switch to execute sends nothing.
            If (InLearnScreen = 1) Then
                Send("SCREEN:EXECUTE")
                InLearnScreen = 0
            End If
        End If
    End Sub

    '-------------------------------------------------------------
    'Double Click - Clear the Debug text box
    '-------------------------------------------------------------
    Private Sub TextBox1_DoubleClick(sender As Object, e As System.EventArgs) Handles TextBox1.DoubleClick
        TextBox1.Text = ""
    End Sub


    '-------------------------------------------------------------
    'Readout Timer - Let's update some displays
    '-------------------------------------------------------------
    Private Sub tmrReadouts_Tick(sender As System.Object, e As System.EventArgs) Handles tmrReadouts.Tick
        'Do we need to simulate readouts?
        If (bSimulateReadouts = True) Then
            Dim x As Double
            Dim y As Double
            Dim z As Double
            Dim s As String

            Randomize()
            ' Mod 2000 keeps each simulated value below 2000. The text starts with "X ", so
            ' PcdEvents treats it as a readout.
            x = 1234567 / Rnd() Mod 2000
            y = 1234567 / Rnd() Mod 2000
            z = 1234567 / Rnd() Mod 2000

            s = "X " + x.ToString("0.000") + "  Y " + y.ToString("0.000") + "  Z " + z.ToString("0.000")
            PcdEvents(s)
        End If

        'Have we selected A or B?
        Dim iABDir As Integer = ABAngles.GetSelectedAB()
        ' A value above zero means A or B is selected.
        If (iABDir > 0) Then
            Dim lNow As Long = (DateTime.Now.Ticks / 10000)
            Dim s As String = "Now: " & lNow & "  Selected: " & lAngleSelectTime & "  Diff: " & (lNow - lAngleSelectTime)
            swDebugger.Send(s)

            ' More than 10000 ms after the last selection, the selection is cleared and BANNER2
            ' goes back to status plus hit count. INCREMENT and DECREMENT do not restart this
            ' count.
            If ((lNow - lAngleSelectTime) > 10000) Then
                Dim s2 As String
                ABAngles.SelectAB("N")
                PcdSide.RequestRefresh()
                s2 = strCurStat + strHitCt
                Send("BANNER2:" + s2)
            End If
        End If
    End Sub

    '-------------------------------------------------------------
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        lAngleSelectTime = (DateTime.Now.Ticks / 10000)
        ' Selects B locally with a fresh timestamp, but sends no UPDATEAB to the panel.
        ABAngles.SelectAB("B")
    End Sub

    Private Sub tmrUJB_Util_Tick(sender As System.Object, e As System.EventArgs) Handles tmrUJB_Util.Tick
        Dim procUtil() As Process = Process.GetProcessesByName("PCD_UJB_Util")
        ' GetUpperBound(0) is -1 when no process with that name exists. The timer is disabled so
        ' that Close is requested only once.
        If procUtil.GetUpperBound(0) < 0 Then
            System.Threading.Thread.Sleep(1000)
            tmrUJB_Util.Enabled = False
            Me.Close()
        End If
    End Sub
End Class
