' Looks up one title by title and year in the OMDb web API and deserializes the JSON reply into
' OMDBobject, whose public fields match the reply's keys by name. Any failure is passed to
' clsError.ShowError and yields Nothing.
Imports System.IO
Imports System.Net

Imports System.Web

Imports Newtonsoft.Json

Public Class clsOmdb

	Public Class OMDBobject
		Public Title As String
		Public Year As String
		Public Rated As String
		Public Released As String
		Public Runtime As String
		Public Genre As String
		Public Director As String
		Public Writer As String
		Public Actors As String
		Public Plot As String
		Public Language As String
		Public Country As String
		Public Awards As String
		Public Poster As String
		''' <summary>
		''' Maps the reply's JSON array of source/value rating pairs.
		''' </summary>
		Public Ratings() As SubRatings
		Public Metascore As String
		Public imdbRating As String
		Public imdbVotes As String
		Public imdbID As String
		Public Type As String
		Public DVD As String
		Public BoxOffice As String
		Public Production As String
		Public Website As String
		Public Response As String
	End Class

	Public Class SubRatings
		Public Source As String
		Public Value As String
	End Class

	Public Function GetOmdbData(Title As String, Year As String) As OMDBobject
		Dim OMDB As OMDBobject = Nothing

		Try
			Dim Search As String = Title
			' Strips a season suffix from a URL-encoded title, so "Lost%3a Season 1" becomes
			' "Lost"; the test is case-sensitive and leaves "%3A" alone.
			If Search.Contains("%3a") AndAlso Search.Contains("Season") Then
				Search = Search.Split("%"c)(0)
			End If

			Dim request As WebRequest = WebRequest.Create($"http://www.omdbapi.com/?apikey=YOUR_OMDB_API_KEY&r=json&t=""{Search}""&y={Year}")

			request.Credentials = CredentialCache.DefaultCredentials

			Dim response As WebResponse = request.GetResponse()

			Dim responseString As String
			Using dataStream As Stream = response.GetResponseStream()
				Dim DStreamReader As New StreamReader(dataStream)
				responseString = DStreamReader.ReadToEnd()
			End Using

			OMDB = JsonConvert.DeserializeObject(Of OMDBobject)(responseString)

			response.Close()

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

		Return OMDB

	End Function

End Class
