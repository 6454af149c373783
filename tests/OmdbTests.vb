Imports System.Net
Imports System.Web
Imports Xunit

Public Class OmdbTests
	Implements IDisposable

	Private ReadOnly m_Web As StandIn

	Public Sub New()
		Dim PortNum As Integer = StandIn.FreePort()
		m_Web = New StandIn("WebStandIn.exe", PortNum.ToString)
		WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", PortNum)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		m_Web.Dispose()
	End Sub

	<Fact>
	Public Sub TitleAndYearGiveTheEntryAndAnotherYearNoTitle()
		Dim Omdb As New clsOmdb
		Dim Title As String = HttpUtility.UrlEncode("Le Train de Nuit")

		Dim Data As clsOmdb.OMDBobject = Omdb.GetOmdbData(Title, "1998")
		Assert.Equal("Le Train de Nuit", Data.Title)
		Assert.Equal("1998", Data.Year)
		Assert.Equal("Claire Dumont", Data.Director)
		Assert.Equal("7.1/10", Data.Ratings(0).Value)

		Assert.Null(Omdb.GetOmdbData(Title, "1999").Title)
	End Sub

	<Fact>
	Public Sub SeasonTitleIsSearchedAsTheSeries()
		Dim Data As clsOmdb.OMDBobject = New clsOmdb().GetOmdbData(HttpUtility.UrlEncode("Quiet Street: Season 2"), "2015")

		Assert.Equal("Quiet Street", Data.Title)
		Assert.Equal("series", Data.Type)
	End Sub

End Class
