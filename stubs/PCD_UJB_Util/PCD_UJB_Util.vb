' Stand-in for PCD_UJB_Util, whose process the bridge watches: it closes itself once no process of
' that name runs. This one only runs until it is stopped. Run it through a copy of the mono
' executable named PCD_UJB_Util, so that its process has that name.
Module PCD_UJB_Util
    Sub Main()
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
