''' <summary>
''' One edition in a search result, as clsParser reads it from HTTPJolie's titles answer.
''' </summary>
Public Class TitleEntry

    Public Title As String = String.Empty
    Public OriginalTitle As String = String.Empty
    Public ProdYear As Integer
    Public Locality As String = String.Empty
    Public Rating As String = String.Empty
    ''' <summary>Date.MinValue when the release date is unknown.</summary>
    Public ReleaseDate As Date
    Public ProfileID As String = String.Empty

End Class
