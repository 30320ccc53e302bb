Imports System.IO
Imports System.Reflection

Public Class winAbout

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub hlink_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs) Handles hlink.RequestNavigate
        Try
            Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
            ' Marking the event handled stops WPF from trying to navigate to the link itself.
            e.Handled = True
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub winAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            ' The last write time of the running assembly file is shown as the build date next to
            ' the version.
            Dim modified As DateTime = (New FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)).LastWriteTime

            txtProgram.Text = My.Application.Info.ProductName
            With My.Application.Info.Version
                txtVersion.Text = String.Format("Version {0}.{1}.{2} {3}", .Major, .Minor, .Build, modified.ToShortDateString)
            End With
            txtCopyright.Text = My.Application.Info.Copyright
            Dim NewVersion As String = CheckUpdate()
            ' An empty result from CheckUpdate shows the current-version panel. Any other value is
            ' shown as the available version.
            If NewVersion = String.Empty Then
                brdCurrent.Visibility = Windows.Visibility.Visible
            Else
                brdNewVersion.Visibility = Windows.Visibility.Visible
                txtNewVer.Text = String.Format("Version {0} is available.", NewVersion)
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub
End Class
