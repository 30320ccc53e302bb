''' <summary>
''' The answer to one HTTPJolie request. HTTPResult is the HTTP status code as text, "200" on
''' success, and empty when no answer came.
''' </summary>
Public Class TCPResult

    Public HTTPResult As String = String.Empty
    Public RawData As String = String.Empty
    ''' <summary>The status description, or the error's message when the request failed.</summary>
    Public Description As String = String.Empty

End Class
