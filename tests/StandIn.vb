Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' The tests share clsSettings, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts a stand-in program from the test's folder, on a free port, and stops it when disposed.
''' </summary>
Public Class StandIn
	Implements IDisposable

	Public ReadOnly Process As Process

	Public Sub New(FileName As String, Arguments As String)
		Process = Process.Start(New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, FileName), Arguments) With {
			.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
		' The first line is written once the stand-in listens.
		Process.StandardOutput.ReadLine()
	End Sub

	Public Shared Function FreePort() As Integer
		Dim Listener As New TcpListener(IPAddress.Loopback, 0)
		Listener.Start()
		FreePort = CType(Listener.LocalEndpoint, IPEndPoint).Port
		Listener.Stop()
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		Process.Kill()
	End Sub

End Class
