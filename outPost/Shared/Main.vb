Imports System.Web.HttpContext
Imports System.Web.HttpPostedFile
Imports System.Web.HttpResponse
Imports Veltarix.Client
Imports Veltarix.Client.Main
Imports Veltarix.Client.Package.Events
Imports Veltarix.Client.Package.Methods

Imports System.Security.Cryptography
Imports System.Threading

Imports System.Web
Imports System.Web.UI
Imports System.Web.Security
Imports System.Web.UI.WebControls
Imports System.Web.SessionState


Imports iMethods
Imports iCompression
Imports iData
Imports System.Web.HttpApplication


Imports System.Text


Namespace [Shared]
Public Class Main
	''' <summary>
	''' Local clients get their output unchanged. For other clients, the response filter is wrapped
	''' in a deflate compressor when the Accept-Encoding header mentions deflate, and the matching
	''' Content-Encoding header is added.
	''' </summary>
	Public Shared Sub SetCompressedStream(ByRef app As HttpApplication)

		If IsLocalConnection(app.Context.Request.UserHostAddress) = True Then
			Exit Sub
		End If



		Dim acceptEncoding As String = Nothing
		acceptEncoding = app.Request.Headers.Get("Accept-Encoding")
		If Not (acceptEncoding Is Nothing) AndAlso acceptEncoding.Length > 0 Then
			' The match is a case-insensitive substring test, so a value such as "gzip, Deflate"
			' selects deflate.
			If acceptEncoding.ToLower().IndexOf("deflate") >= 0 Then
				app.Response.Filter =
					iMethods.Compression.SetCompressedStream(app.Response.Filter, iCompression.ObjRef.Filter.Compress)

				' The filter and this header go together: the body is compressed only when the
				' header tells the browser to inflate it.
				app.Response.AppendHeader("Content-Encoding", "deflate")
			End If
		End If
	End Sub
	''' <summary>
	''' The event is pushed onto a thread-pool thread so the caller, often the download write loop,
	''' does not wait for it. The three arguments travel in one object array whose order (action,
	''' session, downloader) RaiseHttpEvents_B reads back.
	''' </summary>
	Public Shared Sub RaiseHttpEvents(EventAction As EventAction, session As SessionStructure, ByRef SD As StreamDownloader)
		Dim myTask As New WaitCallback(AddressOf RaiseHttpEvents_B)
		Dim data As Object() = New Object(2) {}
		data(0) = EventAction
		data(1) = session
		data(2) = SD
		ThreadPool.QueueUserWorkItem(myTask, data)
	End Sub

	''' <summary>
	''' The history record is added first, then the client manager is notified. If the manager
	''' answers True and a downloader was passed, that downloader's CancelOperation flag is set.
	''' Every exception is swallowed so none escapes the pool thread.
	''' </summary>
	Private Shared Sub RaiseHttpEvents_B(data As Object)
		Try
			Dim action As EventAction = CType(CType(data, Object())(0), EventAction)
			Dim session As SessionStructure = CType(CType(data, Object())(1), SessionStructure)
			AddRecordToHistoryEvents(action, session)


			If Veltarix.Client.Instanse.Sender.ClientManager.RaiseHttpEvent(action, session) = True Then
				Dim SD As StreamDownloader = CType(CType(data, Object())(2), StreamDownloader)
				If SD Is Nothing = False Then
					SD.CancelOperation = True
				End If
			End If
		Catch ex As Exception
		End Try
	End Sub


	''' <summary>
	''' The per-user SessionStructure is kept in ASP.NET session state under the key
	''' "_SessionStructure". Callers test the getter for Nothing before using it.
	''' </summary>
	Public Shared Property Structure_Property(session As HttpSessionState) As SessionStructure
		Get
			Return CType(session("_SessionStructure"), SessionStructure)
		End Get
		Set(Value As SessionStructure)
			session("_SessionStructure") = Value
		End Set
	End Property

	Public Shared ReadOnly Property RedirectToLoginURL(ID As String, ClientKey As String) As String
		Get
			' The ID and key are joined with "!": ID "7" and key "k" give LoginURL followed by
			' "7!k".
			Return LoginURL & ID & "!" & ClientKey
		End Get
	End Property

	Public Shared Sub JavaScriptMessage(Msg As String, ByRef Page As Page)
		RegisterJavaScript("alert('" & Msg & "');", Page)
	End Sub

	Private Shared Sub RegisterJavaScript(javaScriptCode As String, ByRef Page As Page)
		' Each call uses a fresh GUID as the key, because RegisterClientScriptBlock ignores a
		' second block registered under the same key.
		Page.RegisterClientScriptBlock(Guid.NewGuid().ToString(), WriteJavaScript(javaScriptCode))
	End Sub

	Public Shared Function WriteJavaScript(javaScriptCode As String) As [String]
		Return "<script language=""JavaScript"">" & javaScriptCode & "</script>"
	End Function

	''' <summary>
	''' Speed is the bytes sent so far divided by elapsed seconds. Seconds left is the remaining
	''' bytes divided by that speed. Adding the seconds to Date.MinValue splits them into day, hour,
	''' minute and second. For example, 10,000,000 total, 2,000,000 sent in 10 s gives 200,000 B/s
	''' and 40 s left, so the text is "0 min 40 sec". 3,725 s gives "1 hr 2 min" with no seconds.
	''' </summary>
	Public Shared ReadOnly Property GetDownloadDetails(TotalLen As Long, CurrentLength As Long, CountSeconds As Long) As String
		Get
			Dim TimeLeft As String
			Dim Hours As Integer
			Dim Minutes As Integer

			Dim RemainingLength As Long = TotalLen - CurrentLength

			Dim sp As Decimal = 0
			' With zero seconds or zero bytes the speed stays 0 and the result is "0 min 0 sec".
			If CountSeconds <> 0 Then
				sp = CurrentLength / CountSeconds
			End If
			Dim secondsLeft As Decimal = 0
			If Not (sp = 0) Then
				secondsLeft = RemainingLength / sp

			End If

			Dim d2 As Date = Date.MinValue.AddSeconds(CDbl(secondsLeft))

			Hours = (d2.Day - 1) * 24 + d2.Hour
			TimeLeft = Nothing
			If Hours > 0 Then
				TimeLeft = Hours.ToString & " hr "
			End If
			Minutes = d2.Minute
			TimeLeft &= Minutes.ToString & " min "
			If Hours <= 0 Then
				TimeLeft &= d2.Second & " sec"
			End If

			Return TimeLeft
		End Get

	End Property
End Class
End Namespace
