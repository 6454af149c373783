Imports System.Windows

Public Class clsError

	''' <summary>
	''' Shows the exception's message. MessageBox.Show runs its own message loop, so a worker
	''' thread such as clsUdp's may call this too.
	''' </summary>
	Public Shared Sub ShowError(ex As Exception)

		MessageBox.Show(ex.Message, My.Application.Info.ProductName, MessageBoxButton.OK, MessageBoxImage.Error)

	End Sub

End Class
