Imports System.IO.Compression

''' <summary>Opening a package, logging in, the package page, its parts and pictures.</summary>
<Collection("site")>
Public Class PackageTests
	''' <summary>
	''' This fixture is the same shared instance DownloadTests uses, through the "site" collection.
	''' </summary>
	Private ReadOnly Site As SiteFixture

	Public Sub New(site As SiteFixture)
		Me.Site = site
	End Sub

	<Fact>
	Public Sub PrivacyZeroOpensThePackagePageAtOnce()
		Dim group As Long = Site.Share("-n", "Holiday", Site.File("a.txt"))
		' With no privacy option, a remote visitor gets the page at once, and the opening is
		' recorded as PackageOpened.
		Assert.Contains("<h2>Holiday</h2>", New Visitor(True).Open(SiteFixture.Link(group)).Text)
		Assert.Contains("PackageOpened", Site.History(group, "PackageOpened"))
	End Sub

	<Fact>
	Public Sub EachPrivacyAsksForItsLogin()
		Assert.Contains("Please enter your name", New Visitor(True).Open(SiteFixture.Link(Site.Share("-p", "1", Site.File("a.txt")))).Text)
		' A local visitor gets a privacy 1 page without a name form.
		Assert.Contains("<h2>", New Visitor().Open(SiteFixture.Link(Site.Share("-p", "1", Site.File("a.txt")))).Text)
		Assert.Contains("Please enter your password", New Visitor().Open(SiteFixture.Link(Site.Share("-p", "2", "-w", "pw", Site.File("a.txt")))).Text)
		Assert.Contains("Please enter your login", New Visitor().Open(SiteFixture.Link(Site.Share("-p", "3", Site.File("a.txt")))).Text)
	End Sub

	<Fact>
	Public Sub ExpiredRemovedAndUnknownPackagesAreRefused()
		Dim expired As Long = Site.Share("-e", "2020-01-01", Site.File("a.txt"))
		Assert.StartsWith("Access denied." & vbCrLf & "This package has Expired.", New Visitor().Open(SiteFixture.Link(expired)).Text)
		Assert.Contains("HasExpired", Site.History(expired, "HasExpired"))
		Assert.Contains("<h2>", New Visitor().Open(SiteFixture.Link(Site.Share("-e", "2099-01-01", Site.File("a.txt")))).Text)
		Assert.StartsWith("Access denied. This package has been removed", New Visitor().Open(SiteFixture.Link(Site.Share("-i", Site.File("a.txt")))).Text)
		' An unknown id, an inactive package and a session with no package all answer the same
		' removed message.
		Assert.StartsWith("Access denied. This package has been removed", New Visitor().Open(SiteFixture.Link(987654)).Text)
		Assert.StartsWith("Access denied. This package has been removed", New Visitor().Open("Frmlogin.aspx?id=redirect!local").Text)
		' A login page without an id gets its own refusal text.
		Assert.StartsWith("Access denied [006]", New Visitor().Open("Frmlogin.aspx").Text)
	End Sub

	<Fact>
	Public Sub NameLoginWantsAName()
		Dim link As String = SiteFixture.Link(Site.Share("-p", "1", Site.File("a.txt")))
		' Posting the name login with an empty name answers a script alert instead of the page.
		Assert.Contains("alert('Please provide your name')", New Visitor(True).LogIn(link).Text)
		Assert.Contains("<h2>", New Visitor(True).LogIn(link, "Joe").Text)
	End Sub

	<Fact>
	Public Sub PasswordLoginWantsThePackagePassword()
		Dim group As Long = Site.Share("-p", "2", "-w", "secret", Site.File("a.txt"))
		' The password check is case-sensitive: "Secret" fails against "secret" and records
		' Login_Failed.
		Assert.Contains("alert('Wrong password')", New Visitor(True).LogIn(SiteFixture.Link(group), "Joe", "Secret").Text)
		Assert.Contains("Login_Failed", Site.History(group, "Login_Failed"))
		Assert.Contains("<h2>", New Visitor(True).LogIn(SiteFixture.Link(group), "Joe", "secret").Text)
	End Sub

	<Fact>
	Public Sub UserLoginWantsAUserOfThisPackageWithItsPassword()
		Dim group As Long = Site.Share("-p", "3", "-u", "bob:pw1", "-u", "ann:pw2", Site.File("a.txt"))
		Dim other As Long = Site.Share("-p", "3", "-u", "eve:pw3", Site.File("a.txt"))
		' Two failures are tried: a right user with another user's password, and a valid user of a
		' different package.
		For Each wrong As String() In {({"bob", "pw2"}), ({"eve", "pw3"})}
			Assert.Contains("alert('Username and password do not match')", New Visitor(True).LogIn(SiteFixture.Link(group), wrong(0), wrong(1)).Text)
		Next
		Assert.Contains("<h2>", New Visitor(True).LogIn(SiteFixture.Link(group), "bob", "pw1").Text)
	End Sub

	<Fact>
	Public Sub PackagePageListsEveryItemWithItsLinks()
		Dim group As Long = Site.Share(Site.File("a.txt"), Site.File("folder"), Site.File("pic.png"), Site.File("movie.flv"))
		Dim items As String() = Site.Items(group)
		Dim page As String = New Visitor().Open(SiteFixture.Link(group)).Text
		' In the HTML, & appears as &amp;. The 13 and 17 byte sizes come from the fixture's a.txt
		' and folder/b.txt.
		For Each part As String In {"FrmItm.aspx?ext=.txt", $"FrmItm.aspx?id={group}!{items(0)}.txt", "13 bytes", Site.File("a.txt"),
			$"FrmItm.aspx?fdr={group}!{items(1)}", "17 bytes", $"FrmItm.aspx?img={items(2)}&amp;s=", $"FrmItm.aspx?flaid={items(3)}", $"FrmItm.aspx?fdr={group}&amp;f=all.zip"}
			Assert.Contains(part, page)
		Next
		' A remote visitor's page must not reveal the disk path.
		Assert.DoesNotContain(Site.File("a.txt"), New Visitor(True).Open(SiteFixture.Link(group)).Text)
	End Sub

	<Fact>
	Public Sub RemoteClientsThatAcceptDeflateGetThePageCompressed()
		Dim link As String = SiteFixture.Link(Site.Share("-n", "Packed", Site.File("a.txt")))
		Dim answer As Answer = New Visitor(True).Open(link, acceptEncoding:="deflate")
		Assert.Equal("deflate", answer.Headers("Content-Encoding"))
		Using page As New StreamReader(New DeflateStream(New MemoryStream(answer.Body), CompressionMode.Decompress))
			Assert.Contains("<h2>Packed</h2>", page.ReadToEnd())
		End Using
		' A local visitor asking for deflate still gets a plain body, which Text can read
		' directly.
		Assert.Contains("<h2>Packed</h2>", New Visitor().Open(link, acceptEncoding:="deflate").Text)
	End Sub

	<Fact>
	Public Sub PackagePartAnswersTheItemAtItsPosition()
		Dim group As Long = Site.Share(Site.File("a.txt"), Site.File("pic.png"))
		' Part indexes start at 0, so part=1 is the second shared item, pic.png.
		Dim part As String = New Visitor().Open($"FrmItm.aspx?part=1@{group}").Text
		Assert.StartsWith("<tr>", part)
		Assert.Contains(">pic.png</a>", part)
		Assert.Equal("", New Visitor().Open($"FrmItm.aspx?part=99@{group}").Text)
	End Sub

	<Fact>
	Public Sub EachFileTypeGetsItsOwnIcon()
		Dim pdf As Answer = New Visitor().Open("FrmItm.aspx?ext=.pdf")
		Assert.Equal("image/jpeg", pdf.Headers("Content-Type"))
		' Different extensions must give different icon bytes.
		Assert.NotEqual(pdf.Body, New Visitor().Open("FrmItm.aspx?ext=.txt").Body)
	End Sub

	<Fact>
	Public Sub ThumbnailIsThePictureScaledToTheSize()
		Dim items As String() = Site.Items(Site.Share(Site.File("pic.png"), Site.File("a.txt")))
		Using thumbnail As Drawing.Image = Drawing.Image.FromStream(New MemoryStream(New Visitor().Open($"FrmItm.aspx?img={items(0)}&s=50").Body))
			Assert.Equal(Drawing.Imaging.ImageFormat.Jpeg.Guid, thumbnail.RawFormat.Guid)
			' The fixture's 200×100 picture scaled to 50 becomes 50×25.
			Assert.Equal({50, 25}, {thumbnail.Width, thumbnail.Height})
		End Using
		Assert.Empty(New Visitor().Open($"FrmItm.aspx?img={items(1)}&s=50").Body)
		' A size that is not a number answers status 500, which the request turns into a
		' WebException.
		Dim failed As WebException = Assert.Throws(Of WebException)(Function() New Visitor().Open($"FrmItm.aspx?img={items(0)}&s=big"))
		Assert.Equal(HttpStatusCode.InternalServerError, CType(failed.Response, HttpWebResponse).StatusCode)
	End Sub

	<Fact>
	Public Sub WebDirectoryFilesComeFromTheSiteFolderOnly()
		Assert.Contains("<xsl:stylesheet", New Visitor().Open("FrmItm.aspx?dir=Package.xslt").Text)
		' A path leading out of the site folder is refused and echoed back in the refusal.
		Assert.Equal("Access denied ../x", New Visitor().Open("FrmItm.aspx?dir=../x").Text)
	End Sub
End Class
