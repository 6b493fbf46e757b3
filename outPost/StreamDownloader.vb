Imports System.Web
Imports Microsoft.VisualBasic
Imports System
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web.Services
Imports outPost.[Shared].Main
Imports Veltarix.Client
Imports Veltarix.Client.Instanse
Imports Veltarix.Client.Package.Events
Imports Veltarix.Client.Package.Methods
Imports System.Threading

Imports iMethods.Functions
Imports System.Timers

Public Class StreamDownloader
	Implements IHttpHandler
	''' <summary>
	''' The timer ticks once a second on a pool thread. Each tick sets StartSampling and counts
	''' CountSeconds, so the write loop reports progress about once a second and GetDownloadDetails
	''' can derive a speed.
	''' </summary>
	Public WithEvents tm As System.Timers.Timer = New System.Timers.Timer(1000)
	''' <summary>
	''' Counts the bytes read since the last progress sample and is reset to zero at each sample.
	''' </summary>
	Dim TotalWrittenBytes As Long = 0
	Dim StartSampling As Boolean = False

	Dim CountSeconds As Long = 0
	Private Sub tm_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tm.Elapsed
		StartSampling = True
		CountSeconds += 1
	End Sub

#Region "Header Constants"
	Const HTTP_HEADER_ACCEPT_RANGES As String = "Accept-Ranges"
	Const HTTP_HEADER_ACCEPT_RANGES_BYTES As String = "bytes"

	Const HTTP_HEADER_CONTENT_TYPE As String = "Content-Type"
	Const HTTP_HEADER_CONTENT_RANGE As String = "Content-Range"
	Const HTTP_HEADER_CONTENT_LENGTH As String = "Content-Length"

	Const HTTP_HEADER_ENTITY_TAG As String = "ETag"
	Const HTTP_HEADER_LAST_MODIFIED As String = "Last-Modified"

	Const HTTP_HEADER_RANGE As String = "Range"
	Const HTTP_HEADER_IF_RANGE As String = "If-Range"
	Const HTTP_HEADER_IF_MATCH As String = "If-Match"
	Const HTTP_HEADER_IF_NONE_MATCH As String = "If-None-Match"
	Const HTTP_HEADER_IF_MODIFIED_SINCE As String = "If-Modified-Since"
	Const HTTP_HEADER_IF_UNMODIFIED_SINCE As String = "If-Unmodified-Since"
	Const HTTP_HEADER_UNLESS_MODIFIED_SINCE As String = "Unless-Modified-Since"

	Const HTTP_METHOD_GET As String = "GET"
	Const HTTP_METHOD_HEAD As String = "HEAD"
