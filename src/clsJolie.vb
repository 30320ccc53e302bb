''' <summary>
''' Client of the HTTPJolie server, a local HTTP service of the user's DVD catalogue.
''' </summary>
Public Class clsJolie

    ''' <summary>
    ''' Sends an HTTP GET to the HTTPJolie address from the settings with cmd, which starts with
    ''' "?", appended. It never throws: a failed request comes back in HTTPResult and Description.
    ''' </summary>
    Public Function GetResult(cmd As String) As TCPResult

        Dim Result As New TCPResult

        Try
            Dim Request As Net.HttpWebRequest = Net.WebRequest.Create(JolieAddress & cmd)
            Using Response As Net.HttpWebResponse = Request.GetResponse()
                ReadResponse(Response, Result)
            End Using

        Catch ex As Net.WebException When ex.Response IsNot Nothing
            Using Response As Net.HttpWebResponse = ex.Response
                ReadResponse(Response, Result)
            End Using
        Catch ex As Exception
            Result.Description = ex.Message
        End Try

        Return Result

    End Function

    Private Sub ReadResponse(Response As Net.HttpWebResponse, Result As TCPResult)

        Result.HTTPResult = CInt(Response.StatusCode).ToString
        Result.Description = Response.StatusDescription
        Using Reader As New IO.StreamReader(Response.GetResponseStream())
            Result.RawData = Reader.ReadToEnd
        End Using

    End Sub

End Class

Public Module modJolie

    ''' <summary>The program's one HTTPJolie client.</summary>
    Public g_Jolie As New clsJolie

End Module
