Imports Xunit

''' <summary>
''' The bridge with the PCDLRN stand-in running and part program P1 open.
''' </summary>
Public Class Machine
    Inherits Bridge

    ''' <summary>
    ''' IClassFixture builds this once for all of MachineTests, and waiting for the active banner
    ''' means each test starts with PC-DMIS seen and P1 active.
    ''' </summary>
    Public Sub New()
        StartPcdmis()
        Pcd.Type("open P1")
        Panel.WaitFor("BANNER1:PC-DMIS and Part Program Active")
    End Sub
End Class

Public Class MachineTests
    Implements IClassFixture(Of Machine)

    ''' <summary>
    ''' These are shared by every test, and so are their Seen positions. A WaitFor only finds lines
    ''' after the last match of any earlier test, and angles, hits and status carry over between
    ''' tests.
    ''' </summary>
    Private ReadOnly Panel, Pcd, Program As Running

    Public Sub New(machine As Machine)
        Panel = machine.Panel
        Pcd = machine.Pcd
        Program = machine.Program
    End Sub

    <Fact>
    Public Sub AnglesAndHits_ReachThePanel()
        Pcd.Type("angles 30 -90")
        Panel.WaitFor("UPDATEAB:30.0 -90.0")
        Pcd.Type("hits 3")
        Panel.WaitFor("BANNER2:*  3")
    End Sub

    <Fact>
    Public Sub Status_GoesToBanner2WithTheHits()
        Pcd.Type("hits 4", "status Probing")
        ' The stub passes Probing as the status text. The expected banner pads " Probing" to 35
        ' characters (27 spaces after its 8), then shows the hits as "  4".
        Panel.WaitFor("BANNER2:" & " Probing".PadRight(35) & "  4")
    End Sub

    <Fact>
    Public Sub Position_GoesToBanner1()
        Pcd.Type("move 10 20 30")
        ' The stub raises ReadoutChanged only while ReadoutEnabled is set, so this banner shows
        ' the bridge enabled the readout on P1. Each coordinate fills 10 characters with three
        ' decimals.
        Panel.WaitFor("BANNER1:X    10.000 Y    20.000 Z    30.000")
    End Sub

    <Fact>
    Public Sub Execution_SwitchesScreensAndShowsDialogTexts()
        Pcd.Type("execute", "error E1", "message M1", "end")
        Panel.WaitFor("SCREEN:EXECUTE")
        Panel.WaitFor("UPDATEERROR:E1")
        Panel.WaitFor("UPDATECOMMAND:M1")
        Panel.WaitFor("SCREEN:LEARN")
        Program.WaitFor("PCD_Event: OnEndExecution")
    End Sub

    <Fact>
    Public Sub Comment_ShowsItsLines()
        Pcd.Type("comment a\nb")
        Panel.WaitFor("SHOWPPCOMMENT:a::b")
    End Sub

    <Fact>
    Public Sub Keys_SelectIncrementAndDecrementAJoint()
        Pcd.Type("angles 11 22")
        Panel.WaitFor("UPDATEAB:11.0 22.0")
        ' Selected A goes from 11 to 16 to 13.5. INCREMENT:abc and UNKNOWN must not block the last
        ' INCREMENT:1, which gives 14.5.
        Panel.Type("SELECTAB:A", "INCREMENT:5", "DECREMENT:2.5", "INCREMENT:abc", "UNKNOWN", "INCREMENT:1")
        Panel.WaitFor("UPDATEAB:11.0 22.0")
        Panel.WaitFor("UPDATEAB:16.0 22.0")
        Panel.WaitFor("UPDATEAB:13.5 22.0")
        Panel.WaitFor("UPDATEAB:14.5 22.0")
    End Sub

    <Fact>
    Public Sub Selection_LapsesAfter10s()
        Pcd.Type("hits 5", "status Lapse")
        Panel.WaitFor("BANNER2: Lapse*  5")
        Panel.Type("SELECTAB:B")
        Panel.WaitFor("UPDATEAB:*")
        ' Timed from the selection's update, so the status banner must return 9 to 12 s later.
        Dim selected As Date = Now
        Panel.WaitFor("BANNER2: Lapse*  5")
        Assert.InRange((Now - selected).TotalSeconds, 9, 12)
    End Sub

    <Fact>
    Public Sub Rotate_SetsTheProbeAngleInPcdmis()
        Pcd.Type("angles 40 50")
        Panel.WaitFor("UPDATEAB:40.0 50.0")
        Panel.Type("SELECTAB:A", "INCREMENT:7", "ROTATE")
        ' Empty VariableArrays print as (), and values holds A as 40+7 and B unchanged at 50. The
        ' stub stores these as its angles, which the panel then shows.
        Pcd.WaitFor("ExecuteCustomCommand 80 () (47 50) () ()")
        Panel.WaitFor("UPDATEAB:47.0 50.0")
        Panel.WaitFor("UPDATEAB:47.0 50.0")
    End Sub

    <Fact>
    Public Sub Keys_ReachPcdmis()
        Pcd.Type("error E2", "message M2")
        Panel.WaitFor("UPDATECOMMAND:M2")
        Panel.Type("STOP", "CONTINUE")
        Pcd.WaitFor("Stop")
        Pcd.WaitFor("PressDone")
        Panel.WaitFor("UPDATECOMMAND:")
        Panel.WaitFor("UPDATEERROR:")
        Pcd.Type("error E3")
        Panel.WaitFor("UPDATEERROR:E3")
        Panel.Type("CANCEL", "DONE", "DEL")
        Pcd.WaitFor("CancelExecution")
        Panel.WaitFor("UPDATEERROR:")
        Pcd.WaitFor("PressDone")
        Pcd.WaitFor("DeletePoint")
    End Sub

    <Fact>
    Public Sub Clp_AddsAMovePointWhereTheMachineIs()
        Pcd.Type("move 1 2 3")
        Panel.WaitFor("BANNER1:X     1.000 Y     2.000 Z     3.000")
        Panel.Type("CLP")
        ' CLP adds a move point and writes the readout position 1, 2, 3 into its X, Y and Z
        ' fields.
        Pcd.WaitFor("Commands.Add OB_MOVE_POINT True")
        Pcd.WaitFor("PutText 1 X 0")
        Pcd.WaitFor("PutText 2 Y 0")
        Pcd.WaitFor("PutText 3 Z 0")
    End Sub
End Class
