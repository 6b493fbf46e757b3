Imports System.Configuration
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Xml.Linq
Imports System.Xml.Xsl
Imports Veltarix.Client.Package.Events
Imports Veltarix.Client.Package.Methods

Namespace Global.Veltarix.Client

	''' <summary>
	''' RegisterComponents must run before any other member here, since db stays Nothing until then.
	''' </summary>
	Public Module Main

		Public db As iData.db
		Public VeltarixDefaultWebDirectory As String
		Public Const LoginURL As String = "Frmlogin.aspx?id="

		''' <summary>
		''' Ordering by ItemIdentifier fixes item positions: part indexes, page order and zip order
		''' all rely on it.
		''' </summary>
		Private Const ItemsSQL As String = "SELECT ItemIdentifier, GroupIdentifier, ItemFullName FROM Items WHERE GroupIdentifier = @p0 ORDER BY ItemIdentifier"

		''' <summary>Opens the database and finds the web directory: the parent of the site's own folder.</summary>
		Public Sub RegisterComponents(runTime As iData.iProvider.runTimeType)
			db = New iData.db(ConfigurationManager.ConnectionStrings("outPost").ConnectionString)
			' The trailing separator is trimmed first, otherwise GetParent would return the site
			' folder itself. For example, "/srv/site/outPost/" becomes "/srv/site/outPost" and
			' then "/srv/site".
			VeltarixDefaultWebDirectory = Directory.GetParent(HttpRuntime.AppDomainAppPath.TrimEnd("/"c, "\"c)).FullName
		End Sub

		''' <summary>True when the request comes from this machine.</summary>
		Public Function IsLocalConnection(address As String) As Boolean
			' Any other address counts as local only if its text equals an address assigned to one
			' of this machine's network interfaces.
			If address = "127.0.0.1" OrElse address = "::1" Then Return True
			Return NetworkInterface.GetAllNetworkInterfaces().Any(Function(ni) ni.GetIPProperties().UnicastAddresses.Any(Function(ua) ua.Address.ToString() = address))
		End Function

		''' <summary>The owner's user id.</summary>
		Public Function Get_UserID() As String
			' Nothing when the UserID key is absent from appSettings.
			Return ConfigurationManager.AppSettings("UserID")
		End Function

		''' <summary>The local account, under which a local visitor is logged in.</summary>
		Public Function Get_UserName() As String
			' This is the account the server process runs under.
			Return Environment.UserName
		End Function

		''' <summary>
		''' The GroupIdentifier parameter is not put into the text, so the caller must bind it as
		''' the first value passed to GetRows.
		''' </summary>
		Public Function LogInFunctionSQL(GroupIdentifier As Long) As String
			Return "SELECT Privacy_, PasswordValue, PackageName, Bandwidth, IsExpirationDate, ExpirationDate, InActive FROM Packages WHERE GroupIdentifier = @p0"
		End Function

		Public Function LogInSQL(UserName As String, Password As String, GroupIdentifier As Long) As String
			' Values bind in order: UserName, Password, GroupIdentifier. The group filter stops a
			' user of another package from matching. IsMatch above 0 means success, and UserID_ is
			' NULL when nothing matched.
			Return "SELECT COUNT(*) AS IsMatch, MAX(UserID_) AS UserID_ FROM PackageUsers WHERE UserName = @p0 AND Password = @p1 AND GroupIdentifier = @p2"
		End Function

		''' <summary>The package page: the package as XML through the skin; "" for an unknown package.</summary>
		Public Function CreateXSLTResponse(GroupIdentifier As String, IsLocal As Boolean) As String
			' An unknown package returns "" before any item is read.
			Dim package As DataRow = iData.db.GetSingleRow(db.GetRows("SELECT PackageName FROM Packages WHERE GroupIdentifier = @p0", GroupIdentifier))
			If package Is Nothing Then Return ""
			Dim xml As New XElement("package", New XAttribute("id", GroupIdentifier), New XAttribute("name", package("PackageName")))
			' Items are added in ItemsSQL order, so part indexes match their rows on the page.
			For Each item As DataRow In PackageItems(CLng(GroupIdentifier)).Rows
				xml.Add(ItemElement(item, IsLocal))
			Next
			Return ApplySkin(xml)
		End Function

		Friend Function PackageItems(GroupIdentifier As Long) As DataTable
			Return db.GetRows(ItemsSQL, GroupIdentifier)
		End Function

		Friend Function ItemElement(item As DataRow, IsLocal As Boolean) As XElement
			Dim fullName As String = item("ItemFullName").ToString()
			Dim isFolder As Boolean = Directory.Exists(fullName)
			' Size counts every file under a folder at any depth, the file itself, or nothing when
			' the path is gone, which gives size 0. For example, a 13-byte a.txt gives "13".
			Dim files As String() = If(isFolder, Directory.GetFiles(fullName, "*", SearchOption.AllDirectories), If(File.Exists(fullName), {fullName}, {}))
			Dim element As New XElement("item",
				New XAttribute("id", item("ItemIdentifier")), New XAttribute("group", item("GroupIdentifier")),
				New XAttribute("name", Path.GetFileName(fullName)), New XAttribute("ext", If(isFolder, "", Path.GetExtension(fullName).ToLower())),
				New XAttribute("folder", isFolder), New XAttribute("image", Not isFolder AndAlso iMethods.Functions.IsImage(fullName)),
				New XAttribute("size", files.Sum(Function(f) New FileInfo(f).Length)))
			' The disk path is only added for a local visitor.
			If IsLocal Then element.Add(New XAttribute("path", fullName))
			Return element
		End Function

		''' <summary>Transforms the XML with the skin in the site folder.</summary>
		Friend Function ApplySkin(xml As XElement) As String
			Dim skin As New XslCompiledTransform()
			' The skin is reloaded and compiled on every call, so edits to Package.xslt apply
			' without a restart.
			skin.Load(Path.Combine(HttpRuntime.AppDomainAppPath, "Package.xslt"))
			Using page As New MemoryStream()
				skin.Transform(xml.CreateReader(), Nothing, page)
				' The position must be rewound after the transform, or ReadToEnd would return "".
				page.Position = 0
				Return New StreamReader(page).ReadToEnd()
			End Using
		End Function

		Public Sub AddRecordToHistoryEvents(action As EventAction, session As SessionStructure)
			' GetRows is used for the INSERT and its empty table is discarded. The item's event id
			' is preferred over the group's as EventID.
			db.GetRows("INSERT INTO HistoryEvents (EventTime, EventAction, GroupIdentifier, ItemIdentifier, LoginUserName, EventID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
				DateTime.Now, action.ToString(), session.GroupIdentifier, session.ItemIdentifier, session.LoginUserName, If(session.ItemEventUnicID, session.GroupEventUnicID))
		End Sub

	End Module

End Namespace
