''' <summary>
''' One cell of the comparison grid: a header, an extra text beside it and the data lines. Its
''' Remove button asks for the whole column of the edition with this ID to be removed.
''' </summary>
Public Class ucData

    Public Event Remove(ByVal ID As String)
    Dim m_ID As String

    Public Sub New(Header As String, Data As String, ID As String)
        InitializeComponent()
        txtHeader.Text = Header
        txtData.Text = Data
        m_ID = ID
    End Sub

    Public Function GetID() As String
        Return m_ID
    End Function

    Private Sub btnRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnRemove.Click
        RaiseEvent Remove(m_ID)
    End Sub

End Class
