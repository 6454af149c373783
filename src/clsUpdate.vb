Imports System.IO
Imports System.Net

Public Class clsUpdate

	''' <summary>
	''' One line of plain text holding the newest version number, such as 1.2.0.
	''' </summary>
	Private Const cVersionUrl As String = "http://downloads.example/SelectedInfo.txt"

	''' <summary>
	''' Returns the newest version when it is newer than this program's, else String.Empty.
	''' </summary>
	Public Shared Function CheckUpdate() As String
		Dim Result As String = String.Empty

		Try
			Dim request As WebRequest = WebRequest.Create(cVersionUrl)

			Using response As WebResponse = request.GetResponse()
				Using DStreamReader As New StreamReader(response.GetResponseStream())
					Dim NewestVer As Version = Version.Parse(DStreamReader.ReadLine().Trim())

					If NewestVer > My.Application.Info.Version Then Result = NewestVer.ToString
				End Using
			End Using

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

		Return Result

	End Function

End Class
