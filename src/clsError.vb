''' <summary>
''' Reports an exception to the user. Being a module, ShowError can be called bare or as
''' clsError.ShowError, and from a background worker's thread as well.
''' </summary>
Public Module clsError

    Public Sub ShowError(ex As Exception)
        MessageBox.Show(ex.Message, "DpComparison", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

End Module
