' Stand-in for the two web sites that SelectedInfo reads, which can't be reached here: the OMDb
' web API (www.omdbapi.com), answered from movies.json beside it, and the downloads site
' (downloads.example), served from the folder downloads beside it. It is reached as an HTTP
' proxy on 127.0.0.1 and answers by the request's host.
' Usage: WebStandIn [port], default 8080.

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web

Imports Newtonsoft.Json.Linq

Module Program

	Private m_Movies As JArray
	Private m_Root As String = AppDomain.CurrentDomain.BaseDirectory

	Sub Main(args() As String)

		Dim PortNum As Integer = If(args.Length > 0, CInt(args(0)), 8080)
		m_Movies = JArray.Parse(File.ReadAllText(Path.Combine(m_Root, "movies.json")))

		Dim Server As New TcpListener(IPAddress.Loopback, PortNum)
		Server.Start()
		Console.WriteLine($"Web stand-in: proxy on 127.0.0.1:{PortNum}")

		Do
			Try
				Using Client As TcpClient = Server.AcceptTcpClient()
					Dim Stream As NetworkStream = Client.GetStream()
					Dim Reader As New StreamReader(Stream)
					' The request line holds the absolute URL, as a proxy is asked; headers are read
					' up to the blank line and only Host is kept, for a request in origin form.
					Dim Target As String = Reader.ReadLine().Split(" "c)(1)
					Dim Host As String = ""
					Dim Header As String = Reader.ReadLine()
					Do While Not String.IsNullOrEmpty(Header)
						If Header.StartsWith("Host:", StringComparison.OrdinalIgnoreCase) Then Host = Header.Substring(5).Trim()
						Header = Reader.ReadLine()
					Loop

					Dim Url As New Uri(If(Target.StartsWith("/"), "http://" & Host & Target, Target))
					Dim Status As String = "200 OK"
					Dim Body As String = Answer(Url, Status)

					Dim Data() As Byte = Encoding.UTF8.GetBytes(Body)
					Dim Head() As Byte = Encoding.ASCII.GetBytes($"HTTP/1.1 {Status}{vbCrLf}Content-Type: text/plain; charset=utf-8{vbCrLf}Content-Length: {Data.Length}{vbCrLf}Connection: close{vbCrLf}{vbCrLf}")
					Stream.Write(Head, 0, Head.Length)
					Stream.Write(Data, 0, Data.Length)
				End Using
			Catch ex As Exception
				Console.WriteLine(ex.Message)
			End Try
		Loop

	End Sub

	Private Function Answer(Url As Uri, ByRef Status As String) As String

		If Url.Host = "www.omdbapi.com" Then
			Dim Query As Specialized.NameValueCollection = HttpUtility.ParseQueryString(Url.Query)
			If String.IsNullOrEmpty(Query("apikey")) Then Return "{""Response"":""False"",""Error"":""No API key provided.""}"

			Dim Title As String = If(Query("t"), "").Replace("""", "")
			Dim Year As String = If(Query("y"), "")
			For Each Movie As JObject In m_Movies
				If String.Equals(CStr(Movie("Title")), Title, StringComparison.OrdinalIgnoreCase) AndAlso
					(Year = "" OrElse CStr(Movie("Year")) = Year) Then Return Movie.ToString()
			Next
			Return "{""Response"":""False"",""Error"":""Movie not found!""}"
		End If

		Dim FileName As String = Path.Combine(m_Root, "downloads", Url.AbsolutePath.TrimStart("/"c))
		If Url.Host = "downloads.example" AndAlso File.Exists(FileName) Then Return File.ReadAllText(FileName)

		Status = "404 Not Found"
		Return "Not found"

	End Function

End Module
