Imports System.Reflection
Imports System.IO
Imports System.Windows
Imports System.Windows.Navigation
Imports System.Windows.Controls

Partial Public Class winAbout

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOK.Click

        Me.Close()

    End Sub

    Private Sub hlink_RequestNavigate(ByVal sender As Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs) Handles hlink.RequestNavigate

        Try

            ' Hands the absolute URI to Process.Start; marking the event handled keeps the
            ' hyperlink from also navigating inside the window.
            System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri))

            e.Handled = True

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    Private Sub winAbout_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded

        Try

            Dim f As FileInfo
            f = New FileInfo(Assembly.GetExecutingAssembly.Location)
            Dim LastWriteTime As Date
            LastWriteTime = f.LastWriteTime

            Me.txtProgram.Text = My.Application.Info.ProductName

            With My.Application.Info.Version

                Me.txtVersion.Text = String.Format("Version {0}.{1}.{2} {3}", .Major, .Minor, .Build, LastWriteTime.ToShortDateString)

            End With

            Me.txtCopyright.Text = My.Application.Info.Copyright

            Dim Ver As String
            Ver = clsUpdate.CheckUpdate
            ' An empty result means no newer version; any other string is shown as the available
            ' version.
            If Ver = String.Empty Then

                brdCurrent.Visibility = Visibility.Visible

            Else

                brdNewVersion.Visibility = Visibility.Visible
                txtNewVer.Text = String.Format("Version {0} is available.", Ver)

            End If

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

End Class
