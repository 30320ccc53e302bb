''' <summary>
''' OK stores the values into clsSettings; Cancel (IsCancel) closes and changes nothing. The main
''' window saves them when it closes.
''' </summary>
Public Class winSettings

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        UseTitleCase = chkUseTitleCase.IsChecked
        HideLocalityID = chkHideLocalityID.IsChecked
        JolieAddress = txtJolieAddress.Text
        Me.Close()
    End Sub

    Private Sub winSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        chkUseTitleCase.IsChecked = UseTitleCase
        chkHideLocalityID.IsChecked = HideLocalityID
        txtJolieAddress.Text = JolieAddress
    End Sub

End Class
