Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>Serves a copy of the site from a temporary folder named outPost, with its own App_Data,
''' started as the README's start command starts it, and makes the files that packages share.</summary>
Public Class SiteFixture
	Implements IDisposable

	Public Const Port As Integer = 18080
	''' <summary>
	''' Four levels up from the test binaries is taken to be the repository root.
	''' </summary>
	Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
	''' <summary>
	''' A fresh folder per run keeps runs from sharing files or a database.
	''' </summary>
	Public ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "outPost-tests-" & Guid.NewGuid().ToString("N"))
	Public ReadOnly Site As String = Path.Combine(Work, "outPost")
	''' <summary>What the server writes: the desktop client stand-in's lines.</summary>
	Public ReadOnly Output As New StringBuilder()
	Private ReadOnly Server As Process

	Public Sub New()
		' The site is copied without build "obj" folders and without any .db file, so each run
		' starts without a database file.
		For Each source As String In Directory.GetFiles(Path.Combine(Root, "outPost"), "*", SearchOption.AllDirectories).Where(Function(f) Not f.Contains("/obj/") AndAlso Not f.EndsWith(".db"))
			Dim target As String = Site & source.Substring(Path.Combine(Root, "outPost").Length)
			Directory.CreateDirectory(Path.GetDirectoryName(target))
			IO.File.Copy(source, target)
		Next
		' These give fixed sizes the tests rely on: a.txt is 13 bytes, folder/b.txt 17 bytes,
		' pic.png 200×100 pixels, and movie.flv 3000 bytes of i mod 251.
		Directory.CreateDirectory(File("folder"))
		IO.File.WriteAllText(File("a.txt"), "hello outPost")
		IO.File.WriteAllText(File("folder/b.txt"), "inside the folder")
		Using picture As New Drawing.Bitmap(200, 100)
			picture.Save(File("pic.png"), Drawing.Imaging.ImageFormat.Png)
		End Using
		IO.File.WriteAllBytes(File("movie.flv"), Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 251)).ToArray())
		Server = Start("bash", Path.Combine(Root, "serve.sh"), Site, Port.ToString())
		' Output lines arrive on another thread, so every access to Output locks it, as Printed
		' does.
		AddHandler Server.OutputDataReceived, Sub(sender, e)
												  SyncLock Output
													  Output.AppendLine(e.Data)
												  End SyncLock
											  End Sub
		' Reading starts only after the handler is attached, so no line is missed.
		Server.BeginOutputReadLine()
		Dim started As Date = Date.Now
		Do
			Threading.Thread.Sleep(500)
			Try
				' The loop polls every half second. Connection errors are swallowed for two
				' minutes, after which the WebException escapes and the fixture fails to build.
				If New Visitor().Open("FrmTest.aspx").Text = "Test OK" Then Exit Do
			Catch ex As WebException When Date.Now - started < TimeSpan.FromMinutes(2)
			End Try
		Loop
	End Sub

	''' <summary>A file of the shared files' folder.</summary>
	Public Function File(name As String) As String
		' Shared files live outside the site copy, under Work/files.
		Return Path.Combine(Work, "files", name)
	End Function

	''' <summary>Shares a package through the desktop client's stand-in and answers its GroupIdentifier.</summary>
	Public Function Share(ParamArray args As String()) As Long
		Dim client As Process = Start("bash", {Path.Combine(Root, "stubs/share.sh")}.Concat(args).ToArray())
		Dim link As String = client.StandardOutput.ReadToEnd()
		client.WaitForExit()
		' The group id is read from the printed link. If the link is missing, the match yields "",
		' which CLng rejects with an exception.
		Return CLng(Regex.Match(link, "id=(\d+)!").Groups(1).Value)
	End Function

	Public Shared Function Link(group As Long) As String
		Return "Frmlogin.aspx?id=" & group & "!1"
	End Function

	''' <summary>Runs a query on the site's database, the values bound to @p0, @p1, ...; answers its lines.</summary>
	Public Function Query(sql As String, ParamArray values As Object()) As String()
		Dim sqlite As Process = Start("sqlite3", Path.Combine(Site, "App_Data/outPost.db"))
		' This waits up to 10 seconds for a lock the server may hold instead of failing at once.
		sqlite.StandardInput.WriteLine(".timeout 10000")
		For i As Integer = 0 To values.Length - 1
			sqlite.StandardInput.WriteLine(".parameter set @p{0} {1}", i, values(i))
		Next
		sqlite.StandardInput.WriteLine(sql)
		' Closing input ends the sqlite3 session, so ReadToEnd can return.
		sqlite.StandardInput.Close()
		' Each result row is one line, and empty lines are dropped.
		Return sqlite.StandardOutput.ReadToEnd().Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
	End Function

	Public Function Items(group As Long) As String()
		' This follows the same ItemIdentifier order as the site, so index 0 is the first shared
		' file.
		Return Query("SELECT ItemIdentifier FROM Items WHERE GroupIdentifier = @p0 ORDER BY ItemIdentifier;", group)
	End Function

	''' <summary>The events of the history for a package, waiting for the ones that pool threads still write.</summary>
	Public Function History(group As Long, ParamArray expected As String()) As String()
		Dim events As String() = {}
		' The loop polls up to 50 times at 100 ms, about 5 seconds. It returns the last read even
		' if some expected events never appear, and with none expected it returns the first read.
		For i As Integer = 1 To 50
			events = Query("SELECT EventAction FROM HistoryEvents WHERE GroupIdentifier = @p0 ORDER BY rowid;", group)
			If expected.All(Function(e) events.Contains(e)) Then Exit For
			Threading.Thread.Sleep(100)
		Next
		Return events
	End Function

	''' <summary>Whether the server has written the text, waiting for what pool threads still write.</summary>
	Public Function Printed(text As String) As Boolean
		' This gives the same roughly 5-second wait as History, for lines printed by pool threads.
		For i As Integer = 1 To 50
			SyncLock Output
				If Output.ToString().Contains(text) Then Return True
			End SyncLock
			Threading.Thread.Sleep(100)
		Next
		Return False
	End Function

	Private Function Start(program As String, ParamArray args As String()) As Process
		' Each argument is wrapped in double quotes, and every child process gets OUTPOST_SITE
		' pointing at the site copy.
		Dim info As New ProcessStartInfo(program, String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
			.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True}
		info.EnvironmentVariables("OUTPOST_SITE") = Site
		Return Process.Start(info)
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		' kill with no signal sends TERM. The wait of up to 10 seconds lets the server stop before
		' its folder, including the database, is deleted.
		Process.Start("kill", Server.Id.ToString()).WaitForExit()
		Server.WaitForExit(10000)
		Directory.Delete(Work, True)
	End Sub
End Class

''' <summary>
''' xUnit builds one SiteFixture for every class in this collection and disposes it after the last
''' test.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
	Implements ICollectionFixture(Of SiteFixture)
