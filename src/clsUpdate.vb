Public Module clsUpdate

    ''' <summary>
    ''' Reads the newest version number as plain text from the update address. Returns it when it
    ''' is newer than this program, else String.Empty; any failure gives String.Empty too.
    ''' </summary>
    Public Function CheckUpdate() As String

        Dim Latest As String

        Try
            Using Client As New Net.WebClient
                Latest = Client.DownloadString(UpdateAddress).Trim
            End Using
            If New Version(Latest) > My.Application.Info.Version Then Return Latest

        Catch ex As Exception
        End Try

        Return String.Empty

    End Function

End Module
