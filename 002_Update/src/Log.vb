''' <summary>
''' Appends exception details to a per-day log file under the application's Log folder, using a
''' single shared instance that is created when the type loads and recreated if it is ever Nothing.
''' Each entry holds a timestamp, the message and the stack trace, and a failure while writing goes
''' to the console instead.
''' </summary>
Public Class Log

    Private Shared instance As Log = New Log

    Sub New()
    End Sub

    Public Shared Sub writeLog(ByVal e As Exception)
        If instance Is Nothing Then
            instance = New Log
        End If
        instance._writeLog(e)
    End Sub

    Sub _writeLog(ByVal e As Exception)
        ' The lock is on the one shared instance, so entries from concurrent callers do not
        ' interleave in the file.
        SyncLock (Me)
            Dim sw As System.IO.StreamWriter = Nothing
            Try
                Dim logName As String = System.Windows.Forms.Application.StartupPath & "\Log\updateLog_" & DateTime.Now.ToString("yyyy-MM-dd") & ".log"
                sw = New System.IO.StreamWriter(logName, True, System.Text.Encoding.GetEncoding("gb2312"))
                sw.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                sw.WriteLine(e.Message)
                sw.WriteLine(e.StackTrace)
                sw.Flush()
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Console.WriteLine(ex.StackTrace)
            Finally
                If Not sw Is Nothing Then
                    sw.Close()
                End If
            End Try
        End SyncLock
    End Sub

End Class