End Class

Public Class Answer
	Public Headers As WebHeaderCollection
	Public Body As Byte()

	Public ReadOnly Property Text As String
		Get
			' The body is decoded as UTF-8 whatever its type; for a compressed body this is not
			' readable text.
			Return Encoding.UTF8.GetString(Body)
		End Get
	End Property
End Class

''' <summary>A browser with its own session; a remote one asks from 127.0.0.2.</summary>
Public Class Visitor
	''' <summary>
	''' Each visitor keeps its own cookies, and with them its own session.
	''' </summary>
	Private ReadOnly Cookies As New CookieContainer()
	Private ReadOnly Address As IPAddress

	Public Sub New(Optional remote As Boolean = False)
		Address = IPAddress.Parse(If(remote, "127.0.0.2", "127.0.0.1"))
	End Sub

	Public Function Open(page As String, Optional form As String = Nothing, Optional acceptEncoding As String = Nothing) As Answer
		Dim request As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:" & SiteFixture.Port & "/" & page), HttpWebRequest)
		request.CookieContainer = Cookies
		' Without keep-alive, and with a connection group per address, no pooled connection from
		' one source address is reused by another visitor.
		request.KeepAlive = False
		request.ConnectionGroupName = Address.ToString()
		' Port 0 lets the system choose the source port.
		request.ServicePoint.BindIPEndPointDelegate = Function(point, remote, retries) New IPEndPoint(Address, 0)
		If acceptEncoding IsNot Nothing Then request.Headers("Accept-Encoding") = acceptEncoding
		If form IsNot Nothing Then
			request.Method = "POST"
			request.ContentType = "application/x-www-form-urlencoded"
			Dim data As Byte() = Encoding.UTF8.GetBytes(form)
			Using stream As Stream = request.GetRequestStream()
				stream.Write(data, 0, data.Length)
			End Using
		End If
		' A status other than success makes GetResponse throw a WebException instead of returning.
		Using response As WebResponse = request.GetResponse(), body As New MemoryStream()
			response.GetResponseStream().CopyTo(body)
			Return New Answer With {.Headers = response.Headers, .Body = body.ToArray()}
		End Using
	End Function

	''' <summary>Fills the login form of the page with the name and password and posts it back with the Login/OK button.</summary>
	Public Function LogIn(page As String, Optional name As String = "", Optional password As String = "") As Answer
		Dim values As New Dictionary(Of String, String) From {{"TxtUserName", name}, {"TxtPassword", password}}
		' Every input on the page is posted back, with the name and password fields replaced and
		' all others keeping their HTML-decoded values.
		Dim form As String = String.Join("&",
			From input As Match In Regex.Matches(Open(page).Text, "<input [^>]*>")
			Let field As String = Regex.Match(input.Value, "name=""([^""]*)""").Groups(1).Value
			Let value As String = If(values.ContainsKey(field), values(field), WebUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value))
			Select field & "=" & Uri.EscapeDataString(value))
		Return Open(page, form)
	End Function
End Class
