Imports System.IO.Compression

''' <summary>Downloads of a file, a folder or the whole package, the video stream and the progress.</summary>
<Collection("site")>
Public Class DownloadTests
	''' <summary>
	''' One server and database are shared by every class in the "site" collection. xUnit runs those
	''' tests one at a time.
	''' </summary>
	Private ReadOnly Site As SiteFixture

	Public Sub New(site As SiteFixture)
		Me.Site = site
	End Sub

	<Fact>
	Public Sub OpenedPackageDownloadsTheFileAndRecordsIt()
		Dim group As Long = Site.Share(Site.File("a.txt"))
		Dim visitor As New Visitor(True)
		' Opening the package link first puts it into the visitor's session. Without that, a
		' download is sent to the login page.
		visitor.Open(SiteFixture.Link(group))
		Dim file As Answer = visitor.Open($"FrmItm.aspx?id={group}!{Site.Items(group)(0)}.txt")
		Assert.Equal("hello outPost", file.Text)
		Assert.Equal("attachment; filename=a.txt;", file.Headers("Content-Disposition"))
		' History waits until Start and Finish appear, since they may be written later by pool
		' threads. Sorting makes the check independent of write order, and exactly these three
		' events are expected.
		Assert.Equal({"Finish", "PackageOpened", "Start"}, Site.History(group, "Start", "Finish").OrderBy(Function(e) e))
		Assert.True(Site.Printed($"RaiseHttpEvent Finish group={group} "))
	End Sub

	<Fact>
	Public Sub NotLoggedInVisitorLogsInFirstThenGetsTheFile()
		Dim group As Long = Site.Share("-p", "2", "-w", "secret", Site.File("a.txt"))
		Dim download As String = $"FrmItm.aspx?id={group}!{Site.Items(group)(0)}.txt"
		Dim visitor As New Visitor(True)
		' Without a login, the download answers a zero-second refresh to the login page rather
		' than the file.
		Assert.Equal("0;URL=Frmlogin.aspx?id=redirect!local", visitor.Open(download).Headers("Refresh"))
		Assert.Contains("Please enter your password", visitor.Open("Frmlogin.aspx?id=redirect!local").Text)
		Dim answer As Answer = visitor.LogIn("Frmlogin.aspx?id=redirect!local", "Joe", "secret")
		Assert.Equal("Downloading File...", answer.Text)
		' After login, the page refreshes back to the same download after one second.
		Assert.Equal("1;URL=/" & download, answer.Headers("Refresh"))
		Assert.Equal("hello outPost", visitor.Open(download).Text)
	End Sub

	<Fact>
	Public Sub DownloadErrorsAnswerTheirPages()
		' gone.txt exists when it is shared and is deleted afterwards, so its item stays in the
		' database but not on disk.
		IO.File.WriteAllText(Site.File("gone.txt"), "soon gone")
		Dim group As Long = Site.Share("-m", "1", Site.File("a.txt"), Site.File("gone.txt"))
		Dim items As String() = Site.Items(group)
		IO.File.Delete(Site.File("gone.txt"))
		Dim visitor As New Visitor()
		visitor.Open(SiteFixture.Link(group))
		Assert.Contains("File not found", visitor.Open($"FrmItm.aspx?id={group}!{items(1)}.txt").Text)
		Assert.Equal("hello outPost", visitor.Open($"FrmItm.aspx?id={group}!{items(0)}.txt").Text)
		' This waits for the first Start to be stored, because the limit check counts stored Start
		' events. Without it, the second request could still pass.
		Site.History(group, "Start")
		Assert.Contains("maximum number", visitor.Open($"FrmItm.aspx?id={group}!{items(0)}.txt").Text)
		Dim expired As Long = Site.Share("-e", "2020-01-01", Site.File("a.txt"))
		Assert.Equal("Access denied." & vbCrLf & "This package has Expired.", New Visitor().Open($"FrmItm.aspx?id={expired}!{Site.Items(expired)(0)}.txt").Text)
	End Sub

	<Fact>
	Public Sub FolderAndWholePackageComeAsZips()
		Dim group As Long = Site.Share("-n", "Zipped", Site.File("a.txt"), Site.File("folder"))
		Dim visitor As New Visitor()
		' The whole-package zip also needs the package opened first.
		Assert.Equal("0;URL=Frmlogin.aspx?id=redirect!local", visitor.Open($"FrmItm.aspx?fdr={group}&f=all.zip").Headers("Refresh"))
		visitor.Open(SiteFixture.Link(group))
		Using folder As New ZipArchive(New MemoryStream(visitor.Open($"FrmItm.aspx?fdr={group}!{Site.Items(group)(1)}").Body))
			Assert.Equal({"folder/b.txt"}, folder.Entries.Select(Function(e) e.FullName))
		End Using
		Dim all As Answer = visitor.Open($"FrmItm.aspx?fdr={group}&f=all.zip")
		Assert.Equal("attachment; filename=Zipped.zip;", all.Headers("Content-Disposition"))
		Using package As New ZipArchive(New MemoryStream(all.Body))
			' Entries follow item order, and the folder keeps its name as a prefix.
			Assert.Equal({"a.txt", "folder/b.txt"}, package.Entries.Select(Function(e) e.FullName))
		End Using
		' No Zipped.zip may remain anywhere under the temporary folder once the answer is sent.
		Assert.Empty(Directory.GetFiles(Path.GetTempPath(), "Zipped.zip", SearchOption.AllDirectories))
	End Sub

	<Fact>
	Public Sub VideoStreamsFromThePosition()
		Dim item As String = Site.Items(Site.Share(Site.File("movie.flv")))(0)
		Dim movie As Byte() = IO.File.ReadAllBytes(Site.File("movie.flv"))
		Assert.Equal(movie, New Visitor().Open($"FrmItm.aspx?flaid={item}").Body)
		Dim header As Byte() = {&H46, &H4C, &H56, 1, 1, 0, 0, 0, 9, 0, 0, 0, 9}
		' With p=100, the body is a fixed 13-byte header followed by the file from byte 100
		' onward.
		Assert.Equal(header.Concat(movie.Skip(100)), New Visitor().Open($"FrmItm.aspx?flaid={item}&p=100").Body)
	End Sub

	<Fact>
	Public Sub LongDownloadSendsItsProgressToTheDesktopClient()
		' A VB array's bound is its last index, so this array holds 1000001 zero bytes.
		IO.File.WriteAllBytes(Site.File("big.bin"), New Byte(1000000) {})
		Dim group As Long = Site.Share("-b", "50", Site.File("big.bin"))
		Dim visitor As New Visitor()
		visitor.Open(SiteFixture.Link(group))
		Assert.Equal(1000001, visitor.Open($"FrmItm.aspx?id={group}!{Site.Items(group)(0)}.bin").Body.Length)
		Assert.True(Site.Printed($"SetProgressBar group={group} "))
		' The remaining-time text shows minutes, with hours in front once it reaches an hour.
		Assert.Matches($"SetProgressBar group={group} .* left: (\d+ hr )?\d+ min ", Site.Output.ToString())
	End Sub

	<Fact>
	Public Sub TimeLeftFollowsTheSpeedSoFar()
		' The expected strings fit remaining bytes divided by bytes per second so far. For
		' example, (1000−100)/100 = 9 s, and (10000000−1000)/1000 = 9999 s = 2 hr 46 min, with
		' seconds dropped once hours show.
		Assert.Equal("0 min 9 sec", outPost.Shared.Main.GetDownloadDetails(1000, 100, 1))
		Assert.Equal("2 hr 46 min ", outPost.Shared.Main.GetDownloadDetails(10000000, 1000, 1))
		' Nothing done and no time gone should still give "0 min 0 sec".
		Assert.Equal("0 min 0 sec", outPost.Shared.Main.GetDownloadDetails(1000, 0, 0))
	End Sub
End Class
