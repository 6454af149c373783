' Holds connection and window-placement settings as shared fields that are read from and written
' to a per-user registry key. Load must run first because it opens the key that Save writes
' through.
Imports System.Net
Imports Microsoft.Win32

Public Class clsSettings

	Public Shared IPAddress As String
	Public Shared TcpPortNum As Integer
	Public Shared UdpPortNum As Integer
	Public Shared TopMost As Boolean
	Public Shared RightAlign As Boolean
	Public Shared RightEdge As Integer
	Public Shared Top As Integer
	Public Shared Left As Integer
	Public Shared ShowInTaskbar As Boolean

	Private Shared m_RegKey As RegistryKey
	Private Const cIPaddress As String = "IPAddress"
	Private Const cTcpPortNum As String = "TcpPortNum"
	Private Const cUdpPortNum As String = "UpdPortNum"
	Private Const cTop As String = "Top"
	Private Const cLeft As String = "Left"
	Private Const cTopMost As String = "TopMost"
	Private Const cRightAlign As String = "RightAlign"
	Private Const cRightEdge As String = "RightEdge"
	Private Const cShowInTaskbar As String = "ShowInTaskbar"

	Public Shared Sub Load()

		Try
			' CreateSubKey opens the key if it exists or creates it, and returns it writable for
			' Save.
			m_RegKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\PellaRa\SelectedInfo")

			With m_RegKey

				' GetIpAddress runs on every Load, even when an address is already stored, because
				' the default argument is evaluated before GetValue. Stored strings such as "True"
				' convert to the typed fields by late-bound conversion.
				IPAddress = .GetValue(cIPaddress, GetIpAddress)
				TcpPortNum = .GetValue(cTcpPortNum, 41415)
				UdpPortNum = .GetValue(cUdpPortNum, 41405)
				TopMost = .GetValue(cTopMost, "True")
				RightAlign = .GetValue(cRightAlign, "False")
				RightEdge = .GetValue(cRightEdge, -1)
				Top = .GetValue(cTop, -1)
				Left = .GetValue(cLeft, -1)
				ShowInTaskbar = .GetValue(cShowInTaskbar, "True")

			End With

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	Public Shared Sub Save()

		Try
			With m_RegKey

				.SetValue(cIPaddress, IPAddress, RegistryValueKind.String)
				.SetValue(cTcpPortNum, TcpPortNum, RegistryValueKind.DWord)
				.SetValue(cUdpPortNum, UdpPortNum, RegistryValueKind.DWord)

				' Position is taken from the main window at save time rather than from the Top and
				' Left fields, and the Double values are converted to Int32 for the DWORD.
				.SetValue(cTop, My.Application.MainWindow.Top, RegistryValueKind.DWord)
				.SetValue(cLeft, My.Application.MainWindow.Left, RegistryValueKind.DWord)

				.SetValue(cTopMost, TopMost.ToString, RegistryValueKind.String)
				.SetValue(cRightAlign, RightAlign.ToString, RegistryValueKind.String)
				.SetValue(cRightEdge, RightEdge, RegistryValueKind.DWord)
				.SetValue(cShowInTaskbar, ShowInTaskbar.ToString, RegistryValueKind.String)

			End With

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	Private Shared Function GetIpAddress() As String
		Dim result As String = String.Empty

		Try
			' Keeps the last address that is not IPv6 link-local, which may be IPv4 or another
			' IPv6 address depending on DNS order; the result is empty when none qualifies or the
			' lookup fails.
			For Each ip As System.Net.IPAddress In Dns.GetHostAddresses(Dns.GetHostName())
				If ip.IsIPv6LinkLocal = False Then
					result = ip.ToString()
				End If
			Next

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

		Return result

	End Function

End Class
