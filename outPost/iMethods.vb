Imports System.IO
Imports System.IO.Compression

Namespace Global.iCompression
	''' <summary>
	''' Compress is the only Filter value.
	''' </summary>
	Public Class ObjRef
		Public Enum Filter
			Compress
		End Enum
	End Class
End Namespace

Namespace Global.iMethods

	Public NotInheritable Class Functions
		Public Shared Function IsImage(name As String) As Boolean
			' The match is case-insensitive through ToLower. A name with no extension gives "" and
			' so False.
			Return {".jpg", ".jpeg", ".png", ".gif", ".bmp"}.Contains(Path.GetExtension(name).ToLower())
		End Function

		Public Shared Function ReadFromFile(filePath As String) As String
			Return File.ReadAllText(filePath)
		End Function

		Public Shared Function MimeTypeConvert(extension As String) As String
			' The "file" prefix turns the extension into a file name for the mapping, so it must
			' include its dot: ".pdf" becomes "file.pdf".
			Return MimeMapping.GetMimeMapping("file" & extension)
		End Function
	End Class

	Public NotInheritable Class Compression
		Public Shared Function SetCompressedStream(stream As Stream, filter As iCompression.ObjRef.Filter) As Stream
			' The result is a raw deflate stream, without zlib header. Disposing it also closes
			' the wrapped stream.
			Return New DeflateStream(stream, CompressionMode.Compress)
		End Function
	End Class

End Namespace
