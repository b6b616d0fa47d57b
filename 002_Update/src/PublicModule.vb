''' <summary>
''' Provides shared helpers for an updater: reading and writing INI files through the Win32 profile
''' API, downloading files into the tmp folder, and plumbing for asynchronous HTTP requests.
''' RequestState carries a request into RespCallback, which stores the response on it. If the
''' request fails with a WebException, the callback stores an ErrResponce instead, so callers can
''' check the response type rather than catch. TimeoutCallback aborts a request whose wait timed
''' out.
''' </summary>
Module PublicModule

    Public Const timeOut As Integer = 5000

    Public Class RequestState
        '用于返回异步请求的数据
        Public request As System.Net.HttpWebRequest
        Public response As System.Net.WebResponse
    End Class

    Public Class ErrResponce
        Inherits System.Net.WebResponse
        Public Sub New()
            MyBase.New()
        End Sub
    End Class

    Public g_version As String = ""
    Public g_uip As String = ""
    Public g_uport As String = ""
    Public gx_url As String = ""

    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal lpAppName As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function timeGetTime Lib "winmm.dll" () As Long

    Public Function GetINI(ByVal Section As String, ByVal AppName As String, ByVal lpDefault As String, ByVal FileName As String) As String
        Dim temp As String = ""
        ' LSet pads the buffer to 256 spaces for the API to overwrite.
        temp = LSet(temp, 256)
        GetPrivateProfileString(Section, AppName, lpDefault, temp, Len(temp), FileName)
        ' InStr is 1-based, so subtracting 1 keeps only the text before the null; for "abc" the
        ' null is at 4 and Left returns 3 characters.
        Return Left(temp, InStr(temp, Chr(0)) - 1)
    End Function

    Public Function WriteINI(ByVal Section As String, ByVal AppName As String, ByVal lpDefault As String, ByVal FileName As String) As Long
        Return WritePrivateProfileString(Section, AppName, lpDefault, FileName)
    End Function

    Public Function GetIniValues(ByVal Section As String, ByVal FileName As String) As Dictionary(Of String, String)
        Dim results As New Dictionary(Of String, String)
        Dim value As String = ""
        ' The section comes back as key=value entries separated by nulls, followed by leftover
        ' padding.
        value = value.PadLeft(32700)
        GetPrivateProfileSection(Section, value, Len(value), FileName)
        Dim pairs() As String = value.Split(vbNullChar)
        For Each pair As String In pairs
            If Not pair.StartsWith("#") Then
                Dim kvs() As String = pair.Split("=")
                ' Only pieces with exactly one = are kept, which drops values containing = and the
                ' padding piece; a repeated key makes Add throw.
                If kvs.Length = 2 Then
                    results.Add(kvs(0), kvs(1))
                End If
            End If
        Next
        Return results
    End Function

    Public Function getResult(ByVal str As String) As String
        ' Strips the wrapper from a reply such as {Result:OK}, leaving OK; the {Reslut: form is
        ' accepted too, and every } is removed.
        Return str.Replace("{Result:", "").Replace("{Reslut:", "").Replace("}", "")
    End Function

    Private Sub TimeoutCallback(ByVal [state] As Object, ByVal timedOut As Boolean)
        If timedOut Then
            ' state must be the HttpWebRequest itself, not a RequestState.
            Dim request As System.Net.HttpWebRequest = CType([state], System.Net.HttpWebRequest)
            If request IsNot Nothing Then
                request.Abort()
            End If
        End If
    End Sub


    Public Function DownLoad(ByVal url As String, ByVal fileVer As String) As String
        Try
            Dim tmpPos As Integer = InStrRev(url, "/")
            Dim fileName As String = url.Substring(tmpPos, url.Length - tmpPos)
            Dim client As New System.Net.WebClient()
            client.DownloadFile(url, System.Windows.Forms.Application.StartupPath & "\tmp\" & fileName)
            Return "OK"
        Catch ex As Exception
            Log.writeLog(ex)
            Console.WriteLine(ex.ToString())
            Return "ERR"
        End Try
    End Function

    Private Sub RespCallback(ByVal asynchronousResult As System.IAsyncResult)
        '异步请求的回调函数
        ' State of request is asynchronous.
        Dim myRequestState As RequestState = CType(asynchronousResult.AsyncState, RequestState)
        Try
            Dim myHttpWebRequest As System.Net.HttpWebRequest = myRequestState.request
            ' An aborted request also ends here with a WebException.
            myRequestState.response = CType(myHttpWebRequest.EndGetResponse(asynchronousResult), System.Net.HttpWebResponse)
        Catch ex As System.Net.WebException
            Log.writeLog(ex)
            myRequestState.response = New ErrResponce()
        End Try

    End Sub

End Module
