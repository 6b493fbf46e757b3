Namespace Global.Veltarix.Shared
	Public NotInheritable Class Web
		''' <summary>
		''' Neither text contains format placeholders.
		''' </summary>
		Public Const DownloadFileNotFoundHtmlFormat As String = "<html><body><h3>File not found</h3><p>The file you asked for is no longer in this package.</p></body></html>"
		Public Const RichedMaxDownloadsHtmlFormat As String = "<html><body><h3>Download limit reached</h3><p>This file has been downloaded the maximum number of times.</p></body></html>"
	End Class
End Namespace
