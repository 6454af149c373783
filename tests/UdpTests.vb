Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

Public Class UdpTests

	Public Sub New()
		clsSettings.IPAddress = "127.0.0.1"
		clsSettings.TcpPortNum = StandIn.FreePort()
		clsSettings.UdpPortNum = StandIn.FreePort()
	End Sub

	''' <summary>
	''' Starts clsUdp and calls Send until Selected is raised; the listener binds on its worker
	''' thread, so datagrams sent before that are lost. With no synchronization context, as on a
	''' thread that does not pump one, the worker raises Selected on the thread pool.
	''' </summary>
	Private Function SelectedIDs(Send As Action) As String()
		SynchronizationContext.SetSynchronizationContext(Nothing)
		Dim IDs As New BlockingCollection(Of String)
		Dim Udp As New clsUdp
		AddHandler Udp.Selected, Sub(ID) IDs.Add(ID)
		Udp.StartListening()

		Dim First As String = Nothing
		For Attempt As Integer = 1 To 25
			Send()
			If IDs.TryTake(First, 200) Then Exit For
		Next
		Udp.StopListening()
		Return If(First Is Nothing, {}, {First}.Concat(IDs).ToArray)
	End Function

	<Fact>
	Public Sub NotificationFromTheBridgeRaisesSelected()
		Using Bridge As New StandIn("dvdpro.exe", $"127.0.0.1 {clsSettings.TcpPortNum} {clsSettings.UdpPortNum}")
			Assert.Equal("200", New clsJolie().GetResult("?cmd=""notify""&udpon=""true""").HTTPResult)

			Assert.Contains("1002", SelectedIDs(Sub() Bridge.Process.StandardInput.WriteLine("1002")))
		End Using
	End Sub

	<Fact>
	Public Sub DatagramFromHTTPJolieRaisesNothing()
		Dim IDs() As String = SelectedIDs(
			Sub()
				Using Sender As New UdpClient
					For Each Message As String In {"HTTPJolie DVDSelected 1001", "DVDSelected 1002"}
						Dim Datagram() As Byte = Encoding.UTF8.GetBytes(Message)
						Sender.Send(Datagram, Datagram.Length, "127.0.0.1", clsSettings.UdpPortNum)
						Thread.Sleep(50)
					Next
				End Using
			End Sub)

		Assert.NotEmpty(IDs)
		Assert.All(IDs, Sub(ID) Assert.Equal("1002", ID))
	End Sub

End Class
