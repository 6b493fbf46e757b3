Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Web.Services
Imports System.IO
Imports System.Web.HttpRequest
Public Class StreamData
	Implements IHttpHandler

	Private Download_Buffer_Size_ As Integer = 1024
	Private BufferData As Byte() = New Byte(Download_Buffer_Size_) {}
	Dim Buffer_Size As Integer = 1024
	Public Sub ProcessRequest(objContext As HttpContext) Implements IHttpHandler.ProcessRequest
		ItemDownload(objContext)
	End Sub

	Private ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' The response is made unbuffered, then the request body is read in 1,024-byte blocks into an
	''' in-memory stream. Reading stops at the end of the body or as soon as the client disconnects.
	''' </summary>
	Private Sub ItemDownload(ByRef objContext As HttpContext)
		' The buffer is resized to exactly Download_Buffer_Size_ elements.
		BufferData = New Byte(Download_Buffer_Size_ - 1) {}

		objContext.Response.Clear()
		objContext.Response.Expires = 0
		objContext.Response.Buffer = False
		objContext.Response.BufferOutput = False
		objContext.Response.ExpiresAbsolute = DateTime.Now.AddDays(30)
		objContext.Server.ScriptTimeout = 900000000

		Dim packetSize As Integer = 1024
		Dim data As Byte() = New Byte(packetSize - 1) {}
		Dim read As Integer

		Dim dataStream As New MemoryStream
		Do
			' Read returns 0 at the end of the input, which ends the Do loop.
			read = objContext.Request.InputStream.Read(data, 0, packetSize)
			If objContext.Response.IsClientConnected = False Then
				Exit Do
			End If

			If read > 0 Then
				dataStream.Write(data, 0, read)
			End If
		Loop While read <> 0
	End Sub


End Class
