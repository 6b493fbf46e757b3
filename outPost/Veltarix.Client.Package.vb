Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Compression
Imports Veltarix.Client.Main

Namespace Global.Veltarix.Client.Package

	Public Module Events
		''' <summary>
		''' RequestGetSingleFile and AddRecordToHistoryEvents use these member names as text, not
		''' their numbers. AddRecordToHistoryEvents stores action.ToString(), and
		''' RequestGetSingleFile counts past downloads by the text of Start. Renaming a member
		''' therefore splits stored history and resets download counts.
		''' </summary>
		Public Enum EventAction
			HasExpired
			PackageRemoved
			Login_Failed
			PackageOpened
			DownloadError
			DownloadAttemptRichedMaximumNumber
			InProgress
			Start
			Cancel
			Finish
			Error_
		End Enum
	End Module

	Public Module Methods

		''' <summary>
		''' NoError is 0, so a new SessionStructure reads as NoError until one of the request checks
		''' sets a case.
		''' </summary>
		Public Enum ErrorCase
			NoError = 0
			FileNotExist
			DownloadAttemptsOverquoted
			IncorrectGroupAuthentication
			IncorrectGroupIdentifier
			PartFilesIdentifierNotFound
			UserAuthenticationError
		End Enum

		''' <summary>
		''' Carries one request's ids, names and outcome between the request methods, the history
		''' writer and the desktop client calls. The request methods fill it and return it even on
		''' failure, so callers must read Error before using the paths.
		''' </summary>
		Public Class SessionStructure
			Public GroupIdentifier As Long
			Public GroupEventUnicID As String
			''' <summary>
			''' AddRecordToHistoryEvents stores this as EventID when it is not Nothing, and falls
			''' back to GroupEventUnicID otherwise.
			''' </summary>
			Public ItemEventUnicID As String
			Public LoginUserName As String
			Public LoginPassword As String
			Public PackageName As String
			Public ItemFullName As String
			''' <summary>
			''' RequestGetMultipleFiles sets this to the zip it creates inside a fresh temporary
			''' folder.
			''' </summary>
			Public TempFileToDelete As String
			Public LoginUserID As Long
			Public ItemIdentifier As Long
			Public ItemProgBarTotalLength As Long
			Public Bandwidth As Integer
			Public IsLocal As Boolean
			Public [Error] As ErrorCase
		End Class

		''' <summary>
		''' Every query that splices this in must alias Packages as p. OpenPackage reads these exact
		''' column names, and the PackageID alias lets a LEFT JOIN show a missing package as DBNull.
		''' </summary>
		Private Const PackageColumns As String = "p.GroupIdentifier AS PackageID, p.PackageName, p.Bandwidth, p.InActive, p.IsExpirationDate, p.ExpirationDate, p.MaxDownloads"

		''' <summary>Takes the package's values into the structure; False when the package is inactive or expired.</summary>
		Private Function OpenPackage(row As DataRow, s As SessionStructure) As Boolean
			' The values are copied before the check, so a refused package still leaves its name
			' and bandwidth in the structure. The caller must rule out a DBNull PackageID first,
			' because CLng would throw on it.
			s.GroupIdentifier = CLng(row("PackageID"))
			s.PackageName = row("PackageName").ToString()
			s.Bandwidth = CInt(row("Bandwidth"))
			' The result is False when InActive is set, or when expiry is on and now is past
			' ExpirationDate; for example, an expiry of 2020-01-01 gives False. AndAlso skips
			' ExpirationDate entirely when IsExpirationDate is off.
			Return Not CBool(row("InActive")) AndAlso Not (CBool(row("IsExpirationDate")) AndAlso DateAndTime.Now > CDate(row("ExpirationDate")))
		End Function

		''' <summary>One file of a package, checked against its package's rules.</summary>
		Public Function RequestGetSingleFile(ItemIdentifier As Long, LoginUserID As Long) As SessionStructure
			Dim s As New SessionStructure With {.ItemIdentifier = ItemIdentifier, .LoginUserID = LoginUserID}
			' A single query fetches the item, its package columns and a count of this item's
			' Start events. The LEFT JOIN keeps the item row when its package is gone, which lets
			' a missing package be told apart from a missing item.
			Dim row As DataRow = iData.db.GetSingleRow(db.GetRows("SELECT i.GroupIdentifier, i.ItemFullName, " & PackageColumns &
				", (SELECT COUNT(*) FROM HistoryEvents h WHERE h.ItemIdentifier = i.ItemIdentifier AND h.EventAction = @p1) AS Downloads" &
				" FROM Items i LEFT JOIN Packages p ON p.GroupIdentifier = i.GroupIdentifier WHERE i.ItemIdentifier = @p0", ItemIdentifier, EventAction.Start.ToString()))
			' An unknown ItemIdentifier returns at once, leaving GroupIdentifier and ItemFullName
			' unset.
			If row Is Nothing Then
				s.Error = ErrorCase.FileNotExist
				Return s
			End If
			s.GroupIdentifier = CLng(row("GroupIdentifier"))
			s.ItemFullName = row("ItemFullName").ToString()
			' The first failing check wins, in this order: package gone, package inactive or
			' expired, file missing on disk, download limit.
			If IsDBNull(row("PackageID")) Then
				s.Error = ErrorCase.IncorrectGroupIdentifier
			ElseIf Not OpenPackage(row, s) Then
				s.Error = ErrorCase.IncorrectGroupAuthentication
			ElseIf Not File.Exists(s.ItemFullName) Then
				s.Error = ErrorCase.FileNotExist
			ElseIf CLng(row("MaxDownloads")) > 0 AndAlso CLng(row("Downloads")) >= CLng(row("MaxDownloads")) Then
				s.Error = ErrorCase.DownloadAttemptsOverquoted
			End If
			Return s
		End Function

		''' <summary>A folder item (AllItems False) or a whole package (AllItems True) as a zip in a new temporary folder.</summary>
		Public Function RequestGetMultipleFiles(Identifier As Long, AllItems As Boolean, LoginUserID As Long, ZipPassword As String, IncludeSubFolders As Boolean) As SessionStructure
			' Identifier is a package id when AllItems is True and an item id otherwise, yet it
			' goes into ItemIdentifier in both cases.
			Dim s As New SessionStructure With {.ItemIdentifier = Identifier, .LoginUserID = LoginUserID}
			Dim paths As IEnumerable(Of String)
			Dim row As DataRow
			If AllItems Then
				' Paths follow ItemsSQL order, and the Select is deferred: it runs when paths.All
				' and the zip loop enumerate it.
				row = iData.db.GetSingleRow(db.GetRows("SELECT " & PackageColumns & " FROM Packages p WHERE p.GroupIdentifier = @p0", Identifier))
				If row IsNot Nothing Then paths = PackageItems(Identifier).Rows.Cast(Of DataRow).Select(Function(item) item("ItemFullName").ToString())
			Else
				' Unlike the single-file query, this is an inner JOIN. An item whose package is
				' gone gives no row and ends as PartFilesIdentifierNotFound.
				row = iData.db.GetSingleRow(db.GetRows("SELECT i.ItemFullName, " & PackageColumns & " FROM Items i JOIN Packages p ON p.GroupIdentifier = i.GroupIdentifier WHERE i.ItemIdentifier = @p0", Identifier))
				If row IsNot Nothing Then paths = {row("ItemFullName").ToString()}
			End If
			If row Is Nothing Then
				s.Error = ErrorCase.PartFilesIdentifierNotFound
			ElseIf Not OpenPackage(row, s) Then
				s.Error = ErrorCase.IncorrectGroupAuthentication
			ElseIf Not paths.All(Function(p) File.Exists(p) OrElse Directory.Exists(p)) Then
				s.Error = ErrorCase.FileNotExist
			Else
				' A GUID folder lets two requests for the same package name build their zips side
				' by side without colliding.
				Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
				Directory.CreateDirectory(folder)
				' Package "Zipped" gives <temp>/<guid>/Zipped.zip. A folder item ending in
				' "folder" gives folder.zip.
				s.ItemFullName = Path.Combine(folder, If(AllItems, s.PackageName, Path.GetFileName(paths(0))) & ".zip")
				s.TempFileToDelete = s.ItemFullName
				Using zip As ZipArchive = ZipFile.Open(s.ItemFullName, ZipArchiveMode.Create)
					For Each itemPath As String In paths
						Dim parent As String = Path.GetDirectoryName(itemPath)
						' A folder is added with all its files at every depth, while a file item
						' is added alone.
						For Each f As String In If(Directory.Exists(itemPath), Directory.GetFiles(itemPath, "*", SearchOption.AllDirectories), {itemPath})
							' Entry names are relative to the item's parent folder, so a folder
							' keeps its own name as a prefix. With parent ".../files",
							' ".../files/folder/b.txt" becomes "folder/b.txt" and
							' ".../files/a.txt" becomes "a.txt".
							zip.CreateEntryFromFile(f, f.Substring(parent.Length + 1))
						Next
					Next
				End Using
			End If
			Return s
		End Function

		''' <summary>A small JPEG icon for a file type, with the extension written on it.</summary>
		Public Function RequestGetIconStream(Extension As String) As MemoryStream
			' Callers must handle Nothing for a missing extension.
			If String.IsNullOrEmpty(Extension) Then Return Nothing
			' The icon is 48×48 pixels with an 18-pixel blue band at the bottom. The band carries
			' the extension upper-cased with leading dots removed, so ".pdf" shows "PDF" and each
			' extension yields different bytes.
			Using icon As New Bitmap(48, 48), g As Graphics = Graphics.FromImage(icon), font As New Font(FontFamily.GenericSansSerif, 9)
				g.Clear(Color.White)
				g.FillRectangle(Brushes.SteelBlue, 0, 30, 48, 18)
				g.DrawString(Extension.TrimStart("."c).ToUpper(), font, Brushes.White, 2, 32)
				' ToJpeg copies the image into its own stream before Using disposes the bitmap and
				' graphics.
				Return ToJpeg(icon)
			End Using
		End Function

		''' <summary>The item's picture scaled so that its longer side is Size pixels.</summary>
		Public Function RequestGetThumbnail(ItemIdentifier As Long, Size As Short) As MemoryStream
			' An unknown item makes ?. yield Nothing, which CStr turns into "". IsImage then
			' rejects it because "" has no extension.
			Dim fullName As String = iData.Types.CStr(iData.db.GetSingleRow(db.GetRows("SELECT ItemFullName FROM Items WHERE ItemIdentifier = @p0", ItemIdentifier))?("ItemFullName"))
			If Not iMethods.Functions.IsImage(fullName) OrElse Not File.Exists(fullName) Then Return Nothing
			Using picture As Image = Image.FromFile(fullName)
				' The scale maps the longer side to Size. For example, 200×100 with Size 50 gives
				' 0.25, so the thumbnail is 50×25. A Size above the longer side enlarges the
				' picture.
				Dim scale As Double = Size / Math.Max(picture.Width, picture.Height)
				' Math.Max keeps a very thin side at least 1 pixel after rounding.
				Using thumbnail As New Bitmap(picture, Math.Max(1, CInt(picture.Width * scale)), Math.Max(1, CInt(picture.Height * scale)))
					Return ToJpeg(thumbnail)
				End Using
			End Using
		End Function

		''' <summary>
		''' The stream is returned with its position after the written bytes. A reader must rewind
		''' it or use ToArray.
		''' </summary>
		Private Function ToJpeg(picture As Bitmap) As MemoryStream
			Dim stream As New MemoryStream()
			picture.Save(stream, ImageFormat.Jpeg)
			Return stream
		End Function

		''' <summary>The HTML of the package's item at PartIndex (0-based), through the package page's skin; "" past the end.</summary>
		Public Function GetPackagePart(PartIndex As Integer, GroupIdentifier As Long) As String
			Dim items As DataTable = PackageItems(GroupIdentifier)
			' A negative index or one past the last item returns "", not an exception.
			If PartIndex < 0 OrElse PartIndex >= items.Rows.Count Then Return ""
			' IsLocal is False here, so a part never carries the item's disk path.
			Return ApplySkin(ItemElement(items.Rows(PartIndex), False))
		End Function

	End Module

End Namespace
