Imports System.Xml
Imports System.IO


Public Class Update

    ''' <summary>
    ''' Progress messages queued by the worker thread and shown in order by the timer; entries are
    ''' only ever added, so an index keeps pointing at the same message.
    ''' </summary>
    Private msgList As New List(Of String)
    ''' <summary>
    ''' Index of the last message already written to tb_info; -1 means nothing has been shown yet.
    ''' </summary>
    Private curMsg As Integer = -1
    ''' <summary>
    ''' Set by the worker after all files have been moved into place; Timer1_Tick checks it to
    ''' relaunch the main program.
    ''' </summary>
    Private updateDone As Boolean = False

    ''' <summary>
    ''' The timer starts before the worker, so messages appear as soon as they are queued while the
    ''' update runs off the UI thread.
    ''' </summary>
    Private Sub Update_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Timer1.Start()
        Dim updateTh As New Threading.Thread(AddressOf updateFiles)
        updateTh.Start()
    End Sub

    ''' <summary>
    ''' Reads the update list from today's log file and clears the tmp folder. It then downloads
    ''' each listed file, stops running copies of the main program and moves the downloads over the
    ''' old files.
    ''' </summary>
    Private Sub updateFiles()
        Dim updateInfo As String = ""
        Dim reader As StreamReader = Nothing
        Try
            Threading.Thread.Sleep(2000)

            msgList.Add("正在获取版本及文件列表..." + vbCrLf)

            Dim curDir As String = Directory.GetCurrentDirectory()
            ' The name comes from today's date, giving update_yyyy-MM-dd.log in the working
            ' directory; if the file can't be read, updateInfo stays empty.
            Dim logFile As String = curDir + "\update_" + Date.Now.ToString("yyyy-MM-dd") + ".log"
            reader = New StreamReader(logFile, System.Text.Encoding.GetEncoding("gb2312"))
            updateInfo = reader.ReadToEnd

        Catch ex As Exception
            Log.writeLog(ex)
            Console.WriteLine(ex.Message)
            Console.WriteLine(ex.StackTrace)

        Finally
            ' reader is still Nothing when opening the file failed, so Close runs only on a reader
            ' that was created.
            If (reader IsNot Nothing) Then
                reader.Close()
            End If
        End Try

        msgList.Add(updateInfo + vbCrLf)

        Dim curDirectory As String
        Dim updateList() As String
        Dim newDownList() As String
        Dim processList() As Process
        Dim proc As Process
        Dim currentVersion As String
        Dim updateFile As String
        Dim newVersion As String
        Dim result As String
        Dim updatePath As String
        Dim newFile As String
        Try
            curDirectory = Directory.GetCurrentDirectory() + "\"

            updatePath = curDirectory + "tmp"
            ' Files left over from an earlier run are deleted, so only this run's downloads get
            ' applied.
            If Directory.Exists(updatePath) Then
                Dim files() As String = Directory.GetFiles(updatePath)
                For Each newFile In files
                    File.Delete(newFile)
                Next
            Else
                Directory.CreateDirectory(updatePath)
            End If

            updateList = updateInfo.Split("@"c)
            If updateList.Length < 2 Then
                msgList.Add("无可更新文件！" + vbCrLf)
                MsgBox("更新失败，即将启动主程序。", , "提示")
                Diagnostics.Process.Start(Path.Combine(Directory.GetCurrentDirectory(), "我帮开票.exe"))
                Application.Exit()
                Exit Sub
            End If

            currentVersion = updateList(0)

            msgList.Add("当前版本：" & currentVersion & vbCrLf)
            For Each updateFile In updateList
                Application.DoEvents()

                ' Skips blank entries, such as one made by a trailing '@', and any entry equal to
                ' the version string.
                If updateFile <> "" And updateFile <> currentVersion Then
                    newDownList = updateFile.Split("#"c)

                    ' Entries without exactly one '#' are passed over without any message.
                    If newDownList.Length = 2 Then
                        newFile = newDownList(0)
                        newVersion = newDownList(1)
                        msgList.Add("开始下载文件：" & newFile & "..." & vbCrLf)
                        ' Only "OK" and "ERR" are handled; any other result is neither reported
                        ' nor treated as failure.
                        result = DownLoad(newFile, newVersion)
                        If result = "OK" Then
                            msgList.Add("文件" & newFile & "下载完成！" & vbCrLf)
                        ElseIf result = "ERR" Then
                            msgList.Add("文件" & newFile & "下载失败！" & vbCrLf)
                            msgList.Add("更新失败！" & vbCrLf)
                            MsgBox("更新失败，即将启动主程序。", , "提示")
                            Diagnostics.Process.Start(Path.Combine(Directory.GetCurrentDirectory(), "我帮开票.exe"))
                            Application.Exit()
                            Exit Sub
                        End If

                    End If
                End If
            Next

            msgList.Add("正在检测系统运行状态..." + vbCrLf)
            ' Running copies of the main program are killed and waited on, so their files can be
            ' replaced.
            processList = Process.GetProcessesByName("我帮开票")
            For Each proc In processList
                Application.DoEvents()
                msgList.Add("正在终止线程 PID:" & proc.Id & " ..." & vbCrLf)
                proc.Kill()
                proc.WaitForExit()
            Next

            Threading.Thread.Sleep(500)
            msgList.Add("正在应用更新文件..." + vbCrLf)
            Dim newFiles() As String = Directory.GetFiles(updatePath)
            For Each newFile In newFiles
                Application.DoEvents()
                ' The old copy is deleted first because File.Move throws when the target already
                ' exists.
                File.Delete(curDirectory + Path.GetFileName(newFile))
                File.Move(newFile, curDirectory + Path.GetFileName(newFile))
            Next

            msgList.Add("更新完成...")
            updateDone = True

        Catch ex As Exception
            Log.writeLog(ex)
            msgList.Add("更新失败！" & vbCrLf)
            MsgBox("更新失败，请手动启动主程序！", MsgBoxStyle.OkOnly, "提示")
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Each unshown message is appended and curMsg advances per item. For example, with count 5 and
    ''' curMsg 2, indexes 3 and 4 are appended and curMsg ends at 4.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try
            Dim count As Integer = msgList.Count
            If count - 1 > curMsg Then
                Dim index As Integer = 0
                For index = curMsg + 1 To count - 1
                    tb_info.AppendText(msgList(index))
                    curMsg = index
                Next
            End If

            If updateDone Then
                ' Stopping first keeps ticks that arrive while the modal box is open from showing
                ' it again and relaunching twice.
                Timer1.Stop()
                MsgBox("更新完成，即将启动主程序...", MsgBoxStyle.OkOnly, "提示")
                Diagnostics.Process.Start(Path.Combine(Directory.GetCurrentDirectory(), "我帮开票.exe"))
                Application.Exit()
            End If

        Catch ex As Exception
            MsgBox("更新完成，请手动启动主程序！", MsgBoxStyle.OkOnly, "提示")
        End Try
    End Sub

    Private xmlDoc As XmlDocument
    ''' <summary>
    ''' Loads AppConfig.xml from the working directory into the globals g_version, g_uip and
    ''' g_uport, and keeps xmlDoc for SaveCfg.
    ''' </summary>
    Private Function ReadCfg() As Boolean
        Try
            xmlDoc = New XmlDocument()
            Dim xfDir As String = Directory.GetCurrentDirectory() + "\AppConfig.xml"

            xmlDoc.Load(xfDir)

            Dim headele As XmlElement = xmlDoc.DocumentElement
            g_version = headele.SelectSingleNode("//Root//SysVersion").InnerText
            g_uip = headele.SelectSingleNode("//Root//UIP").InnerText
            g_uport = headele.SelectSingleNode("//Root//UPORT").InnerText

        Catch ex As Exception
            MsgBox("错误" + ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Works on the document kept by ReadCfg, so ReadCfg must run first; it writes ver into
    ''' SysVersion and saves the file in place.
    ''' </summary>
    Private Sub SaveCfg(ver As String)
        Try
            Dim xfDir As String = Directory.GetCurrentDirectory() + "\AppConfig.xml"

            Dim headele As XmlElement = xmlDoc.DocumentElement

            Dim xn As XmlNode = headele.SelectSingleNode("//Root//SysVersion")
            xn.InnerText = ver

            xmlDoc.Save(xfDir)
        Catch ex As Exception
            MsgBox("错误" + ex.ToString)
        End Try
    End Sub


End Class
