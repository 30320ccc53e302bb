' The tests share module state (clsSettings), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helper: a listener on a localhost port that answers one request and then stays open, so that
''' the answer is not cut off.
''' </summary>
Public Module TestServer

    Public Function FreeAddress() As String
        Dim Probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port As Integer = CType(Probe.LocalEndpoint, Net.IPEndPoint).Port
        Probe.Stop()
        Return $"http://localhost:{Port}/"
    End Function

    ''' <summary>Answers one request with Status and Body; the task gives the request's raw URL.</summary>
    Public Function AnswerOnce(Address As String, Body As String, Optional Status As Integer = 200) As Task(Of String)
        Dim Listener As New Net.HttpListener
        Listener.Prefixes.Add(Address)
        Listener.Start()
        Return Task.Run(Function()
                            Dim Context As Net.HttpListenerContext = Listener.GetContext()
                            Dim Bytes As Byte() = Text.Encoding.UTF8.GetBytes(Body)
                            Context.Response.StatusCode = Status
                            Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
                            Context.Response.Close()
                            Return Context.Request.RawUrl
                        End Function)
    End Function

End Module
