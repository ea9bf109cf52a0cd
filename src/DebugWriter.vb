''' <summary>
''' Writes each text as one line to the file at path, or to standard output when path is empty.
''' Several threads send.
''' </summary>
Public Class DebugWriter
    Private strPath As String

    Public Sub New(path As String)
        strPath = path
    End Sub

    Public Sub Send(text As String)
        SyncLock Me
            If (strPath = "") Then
                Console.WriteLine(text)
            Else
                IO.File.AppendAllText(strPath, text + Environment.NewLine)
            End If
        End SyncLock
    End Sub
End Class
