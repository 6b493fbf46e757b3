''' <summary>The start, the connection test, the upload sink, the frameset and the test pages.</summary>
<Collection("site")>
Public Class SiteTests
	Private ReadOnly Site As SiteFixture

	''' <summary>
	''' xUnit passes in the fixture shared by the "site" collection, so these tests run against one
	''' started site.
	''' </summary>
	Public Sub New(site As SiteFixture)
		Me.Site = site
	End Sub

	<Fact>
	Public Sub StartServesTheSite()
		Assert.Equal("Test OK", New Visitor().Open("FrmTest.aspx").Text)
	End Sub

	<Fact>
	Public Sub ConnectionTestAnswersOneForTheOwnersUserIDOnly()
		' Both pages must answer alike: "1@" for user ID 1001 and "0@" for 1002.
		For Each page As String In {"Frmlogin.aspx", "FrmItm.aspx"}
			Assert.Equal("1@", New Visitor().Open(page & "?fc=testCon&uid=1001").Text)
			Assert.Equal("0@", New Visitor().Open(page & "?fc=testCon&uid=1002").Text)
		Next
	End Sub

	<Fact>
	Public Sub StreamDataReadsAPostedBody()
		' A 100,000-character body is posted, and the reply must be empty text.
		Assert.Equal("", New Visitor().Open("StreamData.axd", New String("x"c, 100000)).Text)
	End Sub

	<Fact>
	Public Sub MainWebFormAnswersTheFrameset()
		Dim page As String = New Visitor().Open("MainWebForm.aspx?tp=a&id=b").Text
		Assert.Contains("src='logo.aspx'", page)
		' The query string tp=a&id=b must reach the hts.aspx frame unchanged.
		Assert.Contains("src='hts.aspx?tp=a&id=b'", page)
	End Sub

	<Fact>
	Public Sub TestPagesRenderTheirControls()
		Assert.Contains("<span id=""Label1"">", New Visitor().Open("WebForm1.aspx").Text)
		Dim page As String = New Visitor().Open("TestHtml.aspx").Text
		For Each control As String In {"Label4", "Text1", "TextBox1", "TABLE2", "IMG1", "Table1", "LabFileName", "LabLifeTime", "TxtPass", "BtnDown", "LabComment", "LnkHowThisWork"}
			' Each name must appear as a quoted id attribute in the rendered page.
			Assert.Contains("id=""" & control & """", page)
		Next
	End Sub
End Class