#End Region
	Public Event EventDownloads(EventAction As EventAction, ByRef PackageSessionStructure As SessionStructure, ByVal ItemProgBarTotalLength As Long, ItemProgBarCurrentValue As Long, ByRef SD As StreamDownloader)
	Dim ItemSession As SessionStructure
	''' <summary>
	''' The handler is bound to a single item. ProcessRequest streams the ItemFullName of the
	''' session stored here, and this session also supplies the identifiers used for events and
	''' progress.
	''' </summary>
	Public Sub New(ByRef PackageSessionStructure As SessionStructure)
		ItemSession = PackageSessionStructure
		AddHandler EventDownloads, AddressOf DownloadInProgress
	End Sub

	Private Sub DownloadInProgress(EventAction As EventAction, ByRef PackageSessionStructure As SessionStructure, ItemProgBarTotalLength As Long, ItemProgBarCurrentValue As Long, ByRef SD As StreamDownloader)
		' Only the stored ItemSession and the given downloader are forwarded, tagged InProgress.
		' The session and lengths passed in are ignored.
		RaiseHttpEvents(EventAction.InProgress, ItemSession, SD)
	End Sub


	Public Sub ProcessRequest(objContext As HttpContext) Implements IHttpHandler.ProcessRequest


		DownloadFile(objContext, ItemSession.ItemFullName)


	End Sub

#Region "Interface Properties"
	Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
		Get
			Return True
		End Get
	End Property
#End Region
	''' <summary>
	''' The response headers are set and a Start event is raised. The file is then streamed in
	''' Bandwidth-sized blocks, with progress reported about once a second. Finish, Cancel or Error_
	''' is raised at the end, and the Finally block releases the timer, the file and any temporary
	''' copy.
	''' </summary>
	Public Sub DownloadFile(ByRef objContext As HttpContext, ByVal FilePath As String)
		' The entity tag is the item identifier plus the file extension, for example 42 and ".zip"
		' give "42.zip". The If-* check properties compare request headers against it.
		EntityTag = ItemSession.ItemIdentifier.ToString() & Path.GetExtension(FilePath)


		Dim bTransmitted = False


		Dim fs As System.IO.FileStream = Nothing
		Dim objFile As FileInformation

		Dim objResponse As System.Web.HttpResponse = objContext.Response

		Dim lBytesRead As Long
		Dim iRead As Integer
		' The block size comes from the session's Bandwidth. A value of 0 yields an empty buffer,
		' so the first Read returns 0, nothing is sent and Finish is raised.
		Download_Buffer_Size_ = ItemSession.Bandwidth
		BufferData = New Byte(Download_Buffer_Size_ - 1) {}

		Try


			objFile = New FileInformation(FilePath)


			Dim lLength As Long = objFile.Length
			objResponse.Clear()
			objResponse.Buffer = False
			objResponse.BufferOutput = False


			objResponse.ExpiresAbsolute = DateAndTime.Now.AddDays(3)
			objContext.Server.ScriptTimeout = 900000000
			objResponse.StatusCode = 200
			Dim encodedFilename As String
			' HttpUtility.UrlEncode turns spaces into "+". For Netscape the "+" becomes "%20"
			' inside an RFC 5987 filename* parameter. Other browsers get the "+" turned back into
			' a space, so "my file.txt" is sent as "my%20file.txt" or "my file.txt".
			If objContext.Request.Browser.Browser.IndexOf("Netscape") >= 0 Then
				encodedFilename = HttpUtility.UrlEncode(Path.GetFileName(FilePath), Encoding.UTF8).Replace(Convert.ToChar("+"), "%20")
				objResponse.AppendHeader("Content-Disposition", "attachment; filename*=utf-8''" & encodedFilename & ";")
			Else
				encodedFilename = HttpUtility.UrlEncode(Path.GetFileName(FilePath), Encoding.UTF8).Replace(Convert.ToChar("+"), " ")
				objResponse.AppendHeader("Content-Disposition", "attachment; filename=" & encodedFilename & ";")
			End If

			objResponse.ContentType = MimeTypeConvert(Path.GetExtension(FilePath))
			objResponse.AppendHeader(HTTP_HEADER_CONTENT_LENGTH, lLength.ToString())
			' The total length is stored on the session so progress reports and time-left
			' estimates share one size.
			ItemSession.ItemProgBarTotalLength = lLength
			' Nothing is passed as the downloader here, so the Start notification cannot set
			' CancelOperation.
			RaiseHttpEvents(EventAction.Start, ItemSession, Nothing)

			Try
				' When opening raises an IOException, the file is copied to a temporary file and
				' that copy is streamed instead. The copy's path is recorded in TempFileToDelete
				' for the Finally block. If the copy also fails, the exception is rethrown and the
				' outer Catch reports Error_.
				fs = New System.IO.FileStream(FilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
			Catch ex As System.IO.IOException
				Dim FilePathInCache As String = System.IO.Path.GetTempFileName()
				ItemSession.TempFileToDelete = FilePathInCache
				Try
					File.Copy(FilePath, FilePathInCache, True)
					FilePath = Nothing
					fs = New System.IO.FileStream(FilePathInCache, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
					FilePath = FilePathInCache
					objContext.Session("DeleteAlternativeFilePath") = True
				Catch
					fs = Nothing
					Throw
				End Try
			End Try

			If lBytesRead > 0 Then
				fs.Seek(lBytesRead, SeekOrigin.Begin)
			End If

			' Flushing here sends the status and headers before the first data block.
			objResponse.Flush()

			iRead = fs.Read(BufferData, 0, Download_Buffer_Size_)
			tm.Start()

			' Each pass writes the current block, clears the buffer and reads the next one. The
			' loop ends when Read returns 0, when the client disconnects, or when the progress
			' call asks to cancel.
			While iRead > 0
				If objResponse.IsClientConnected = True Then
					objResponse.OutputStream.Write(BufferData, 0, iRead)
					objResponse.Flush()
					Array.Clear(BufferData, 0, Download_Buffer_Size_)
					iRead = fs.Read(BufferData, 0, Download_Buffer_Size_)
					' Update the total number of bytes read
					lBytesRead += iRead
					TotalWrittenBytes += iRead

					' StartSampling is set by the timer thread. The bytes counted since the last
					' sample are taken and the counter is reset. They are then sent with the
					' time-left text to SetProgressBar, whose return value becomes
					' CancelOperation.
					If StartSampling = True Then
						Dim TotalWrittenBytes_ As Long = TotalWrittenBytes
						TotalWrittenBytes = 0
						StartSampling = False
						CancelOperation = Veltarix.Client.Instanse.Sender.ClientManager.SetProgressBar(ItemSession.GroupIdentifier, ItemSession.ItemEventUnicID, TotalWrittenBytes_, GetDownloadDetails(ItemSession.ItemProgBarTotalLength, lBytesRead, CountSeconds), ItemSession.ItemProgBarTotalLength, lBytesRead)
						If CancelOperation = True Then
							Exit While
						End If
					End If
				Else
					' The client has disconnected (or the Stop button has been clicked)
					bTransmitted = True
					' Here bTransmitted means the client went away. It selects the Cancel event,
					' and the Finally block then leaves the temporary copy in place.
					Exit While
				End If
			End While

			' Either a disconnect or a cancel request reports Cancel. Only a loop that ran until
			' Read returned 0 reports Finish.
			If bTransmitted = True OrElse CancelOperation = True Then
				RaiseHttpEvents(EventAction.Cancel, ItemSession, Nothing)
			Else
				RaiseHttpEvents(EventAction.Finish, ItemSession, Nothing)
			End If

		Catch
			' Any failure, including a missing file when FileInformation reads Length or a failed
			' temporary copy, is reported as Error_. The Finally block still runs.
			RaiseHttpEvents(EventAction.Error_, ItemSession, Nothing)
			Return
		Finally
			' The timer is disposed after every download, so no more ticks arrive after the file
			' is closed.
			If Not (tm Is Nothing) Then
				tm.Stop()
				tm.Enabled = False
				tm.Dispose()
			End If
			If Not (fs Is Nothing) Then
				fs.Close()
				fs = Nothing
			End If
			' The temporary copy is deleted only when the client did not disconnect. Errors while
			' deleting are ignored.
			If bTransmitted = False Then
				Try
					If ItemSession.TempFileToDelete Is Nothing = False Then
						If File.Exists(ItemSession.TempFileToDelete) Then
							File.Delete(ItemSession.TempFileToDelete)
						End If
					End If
				Catch

				End Try
			End If

		End Try

	End Sub

#Region "Properties"
	''' <summary>
	''' This default of 1,024 is replaced by the session's Bandwidth at the start of DownloadFile,
	''' and BufferData is reallocated to match.
	''' </summary>
	Public Download_Buffer_Size_ As Integer = 1024
	Private BufferData As Byte() = New Byte(16384) {}
	Dim Buffer_Size As Integer = 16384
#End Region

#Region "Check Range Functions"
	Private ReadOnly Property CheckIfRange(objRequest As HttpRequest, objFile As FileInformation) As Boolean
		'Buradaki deger ilk requestte talep edilen etag ile uyusursa true; 

		Get
			Dim sTempRange As String
			' A missing If-Range header defaults to the entity tag itself, so the check passes.
			' Otherwise the header, with quotes removed, must equal the tag exactly.
			sTempRange = RetrieveHeader(objRequest, HTTP_HEADER_IF_RANGE, EntityTag)
			Return sTempRange.Equals(EntityTag)
		End Get

	End Property

	''' <summary>
	''' A request without a Range header yields one range covering the whole file. Otherwise each
	''' comma-separated "start-end" part is parsed. With lMax 1000, "bytes=0-499,-200" gives 0–499,
	''' and the suffix "-200" gives 799–999. A start or end outside 0..lMax-1, or an end below its
	''' start, makes the result False. A part with no "-" or a non-numeric number throws.
	''' </summary>
	Private ReadOnly Property ParseRequestHeaderRange(objRequest As HttpRequest, lBegin As Long(), lEnd As Long(), lMax As Long, bRangeRequest As Boolean) As Boolean
		Get
			Dim sTemp As String = RetrieveHeader(objRequest, HTTP_HEADER_RANGE, String.Empty)
			Dim bRange As Boolean
			If sTemp.Equals(String.Empty) Then
				ReDim lBegin(0)
				ReDim lEnd(0)
				lBegin(0) = 0
				lEnd(0) = lMax - 1
				bRange = True
				bRangeRequest = False
			Else
				bRange = True
				Dim sTemp2 As String()
				Dim sTemp3 As String()
				bRangeRequest = True
				sTemp2 = sTemp.Replace("bytes=", "").Split(",".ToCharArray())
				ReDim lBegin(sTemp2.GetUpperBound(0))
				ReDim lEnd(sTemp2.GetUpperBound(0))
				Dim i As Integer = sTemp2.GetLowerBound(0)
				While i <= sTemp2.GetUpperBound(0)
					sTemp3 = sTemp2(i).Split("-"c)
					If sTemp3(1).Equals(String.Empty) Then
						lEnd(i) = lMax - 1
					Else
						lEnd(i) = Long.Parse(sTemp3(1))
					End If
					If sTemp3(0).Equals(String.Empty) Then
						lBegin(i) = (lMax - 1) - lEnd(i)
						lEnd(i) = lMax - 1
					Else
						lBegin(i) = Long.Parse(sTemp3(0))
					End If
					If lBegin(i) > lMax - 1 Or lEnd(i) > lMax - 1 Then
						bRange = False
					End If
					If lBegin(i) < 0 Or lEnd(i) < 0 Then
						bRange = False
					End If
					If lEnd(i) < lBegin(i) Then
						bRange = False
					End If
					i += 1
				End While
			End If
			Return bRange
		End Get
	End Property

	Private ReadOnly Property RetrieveHeader(objRequest As HttpRequest, sHeader As String, sDefault As String) As String
		Get
			Dim sTemp As String = objRequest.Headers(sHeader)
			If sTemp Is Nothing OrElse sTemp.Equals(String.Empty) Then
				Return sDefault
			Else
				' All double quotes are removed, so a quoted tag such as "42.zip" compares equal
				' to 42.zip.
				Return sTemp.Replace("""", "")
			End If
		End Get
	End Property

	Private ReadOnly Property CheckIfMatch(objRequest As HttpRequest, objFile As FileInformation) As Boolean
		Get
			Dim bTemp As Boolean

			' A missing If-Match header defaults to "*", which always passes. Otherwise the check
			' passes if any comma-separated, trimmed token equals the entity tag.
			Dim sMatch As String = RetrieveHeader(objRequest, HTTP_HEADER_IF_MATCH, "*")
			If sMatch.Equals("*") Then
				bTemp = True
			Else
				Dim sTemp As String()
				sTemp = sMatch.Replace("bytes=", "").Split(",".ToCharArray())
				Dim i As Integer = sTemp.GetLowerBound(0)
				While i <= sTemp.GetUpperBound(0)
					If sTemp(i).Trim().Equals(EntityTag) Then
						bTemp = True
					End If
					i += 1
				End While
			End If
			Return bTemp
		End Get
	End Property

	''' <summary>
	''' A True result means the request may go on. "*" sets status 412 and returns False. A token
	''' equal to the entity tag echoes that tag in an ETag header, sets 304 and returns False.
	''' </summary>
	Private ReadOnly Property CheckIfNoneMatch(objRequest As HttpRequest, objResponse As HttpResponse, objFile As FileInformation) As Boolean
		Get
			Dim bTemp As Boolean = True

			Dim sMatch As String = RetrieveHeader(objRequest, HTTP_HEADER_IF_NONE_MATCH, String.Empty)
			Dim sReturnMatch As String = Nothing
			If sMatch.Equals(String.Empty) Then
				bTemp = True
			ElseIf sMatch.Equals("*") Then
				objResponse.StatusCode = 412
				bTemp = False
			Else
				Dim sTemp As String()
				sTemp = sMatch.Replace("bytes=", "").Split(",".ToCharArray())
				Dim i As Integer = sTemp.GetLowerBound(0)
				While i <= sTemp.GetUpperBound(0)
					If sTemp(i).Trim().Equals(EntityTag) Then
						sReturnMatch = sTemp(i)
						bTemp = False
					End If
					i += 1
				End While

				If Not bTemp Then
					objResponse.AppendHeader(HTTP_HEADER_ENTITY_TAG, sReturnMatch)
					objResponse.StatusCode = 304
				End If
			End If
			Return bTemp
		End Get
	End Property

	Private ReadOnly Property CheckIfModifiedSince(objRequest As HttpRequest, objFile As FileInformation) As Boolean
		Get
			Dim bTemp As Boolean
			Dim sMatch As String = RetrieveHeader(objRequest, HTTP_HEADER_IF_MODIFIED_SINCE, String.Empty)

			Dim dtTemp As Date
			If sMatch.Equals(String.Empty) Then
				bTemp = True
			Else
				Try
					dtTemp = Date.Parse(sMatch)

					' The check passes when there is no header or when the file's UTC write time
					' is at or after the given date. A date that cannot be parsed makes it fail.
					bTemp = Date.Compare(objFile.LastWriteTimeUTC, Date.Parse(sMatch)) >= 0
				Catch ex As System.Exception
					bTemp = False
				End Try
			End If
			Return bTemp
		End Get
	End Property

	Private ReadOnly Property CheckIfUnmodifiedSince(objRequest As HttpRequest, objFile As FileInformation) As Boolean
		Get
			Dim bTemp As Boolean

			Dim sMatch As String = RetrieveHeader(objRequest, HTTP_HEADER_IF_UNMODIFIED_SINCE, String.Empty)

			Dim dtTemp As Date

			If sMatch.Equals(String.Empty) Then
				' Unless-Modified-Since is consulted only when If-Unmodified-Since is absent or
				' empty.
				sMatch = RetrieveHeader(objRequest, HTTP_HEADER_UNLESS_MODIFIED_SINCE, String.Empty)
			End If

			If sMatch.Equals(String.Empty) Then
				bTemp = True
			Else
				Try
					dtTemp = Date.Parse(sMatch)

					' The check passes only when the file was last written strictly before the
					' given date. A date that cannot be parsed makes it fail.
					bTemp = Date.Compare(objFile.LastWriteTimeUTC, Date.Parse(sMatch)) < 0
				Catch ex As System.Exception
					bTemp = False
				End Try
			End If
			Return bTemp
		End Get
	End Property

	Private ReadOnly Property GenerateHash(objStream As Stream, lBegin As Long, lEnd As Long) As String
		Get
			Dim saImage As Byte()
			Dim sReturn As String
			' The array has lEnd + 1 bytes. The range is read into indices lBegin..lEnd from the
			' stream's current position, and the MD5 covers the whole array. For lBegin 10 and
			' lEnd 19, 20 bytes are hashed, and indices 0–9 stay zero.
			saImage = New Byte(System.Convert.ToInt32(lEnd)) {}

			objStream.Read(saImage, System.Convert.ToInt32(lBegin), System.Convert.ToInt32(lEnd - lBegin) + 1)

			Dim hash As Byte()
			Dim objMD5 As New MD5CryptoServiceProvider()

			hash = objMD5.ComputeHash(saImage)
			sReturn = System.Convert.ToBase64String(hash)
			Return sReturn
		End Get
	End Property
#End Region

#Region "EntityTag Property"
	Private _EntityTag As String
	Public Property EntityTag() As String
		Get
			Return _EntityTag
		End Get
		Set(Value As String)
			_EntityTag = Value
		End Set
	End Property
#End Region

	''' <summary>
	''' This flag is written both by the progress loop, from SetProgressBar's result, and by
	''' RaiseHttpEvents_B on a pool thread. DownloadFile reads it after the loop to choose between
	''' Cancel and Finish.
	''' </summary>
	Public CancelOperation As Boolean = False
End Class

'***************************************************
'* Stream Handler Code
'***************************************************


Public Class FileInformation
	'Creates a file information class specific to this application
	Private m_objFile As FileInfo
	Public Sub New(sPath As String)
		' FileInfo reads the file's attributes when Length or LastWriteTimeUtc is first accessed.
		' Length then throws FileNotFoundException for a missing file.
		m_objFile = New FileInfo(sPath)
	End Sub
	Public ReadOnly Property LastWriteTimeUTC() As DateTime
		Get
			Return m_objFile.LastWriteTimeUtc
		End Get
	End Property
	Public ReadOnly Property Length() As Long
		Get
			Return m_objFile.Length
		End Get
	End Property

End Class
