Imports System.IO

''' <summary>
''' The run log. AddQuery appends one line, the time and the text, to BatchShipmentThread.log beside
''' the library; batches on other threads write to the same file.
''' </summary>
Public Class UPS_Process
    Private Shared ReadOnly logLock As New Object

    Public Shared Sub AddQuery(text As String)
        SyncLock logLock
            File.AppendAllText(Path.Combine(AppContext.BaseDirectory, "BatchShipmentThread.log"),
                               Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & text.Replace(vbCr, " ").Replace(vbLf, " ") & vbNewLine)
        End SyncLock
    End Sub
End Class
