' Listens for UDP datagrams on a BackgroundWorker bound to clsSettings.IPAddress and UdpPortNum.
' Each text message is forwarded through ReportProgress, and Selected is raised with the message's
' last word when the message contains "DVDSelected".
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Imports Newtonsoft.Json

Public Class clsUdp

	Public Event Selected(ID As String)

	Private WithEvents m_bgw As BackgroundWorker
	Private m_Message As String
	Private m_Done As Boolean = False

	Public Sub StopListening()

		' Takes effect only after the blocking Receive returns the next datagram, because the loop
		' checks the flag between receives.
		m_Done = True

	End Sub

	Public Sub StartListening()

		Try
			m_Done = False
			m_bgw = New BackgroundWorker
			m_bgw.WorkerReportsProgress = True
			m_bgw.RunWorkerAsync()

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	Private Sub m_bgw_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_bgw.DoWork

		Try
			Dim ep As IPEndPoint = New IPEndPoint(IPAddress.Parse(clsSettings.IPAddress), clsSettings.UdpPortNum)
			Using us As UdpClient = New UdpClient

				us.Client.Bind(ep)

				Dim Remote As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)

				Do While Not m_Done
					Dim b() As Byte = us.Receive(Remote)
					Dim msg As String = Encoding.UTF8.GetString(b, 0, b.Length)
					' Messages that begin with the service's own prefix are skipped.
					If Not msg.StartsWith("HTTPJolie") Then
						m_bgw.ReportProgress(0, msg)
					End If
				Loop
			End Using

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	Private Sub m_bgw_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles m_bgw.ProgressChanged

		Try
			m_Message = CStr(e.UserState)
			' Determine the object.
			If m_Message.Contains("DVDSelected") Then
				' Split with no arguments breaks on whitespace, so for "DVDSelected 42" the event
				' receives "42".
				Dim MsgArr() As String = m_Message.Split

				RaiseEvent Selected(MsgArr(MsgArr.Count - 1))

			End If

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	Private Sub m_bgw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_bgw.RunWorkerCompleted
		m_bgw = Nothing
	End Sub

End Class
