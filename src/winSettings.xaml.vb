Imports System.Windows

Partial Public Class winSettings

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click

        Try

            ' Both ports are parsed before anything is copied; a port that is not a whole number
            ' throws, and the dialog stays open with the settings unchanged.
            Dim TcpPortNum As Integer = Integer.Parse(txtTcpPort.Text)
            Dim UdpPortNum As Integer = Integer.Parse(txtUdpPort.Text)

            clsSettings.IPAddress = txtIPAddress.Text
            clsSettings.TcpPortNum = TcpPortNum
            clsSettings.UdpPortNum = UdpPortNum

            Me.DialogResult = True

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    Private Sub winSettings_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        txtIPAddress.Text = clsSettings.IPAddress
        txtTcpPort.Text = clsSettings.TcpPortNum.ToString
        txtUdpPort.Text = clsSettings.UdpPortNum.ToString

    End Sub

End Class
