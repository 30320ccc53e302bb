''' <summary>
''' Runs GetResult against one-shot listeners from TestServer, checking that a reply's status and
''' body come back and that a 404 or a refused connection is reported in the result instead of
''' thrown.
''' </summary>
Public Class JolieTests

    <Fact>
    Public Sub GetResult_SendsCmdAndReturnsBody()
        JolieAddress = FreeAddress()
        Dim Request = AnswerOnce(JolieAddress, "<Titles/>")
        Dim cmd As String = "?cmd=""titles""&search=""Alien 3""&loc=""All"""

        Dim Result As TCPResult = g_Jolie.GetResult(cmd)

        Assert.Equal("200", Result.HTTPResult)
        Assert.Equal("<Titles/>", Result.RawData)
        ' The listener sees the URL escaped, so it is unescaped before comparing with "/" plus
        ' cmd.
        Assert.Equal("/" & cmd, Uri.UnescapeDataString(Request.Result))
    End Sub

    <Fact>
    Public Sub GetResult_ReportsFailureWithoutThrowing()
        JolieAddress = FreeAddress()
        AnswerOnce(JolieAddress, "Not found", 404)
        Dim NotFound As TCPResult = g_Jolie.GetResult("?cmd=""xml""&pid=""1""")
        ' Nothing listens on this fresh port, so GetResult lands in its general catch and fills
        ' only Description.
        JolieAddress = FreeAddress()
        Dim Refused As TCPResult = g_Jolie.GetResult("?cmd=""xml""&pid=""1""")

        Assert.Equal("404", NotFound.HTTPResult)
        Assert.NotEqual("200", Refused.HTTPResult)
        Assert.NotEqual(String.Empty, Refused.Description)
    End Sub

End Class
