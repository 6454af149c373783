Imports System.Xml.Linq
Imports Xunit

Public Class JolieTests

	<Fact>
	Public Sub OneInstanceAnswersNotifyThenTheProfileXml()
		clsSettings.IPAddress = "127.0.0.1"
		clsSettings.TcpPortNum = StandIn.FreePort()
		Using Bridge As New StandIn("dvdpro.exe", $"127.0.0.1 {clsSettings.TcpPortNum} {StandIn.FreePort()}")
			Dim Jolie As New clsJolie

			Assert.Equal("200", Jolie.GetResult("?cmd=""notify""&udpon=""true""").HTTPResult)
			Dim Output As TCPResult = Jolie.GetResult("?cmd=""xml""&pid=""1001""&sync=""now""&pers=""true""")

			Assert.Equal("200", Output.HTTPResult)
			Dim DVD As XElement = XDocument.Parse(Output.RawData).Element("DVD")
			Assert.Equal("The Night Train", DVD.Element("Title").Value)
			Assert.Equal("Le Train de Nuit", DVD.Element("OriginalTitle").Value)
			Assert.Equal("1998", DVD.Element("ProductionYear").Value)
			Assert.Empty(DVD.Element("BoxSet").Element("Contents").Descendants)
		End Using
	End Sub

	<Fact>
	Public Sub NoBridgeGivesNothing()
		clsSettings.IPAddress = "127.0.0.1"
		clsSettings.TcpPortNum = StandIn.FreePort()

		Assert.Null(New clsJolie().GetResult("?cmd=""notify""&udpon=""true"""))
	End Sub

End Class
