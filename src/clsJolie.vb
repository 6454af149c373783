' Talks to a local service over TCP: each call connects to clsSettings.IPAddress and TcpPortNum,
' writes one query-string style command line, waits briefly for a reply and closes the connection.
' GetResponse returns the raw text, and its callers deserialize it as JSON into TCPResult. Ping
' checks that the service answers OK with a high enough version and opens the settings dialog when
' it is silent. SelectProfile asks the service to select a profile, then activates the window
' matched by cClass through AutoIt.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows
Imports System.Windows.MessageBoxImage
Imports System.Windows.MessageBoxButton

Imports Newtonsoft.Json

''' <summary>
''' Shape of the JSON replies; Newtonsoft.Json fills the fields by name, and fields absent from a
''' reply keep their empty-string defaults.
''' </summary>
Public Class TCPResult
	Public Description As String = ""
	Public Elevated As String = ""
	Public HTTPResult As String = ""
	Public RawData As String = ""
	Public RequestUrl As String = ""
	Public Version As String = ""
End Class

Public Class clsJolie

	Private Const cErrTimeout As String = "ERR: Timeout"

	''' <summary>
	''' AutoIt window-matching string that selects a window by its class name rather than by its
	''' title.
	''' </summary>
	Private Const cClass As String = "[Class:TfrmMain]"

	Private m_TcpClient As TcpClient

	Private Function BringWindowToFront() As Boolean
		Dim Result As Boolean = False

		Try

			AutoIt.AutoItX.WinActivate(cClass, "")
			' The pause gives activation time to take effect before WinActive, which returns 1 for
			' the active window, is checked.
			System.Threading.Thread.Sleep(100)
			If AutoIt.AutoItX.WinActive(cClass, "") = 1 Then Result = True

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

		Return Result

	End Function

	Private Function GetResponse(Command As String) As String
		Dim Result As String = ""

		Try

			If m_TcpClient Is Nothing Then
				Try
					m_TcpClient = New TcpClient(clsSettings.IPAddress, clsSettings.TcpPortNum)
					m_TcpClient.ReceiveTimeout = 1200
				Catch ex As Exception
					If Not m_TcpClient Is Nothing Then m_TcpClient.Close()
					Return Result
				End Try
			End If

			If Not m_TcpClient.Connected Then
				m_TcpClient.Close()
				m_TcpClient = New TcpClient(clsSettings.IPAddress, clsSettings.TcpPortNum)
				m_TcpClient.ReceiveTimeout = 1200
			End If

			Try
				Dim writer As StreamWriter
				Dim reader As StreamReader
				Dim Count As Integer

				writer = New StreamWriter(m_TcpClient.GetStream)
				reader = New StreamReader(m_TcpClient.GetStream)
				reader.DiscardBufferedData()
				writer.AutoFlush = True
				writer.WriteLine(Command)

				Try
					' Polls up to 15 times at 100 ms each, about 1.5 seconds, for the first reply
					' data; exceptions from Peek while polling are ignored.
					For Count = 0 To 14 Step 1
						Try
							If reader.Peek >= 0 Then Exit For

						Catch ex As Exception
						End Try
						System.Threading.Thread.Sleep(100)
					Next

					If reader.Peek >= 0 Then
						Dim response As New StringBuilder

						Do While reader.Peek >= 0
							response.Append(ChrW(reader.Read()))
						Loop
						Result = response.ToString()
						Try
							Result &= reader.ReadLine() & vbNewLine
						Catch
							' Do nothing.
						End Try
					Else
						Result = reader.ReadLine()
						If String.IsNullOrEmpty(Result) Then
							If Count >= 1000 Then
								Result = cErrTimeout
							End If
						End If
					End If

					writer.Close()
					reader.Close()

				Catch
					Result = cErrTimeout
				End Try

			Catch ex As Exception
				clsError.ShowError(ex)
			End Try

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

		' The connection is closed after every call, whatever the outcome.
		If Not m_TcpClient Is Nothing Then m_TcpClient.Close()

		Return Result

	End Function

	Public Function GetResult(Command As String) As TCPResult
		Dim Result As TCPResult

		Try
			Dim Response As String = GetResponse(Command)

			If Response <> cErrTimeout Then
				Result = JsonConvert.DeserializeObject(Of TCPResult)(Response)

			Else
				' A timeout becomes a synthetic reply with HTTPResult "0", the same marker used
				' below for exceptions, so callers can test one field for local failures.
				Result = New TCPResult
				Result.Description = cErrTimeout
				Result.HTTPResult = "0"
			End If

		Catch ex As Exception
			clsError.ShowError(ex)
			Result = New TCPResult
			Result.Description = ex.Message
			Result.HTTPResult = "0"
		End Try

		Return Result
	End Function

	Public Shared Function Ping() As Boolean
		Return Ping("0.0")
	End Function

	Public Shared Function Ping(MinVer As String) As Boolean
		' Built outside the Try, so a malformed MinVer throws to the caller; the parameterless
		' overload passes "0.0", which every parsed version meets.
		Dim MinReqVer As New Version(MinVer)
		Dim Result As Boolean = False

		Try
			Dim Jolie As New clsJolie
			Dim Response As String = Jolie.GetResponse("?cmd=""ping""&raw=""false""")

			If Response <> String.Empty Then
				Dim Reply As TCPResult = JsonConvert.DeserializeObject(Of TCPResult)(Response)
				' A missing or unparsable Version field throws here and lands in the Catch,
				' leaving the result False.
				Dim JolVersion As Version = Version.Parse(Reply.Version)

				Result = (Reply.Description = "OK")

				' Example: MinVer "1.2" and a reply version "1.1.5" compare as less, so Ping shows
				' the upgrade message and returns False even though the service said OK.
				If Result = True AndAlso JolVersion < MinReqVer Then
					Dim Message As String

					Message = "HTTPJolie integration not avaliable!" & vbNewLine &
						$"Minimum HTTPJolie version required is {MinReqVer}." & vbNewLine &
						$"HTTPJolie version found is {JolVersion}." & vbNewLine &
						"Please upgrade HTTPJolie!"

					Result = False

					MessageBox.Show(Message, My.Application.Info.ProductName, OK, Asterisk)

				End If

			Else
				MessageBox.Show("No response from HTTPJolie!" & vbNewLine &
								"Make sure it is installed, enabled and correctly configured.",
								My.Application.Info.ProductName, OK, MessageBoxImage.Asterisk)

				' Opened modally, so the user can correct the address or ports before the caller
				' goes on.
				Dim winSet As New winSettings
				winSet.ShowDialog()

			End If

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

		Return Result

	End Function

	Public Sub SelectProfile(ID As String)
		Dim Reply As TCPResult

		Try
			Dim Request As String

			Request = $"?cmd=""select""&pid=""{ID}"""

			Reply = JsonConvert.DeserializeObject(Of TCPResult)(GetResponse(Request))
			If Reply.Description = "OK" Then
				BringWindowToFront()
			Else
				MessageBox.Show(Reply.Description, My.Application.Info.ProductName, OK, MessageBoxImage.Exclamation)
			End If

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

End Class
