Imports System.Text

''' <summary>
''' The updater's work through its own code: the hand-off file the main program writes, the
''' downloads into tmp\, the move over the old files, the progress lines, and the error log.
''' </summary>
Public Class UpdateTests
    Implements IDisposable

    ''' <summary>
    ''' Tests use the folder that holds the test binaries. Collection parallelization is switched
    ''' off in TestHost, so setting the process-wide current directory per test does not race.
    ''' </summary>
    Private ReadOnly bin As String = Application.StartupPath
    ''' <summary>
    ''' The name carries today's date as yyyy-MM-dd, so only a file written today is the one the
    ''' updater is expected to find.
    ''' </summary>
    Private ReadOnly handOff As String = Path.Combine(bin, "update_" & Date.Now.ToString("yyyy-MM-dd") & ".log")

    Public Sub New()
        Directory.SetCurrentDirectory(bin)   ' as the updater runs: beside its files
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' These are the files any test may leave behind. File.Delete does not throw when a file is
        ' absent, so no existence check is needed.
        For Each f As String In {handOff, Path.Combine(bin, "a.txt"), Path.Combine(bin, "started.txt")}
            File.Delete(f)
        Next
        ' Directory.Delete throws on a missing folder, hence the check. True removes the contents
        ' as well.
        For Each d As String In {"tmp", "Log"}
            If Directory.Exists(Path.Combine(bin, d)) Then Directory.Delete(Path.Combine(bin, d), True)
        Next
    End Sub

    ''' <summary>Writes today's hand-off file as the main program does: version@url#ver@url#ver.</summary>
    Private Sub WriteHandOff(ParamArray urls() As String)
        File.WriteAllText(handOff, "1.0.3.0" & String.Concat(urls.Select(Function(u) "@" & u & "#1.0.3.0")), Encoding.GetEncoding("gb2312"))
    End Sub

    Private Shared Function Run(form As Global.Update.Update) As List(Of String)
        ' Calls the form's private updateFiles while Answering closes every modal box it shows.
        ' The box texts come back in order.
        Return Answering(Sub() CallPrivate(form, "updateFiles"))
    End Function

    <Fact>
    Public Sub UpdateDownloadsEachFileAndPutsItOverTheOldOne()
        ' The server sends this text as UTF-8. The Chinese content checks that bytes survive the
        ' download and the move unchanged.
        Served("/update/a.txt") = "新版本 a"
        File.WriteAllText(Path.Combine(bin, "a.txt"), "old")
        Dim url As String = BaseUrl & "/update/a.txt"
        WriteHandOff(url)
        Using form As New Global.Update.Update()
            Dim boxes As List(Of String) = Run(form)
            Dim msgs As List(Of String) = GetField(form, "msgList")

            Assert.Empty(boxes)
            Assert.Equal("新版本 a", File.ReadAllText(Path.Combine(bin, "a.txt")))
            ' The move must leave nothing behind in tmp.
            Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(bin, "tmp")))
            Assert.Contains("开始下载文件：" & url & "..." & vbCrLf, msgs)
            Assert.Contains("文件" & url & "下载完成！" & vbCrLf, msgs)
            Assert.Equal("更新完成...", msgs.Last())
            Assert.True(GetField(form, "updateDone"))
        End Using
    End Sub

    ''' <summary>No hand-off file, or a download that fails: each says so and starts the old program.</summary>
    <Theory>
    <InlineData(Nothing, "无可更新文件！", Nothing)>
    <InlineData("missing.txt", "文件{0}下载失败！", "(404)")>
    Public Sub FailedUpdateSaysSoAndStartsTheOldProgram(listed As String, said As String, logged As String)
        ' For the Nothing row no hand-off file is written, so the updater has nothing to update.
        If listed IsNot Nothing Then WriteHandOff(BaseUrl & "/update/" & listed)
        Directory.CreateDirectory(Path.Combine(bin, "Log"))
        Using form As New Global.Update.Update()
            Dim boxes As List(Of String) = Run(form)
            Dim msgs As List(Of String) = GetField(form, "msgList")

            Assert.Equal({"更新失败，即将启动主程序。"}, boxes)
            ' For the Nothing row the message has no {0}, so String.Format ignores the URL
            ' argument.
            Assert.Contains(String.Format(said, BaseUrl & "/update/" & listed) & vbCrLf, msgs)
            If listed IsNot Nothing Then Assert.Contains("更新失败！" & vbCrLf, msgs)
            Assert.DoesNotContain("更新完成...", msgs)
            Assert.False(GetField(form, "updateDone"))
            If logged IsNot Nothing Then
                Dim logFile As String = Path.Combine(bin, "Log", "updateLog_" & Date.Now.ToString("yyyy-MM-dd") & ".log")
                ' The error log is read as gb2312 and must hold the 404 from the failed request.
                Assert.Contains(logged, File.ReadAllText(logFile, Encoding.GetEncoding("gb2312")))
            End If
            Dim started As String = Path.Combine(bin, "started.txt")    ' written by the stand-in 我帮开票.exe
            ' Polls up to 100 times at 50 ms, about 5 seconds, for the launched program to create
            ' its marker file.
            For i As Integer = 1 To 100
                If File.Exists(started) Then Exit For
                Threading.Thread.Sleep(50)
            Next
            Assert.True(File.Exists(started))
        End Using
    End Sub

    <Fact>
    Public Sub FileThatCannotBePutInPlace_SaysTheUpdateFailed()
        Served("/update/Log") = "新版本 Log"
        WriteHandOff(BaseUrl & "/update/Log")
        ' Because a folder named Log already exists in bin, the downloaded file named Log cannot
        ' be moved there.
        Directory.CreateDirectory(Path.Combine(bin, "Log"))          ' a folder of that name stands there
        Using form As New Global.Update.Update()
            Dim boxes As List(Of String) = Run(form)
            Dim msgs As List(Of String) = GetField(form, "msgList")

            Assert.Equal({"更新失败，请手动启动主程序！"}, boxes)
            Assert.Equal("更新失败！" & vbCrLf, msgs.Last())
            Assert.False(GetField(form, "updateDone"))
        End Using
    End Sub

    <Fact>
    Public Sub TimerShowsEachQueuedLineOnceInOrder()
        Using form As New Global.Update.Update()
            Dim msgs As List(Of String) = GetField(form, "msgList")
            msgs.Add("one" & vbCrLf)
            msgs.Add("two" & vbCrLf)
            ' Calls the tick handler directly instead of waiting on the form's timer. The final
            ' assertion requires each queued line to show up once and in order, so the extra tick
            ' below must add nothing.
            CallPrivate(form, "Timer1_Tick", form, EventArgs.Empty)
            msgs.Add("three" & vbCrLf)
            CallPrivate(form, "Timer1_Tick", form, EventArgs.Empty)
            CallPrivate(form, "Timer1_Tick", form, EventArgs.Empty)

            ' Line breaks are mapped to "|" so the check holds whether the box stores CRLF or LF.
            Assert.Equal("one|two|three|", form.tb_info.Text.Replace(vbCrLf, "|").Replace(vbLf, "|"))
        End Using
    End Sub

End Class
