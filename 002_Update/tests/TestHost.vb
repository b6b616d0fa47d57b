Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the bin folder as working directory (as the updater runs), a file
''' server on 127.0.0.1, reflection on the form's private members, and answering modal boxes.
''' </summary>
Module TestHost

    ''' <summary>Files the server hands out, by path ("/update/a.txt"); any other path is a 404.</summary>
    Public ReadOnly Served As New Dictionary(Of String, String)
    Public ReadOnly BaseUrl As String = StartServer()

    Private Function StartServer() As String
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim serve As New Thread(
            Sub()
                While True
                    Dim ctx As HttpListenerContext = listener.GetContext()
                    Dim body As String = Nothing
                    If Served.TryGetValue(ctx.Request.Url.AbsolutePath, body) Then
                        Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(body)
                        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                    Else
                        ctx.Response.StatusCode = 404
                    End If
                    ctx.Response.Close()
                End While
            End Sub)
        serve.IsBackground = True
        serve.Start()
        Return "http://127.0.0.1:" & port
    End Function

    Public Function GetField(o As Object, name As String) As Object
        Return o.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(o)
    End Function

    Public Sub CallPrivate(o As Object, name As String, ParamArray args() As Object)
        o.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(o, args)
    End Sub

    ''' <summary>
    ''' Runs the action while a timer closes with OK each modal box it opens on this thread.
    ''' Returns the boxes' messages (a Mono MessageBox keeps it in msgbox_text) in order.
    ''' </summary>
    Public Function Answering(action As Action) As List(Of String)
        Dim seen As New List(Of String)
        Dim handled As New HashSet(Of Form)
        Dim timer As New Windows.Forms.Timer() With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If Not f.Modal OrElse Not f.Visible OrElse handled.Contains(f) Then Continue For
                    Dim text As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    handled.Add(f)
                    seen.Add(If(text IsNot Nothing, CStr(text.GetValue(f)), f.Text))
                    f.BeginInvoke(Sub()
                                      f.DialogResult = DialogResult.OK
                                      f.Close()
                                  End Sub)
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return seen
    End Function

End Module
