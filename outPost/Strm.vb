Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO
Imports Veltarix.Client.Package.Events
Imports Veltarix.Client.Package.Methods

''' <summary>
''' The handler streams an FLV video for a file identifier. When a "p" start offset is given, a
''' fixed header is sent and the file continues from that byte offset.
''' </summary>
Public Class Strm
	Implements IHttpHandler
	''' <summary>
	''' The header bytes are built once, when the type is first used, and shared by all requests.
	''' </summary>
	Private Shared ReadOnly _flvheader As Byte() = HexToByte("464C5601010000000900000009")
	Private Shared ReadOnly Property HexToByte(hexString As String) As Byte()

		Get
			Try
				' The array gets one element more than there are hex pairs. For 8 hex digits,
				' CInt(4) makes New Byte(4), five elements. The loop fills only indices 0–3, so
				' the last element stays zero.
				Dim returnBytes As Byte() = New Byte(CInt(hexString.Length / 2)) {}
				Dim i As Integer
				For i = 0 To returnBytes.Length - 2
					returnBytes(i) = Convert.ToByte(hexString.Substring(i * 2, 2), 16)
				Next
				Return returnBytes
			Catch ex As Exception
			End Try
		End Get

	End Property

	Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
		Get
			Return True
		End Get

	End Property

	Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
		' The first query-string value is taken as the identifier. A missing or non-numeric value
		' makes CLng throw.
		Dim FileIdentifier As Long = CLng(context.Request.QueryString(0))

		Dim FileSize As Long
		Dim fs As System.IO.FileStream = Nothing
		Dim ItemSession As SessionStructure = RequestGetSingleFile(FileIdentifier, 0)

		If outPost.[Shared].Main.Structure_Property(context.Session) Is Nothing = False Then
			ItemSession.LoginUserName = outPost.[Shared].Main.Structure_Property(context.Session).LoginUserName
			ItemSession.GroupIdentifier = outPost.[Shared].Main.Structure_Property(context.Session).GroupIdentifier
		Else
			' The user name and group are copied from the caller's session structure when one
			' exists. Otherwise only the name is set, to a placeholder.
			ItemSession.LoginUserName = "Somebody"
		End If

		If (ItemSession.Error <> ErrorCase.NoError) Then
			Exit Sub
		End If

		Dim FilePath As String = ItemSession.ItemFullName

		Dim buffer As Byte() = New Byte(16384) {}
		Dim read As Integer = 0
		Dim StartPos As Long = 0

		' A missing "p" converts to 0, which streams the whole file with no extra header.
		StartPos = CLng(context.Request("p"))
		If StartPos > 0 Then
			' The length counts the bytes from StartPos to the end of the file plus the header
			' bytes actually written (Length - 1). For example, a 10,000-byte file with p = 4,000
			' gives 6,000 plus the written header size.
			FileSize = (FileLen(FilePath) - StartPos) + (_flvheader.Length) - 1
		Else
			FileSize = FileLen(FilePath)
		End If
		context.Response.ClearContent()
		context.Response.Cache.SetCacheability(HttpCacheability.Public)
		context.Response.Cache.SetLastModified(DateTime.Now)
		context.Response.AppendHeader("Content-Type", "video/x-flv")

		context.Response.AppendHeader("Content-Length", FileSize.ToString())


		Try
			fs = New System.IO.FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.Read)

			If StartPos > 0 Then
				' Length - 1 leaves out the unfilled trailing element from HexToByte. Setting
				' Position afterwards makes the file data continue from the requested offset.
				context.Response.OutputStream.Write(_flvheader, 0, _flvheader.Length - 1)
				fs.Position = StartPos
			End If

			read = fs.Read(buffer, 0, 16384)
			While read > 0
				If context.Response.IsClientConnected Then
					context.Response.OutputStream.Write(buffer, 0, read)
					context.Response.Flush()
					Array.Clear(buffer, 0, buffer.Length)
					read = fs.Read(buffer, 0, 16384)
				Else
					' On disconnect, read is forced to 0 so the loop ends and Finally closes the
					' file.
					read = 0
				End If
			End While

		Finally
			If Not (fs Is Nothing) Then
				fs.Close()
				fs = Nothing
			End If
		End Try
	End Sub
End Class
