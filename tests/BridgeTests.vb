Imports Xunit

Public Class BridgeTests
    Implements IDisposable

    Private ReadOnly Bridge As New Bridge()
    ''' <summary>
    ''' The banner carries the bridge assembly's version, so the expected text follows each build.
    ''' </summary>
    Private ReadOnly NoPcdmis As String = "BANNER1:V" & GetType(UjbBridge.MainForm).Assembly.GetName().Version.ToString() & " NO PCDMIS"

    <Fact>
    Public Sub Start_TellsThePanelThatPcdmisIsOff()
        Bridge.Panel.WaitFor("BANNER2:")
        ' Lines keeps all the panel printed, so its first four messages must arrive in exactly
        ' this order, numbered 0001 to 0004.
        Assert.Equal({"0001:STARTED", "0002:SCREEN:LEARN", "0003:" & NoPcdmis, "0004:BANNER2:"}, Bridge.Panel.Lines.Take(4))
    End Sub

    <Fact>
    Public Sub StateBanners_FollowPcdmisAndItsPartProgram()
        Bridge.Panel.WaitFor(NoPcdmis)
        Bridge.StartPcdmis()
        Bridge.Panel.WaitFor("BANNER1:NO ACTIVE PART PROGRAM")
        Bridge.Pcd.Type("open P1")
        Bridge.Panel.WaitFor("BANNER1:PC-DMIS and Part Program Active")
        ' Hidden once the poll is steady again, after the refresh that PC-DMIS and Part Program Active asks for.
        Bridge.Panel.WaitFor("UPDATEAB:*")
        Bridge.Pcd.Type("hits 7")
        Bridge.Panel.WaitFor("BANNER2:*  7")
        Bridge.Pcd.Type("hide")
        Bridge.Panel.WaitFor(NoPcdmis)
        Bridge.Pcd.Type("show")
        Bridge.Panel.WaitFor("BANNER1:PC-DMIS and Part Program Active")
        Bridge.Pcd.Type("close")
        Bridge.Panel.WaitFor("BANNER1:NO ACTIVE PART PROGRAM")
        Bridge.Pcd.Dispose()
        Bridge.Panel.WaitFor(NoPcdmis)
    End Sub

    <Fact>
    Public Sub Shutdown_WhenPcdUjbUtilStops()
        Bridge.Panel.WaitFor("BANNER2:")
        Bridge.Util.Dispose()
        Bridge.Panel.WaitFor("SCREEN:LEARN")
        Bridge.Panel.WaitFor("BANNER1: BRIDGE DEAD")
        Bridge.Panel.WaitFor("BANNER2:")
        ' True only if the bridge exits within 10 s.
        Assert.True(Bridge.Program.HasExited())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Bridge.Dispose()
    End Sub
End Class
