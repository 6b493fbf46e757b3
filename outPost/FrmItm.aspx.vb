#Region " Imports "

Imports System.IO

Imports iData.iProvider
Imports iMethods.Functions

Imports outPost.Shared

Imports Veltarix.Shared
Imports Veltarix.Client
Imports Veltarix.Client.Package
Imports Veltarix.Client.Package.Methods

#End Region
''' <summary>
''' Serves one of several responses from a single page, chosen by which query-string key is present:
''' icon and thumbnail images, files under the web directory, part content, a connection test, or
''' authenticated single-file and folder downloads.
''' </summary>
Public Class FrmItm
    Inherits System.Web.UI.Page

#Region " Parameters "

    ''' <summary>
    ''' Set only in the id and fdr branches, just before the download starts; each request gets a
    ''' new page instance, so it is never shared between requests.
    ''' </summary>
    Private _StreamDownloader As StreamDownloader

#End Region
#Region " Properties "

    Private ItemSession As SessionStructure

#End Region

#Region " Pageload "

    ''' <summary>
    ''' InitializeComponent is empty, so this handler does no work of its own.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init

        ' Required by the Web Form Designer.
        InitializeComponent()
    End Sub

#Region "Web Form Designer Generated Code"

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

#Region " Page_Load "

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Loader runs only on the first request, never on a postback.
        If Not IsPostBack Then
            Loader()
        End If

    End Sub

#End Region

#End Region

#Region " Loader_Phase "

    ''' <summary>
    ''' Checks the query keys in a fixed order (ext, img, dir, flaid, id, fdr, then part or fc), and
    ''' the first one present handles the request and returns. For example, a URL carrying both id
    ''' and fdr is served as a single-file download; with none of these keys nothing is written.
    ''' </summary>
    Public Sub Loader()
        Try

            Try
                If Request("ext") IsNot Nothing Then
                    ' Called before the response is written in the ext, img, dir and part
                    ' branches, but not in the flaid, id or fdr branches.
                    SetCompressedStream(Context.ApplicationInstance)

                    Dim mStrm As IO.MemoryStream = RequestGetIconStream(Request("ext").ToString())
                    ' A null stream ends the request with nothing written.
                    If mStrm Is Nothing Then Return
                    Response.Clear()
                    Response.ContentType = "image/jpeg"
                    ' Write out the new contents
                    mStrm.WriteTo(Response.OutputStream)
                    mStrm.Close()
                    mStrm = Nothing
                    Return
                End If

                If Request("img") IsNot Nothing AndAlso Request.QueryString.Count > 1 Then
                    SetCompressedStream(Context.ApplicationInstance)

                    ' Reads the query by position rather than by name. For "?img=42&s=1",
                    ' QueryString(0) is "42" (Int64) and QueryString(1) is "1" (Short); a
                    ' non-numeric value throws, and the Catch below rethrows it.
                    Dim mStream As IO.MemoryStream = RequestGetThumbnail(Convert.ToInt64(Request.QueryString(0)), CShort(Request.QueryString(1)))
                    If mStream Is Nothing Then Return

                    Response.Clear()
                    Response.ContentType = "image/jpeg"
                    Response.OutputStream.Write(mStream.ToArray, 0, mStream.ToArray.Length)
                    mStream.Close()
                    mStream = Nothing
                    Return
                End If

                If Request("dir") IsNot Nothing Then
                    SetCompressedStream(Context.ApplicationInstance)

                    Dim dir As String = Request("dir")
                    ' Replace binds to the literal only, so the path is the default web directory
                    ' plus "\outPost\" plus the requested name with its slashes turned into
                    ' backslashes.
                    Dim FullPath As String = Veltarix.Client.Main.VeltarixDefaultWebDirectory & "/outPost/".Replace("/", "\") & dir.Replace("/", "\")
                    ' A name that contains ".." or any of % > < $ : is refused, and it is echoed
                    ' back HTML-encoded.
                    Dim AccessDenied As Boolean = dir.IndexOf("..") >= 0 OrElse dir.IndexOfAny(New Char() {Convert.ToChar("%"), _
                                                                                                            Convert.ToChar(">"), _
                                                                                                            Convert.ToChar("<"), _
                                                                                                            Convert.ToChar("$"), _
                                                                                                            Convert.ToChar(":")}) >= 0
                    If AccessDenied Then
                        Response.Write("Access denied " & Server.HtmlEncode(dir)) : Return
                    End If
                    ' Names that IsImage accepts are sent as raw file bytes. Any other file is
                    ' read as text and written only if it is non-empty; a missing file gives an
                    ' empty response.
                    If iMethods.Functions.IsImage(Request("dir")) Then
                        If File.Exists(FullPath) Then Response.WriteFile(FullPath)
                    Else
                        If File.Exists(FullPath) Then
                            Dim FileContent As String = ReadFromFile(FullPath)
                            If FileContent <> "" Then
                                Response.Clear()
                                Response.Write(FileContent)
                            End If
                        End If
                    End If
                    Return
                End If

                If Request("flaid") IsNot Nothing Then
                    Dim dldStrm As New Strm()
                    ' Strm handles the whole response for flaid requests.
                    dldStrm.ProcessRequest(Context)
                    Return
                End If

                If Request("id") IsNot Nothing Then
                    Dim ItemStructure As SessionStructure = RequestGetSingleFile(GetRecordIdFrom(), 0)

                    ' The login name is copied only when the session structure exists and belongs
                    ' to the same group. Otherwise the name is "Somebody", and the request is
                    ' marked as an authentication error unless the lookup had already reported an
                    ' error.
                    If outPost.Shared.Main.Structure_Property(Session) IsNot Nothing AndAlso outPost.Shared.Main.Structure_Property(Session).GroupIdentifier = ItemStructure.GroupIdentifier Then
                        ItemStructure.LoginUserName = outPost.Shared.Main.Structure_Property(Session).LoginUserName
                    Else
                        ItemStructure.LoginUserName = "Somebody"
                        If ItemStructure.Error = ErrorCase.NoError Then ItemStructure.Error = ErrorCase.UserAuthenticationError
                    End If

                    ' A Nothing session flag converts to False, so a session that never set
                    ' IsAuthenticated is treated as not authenticated.
                    If ItemStructure.Error = ErrorCase.NoError AndAlso Not Convert.ToBoolean(Context.Session("IsAuthenticated")) Then
                        ItemStructure.Error = ErrorCase.UserAuthenticationError
                    ElseIf outPost.Shared.Main.Structure_Property(Session) IsNot Nothing AndAlso ItemStructure.GroupIdentifier <> outPost.Shared.Main.Structure_Property(Session).GroupIdentifier Then
                        ItemStructure.Error = ErrorCase.UserAuthenticationError
                    Else
                        ' For a value such as "123!456.zip", the text after "!" up to the first
                        ' "." ("456") must equal the looked-up ItemIdentifier; any difference
                        ' turns the request into an authentication error.
                        If Context.Request.QueryString(0).Split(Convert.ToChar("!")).Length > 1 Then
                            If [String].Compare(Convert.ToString(ItemStructure.ItemIdentifier), Context.Request.QueryString(0).Split(Convert.ToChar("!"))(1).Split(Convert.ToChar("."))(0)) <> 0 Then
                                ItemStructure.Error = Veltarix.Client.Package.Methods.ErrorCase.UserAuthenticationError
                            End If
                        End If
                    End If

                    Select Case ItemStructure.Error
                        Case ErrorCase.[FileNotExist]
                            RaiseHttpEvents(Package.Events.EventAction.DownloadError, ItemStructure, Nothing)
                            Response.Write(Web.DownloadFileNotFoundHtmlFormat)
                        Case ErrorCase.DownloadAttemptsOverquoted
                            RaiseHttpEvents(Package.Events.EventAction.DownloadAttemptRichedMaximumNumber, ItemStructure, Nothing)
                            Response.Write(Web.RichedMaxDownloadsHtmlFormat)
                        Case ErrorCase.IncorrectGroupAuthentication, ErrorCase.IncorrectGroupIdentifier
                            Response.Write("Access denied." & vbCrLf & "This package has Expired.")
                        Case ErrorCase.PartFilesIdentifierNotFound
                            RaiseHttpEvents(Package.Events.EventAction.DownloadError, ItemStructure, Nothing)
                            Response.Write(Web.DownloadFileNotFoundHtmlFormat)
                        Case ErrorCase.NoError
                            ' Records the served file in the session; a single file never asks for
                            ' an alternative file to be deleted.
                            Session("FilePath") = ItemStructure.ItemFullName
                            Session("DeleteAlternativeFilePath") = False
                            ' Each download gets a new GUID as its event id.
                            ItemStructure.ItemEventUnicID = System.Guid.NewGuid.ToString
                            ItemStructure.IsLocal = Veltarix.Client.Main.IsLocalConnection(Request.UserHostAddress)
                            _StreamDownloader = New StreamDownloader(ItemStructure)
                            _StreamDownloader.ProcessRequest(Context)
                        Case ErrorCase.UserAuthenticationError
                            ' Replaces the session structure with a fresh one that keeps only the
                            ' group, saves the current URL, and sends the browser to the login
                            ' page at once through a zero-second Refresh header.
                            outPost.Shared.Main.Structure_Property(Session) = New SessionStructure()
                            outPost.Shared.Main.Structure_Property(Session).GroupIdentifier = ItemStructure.GroupIdentifier
                            Context.Session("RedirectURL") = Context.Request.RawUrl
                            If Context.Session("RedirectURL") IsNot Nothing Then
                                Response.AppendHeader("Refresh", "0;URL=" & outPost.Shared.Main.RedirectToLoginURL("redirect", "local"))
                            End If
                    End Select

                    Return
                End If

                If Request("fdr") IsNot Nothing Then
                    Dim ItemStructure As SessionStructure
                    ' A second query value of "all.zip" (in any case) changes only the second
                    ' argument from False to True.
                    If Request.QueryString.Count > 1 AndAlso Request.QueryString(1).ToLower = "all.zip".ToLower Then
                        ItemStructure = RequestGetMultipleFiles(GetRecordIdFrom, _
                                                                True, _
                                                                0, _
                                                                "", _
                                                                True)
                    Else
                        ItemStructure = RequestGetMultipleFiles(GetRecordIdFrom, False, 0, "", True)
                    End If

                    ' Unlike the id branch, all three conditions are checked together here: a
                    ' session structure, the IsAuthenticated flag and a matching group. Failing
                    ' any of them gives an authentication error unless an error was already
                    ' reported.
                    If outPost.Shared.Main.Structure_Property(Session) IsNot Nothing AndAlso Convert.ToBoolean(Context.Session("IsAuthenticated")) AndAlso outPost.Shared.Main.Structure_Property(Session).GroupIdentifier = ItemStructure.GroupIdentifier Then
                        ItemStructure.LoginUserName = outPost.Shared.Main.Structure_Property(Session).LoginUserName
                        ItemStructure.GroupIdentifier = outPost.Shared.Main.Structure_Property(Session).GroupIdentifier
                    Else
                        ItemStructure.LoginUserName = "Somebody"
                        If ItemStructure.Error = ErrorCase.NoError Then ItemStructure.Error = ErrorCase.UserAuthenticationError
                    End If

                    Select Case ItemStructure.Error
                        Case ErrorCase.[FileNotExist]
                            Response.Write(Web.DownloadFileNotFoundHtmlFormat)
                        Case ErrorCase.DownloadAttemptsOverquoted
                            Response.Write(Web.RichedMaxDownloadsHtmlFormat)
                        Case ErrorCase.IncorrectGroupAuthentication, ErrorCase.IncorrectGroupIdentifier
                            Response.Write("Access denied." & vbCrLf & "This package has Expired.")
                        Case ErrorCase.PartFilesIdentifierNotFound
                            Response.Write(Web.DownloadFileNotFoundHtmlFormat)
                        Case ErrorCase.NoError
                            Session("FilePath") = ItemStructure.ItemFullName
                            ' The flag is set to True only when a temporary file was produced.
                            If ItemStructure.TempFileToDelete IsNot Nothing Then Session("DeleteAlternativeFilePath") = True
                            ItemStructure.IsLocal = Veltarix.Client.Main.IsLocalConnection(Request.UserHostAddress)
                            ItemStructure.ItemEventUnicID = System.Guid.NewGuid.ToString
                            _StreamDownloader = New StreamDownloader(ItemStructure)
                            _StreamDownloader.ProcessRequest(Context)
                        Case ErrorCase.UserAuthenticationError
                            ' Removes the temporary file made for this request before sending the
                            ' user to log in.
                            File.Delete(ItemStructure.TempFileToDelete)
                            outPost.Shared.Main.Structure_Property(Session) = New SessionStructure()
                            outPost.Shared.Main.Structure_Property(Session).GroupIdentifier = ItemStructure.GroupIdentifier
                            Context.Session("RedirectURL") = Context.Request.RawUrl
                            Response.AppendHeader("Refresh", "0;URL=" & outPost.Shared.Main.RedirectToLoginURL("redirect", "local"))
                    End Select
                    Return
                End If

                If Request("part") IsNot Nothing Then

                    SetCompressedStream(Context.ApplicationInstance)
                    ' The value "3@1001" splits into part 3 (Int32) and group 1001 (Int64). A
                    ' value without "@" leaves the response empty.
                    Dim PartAndGroup() As String = Request("part").Split(Convert.ToChar("@"))
                    If PartAndGroup.Length > 1 Then
                        Response.Clear()
                        Response.Write(GetPackagePart(CInt(PartAndGroup(0)), Convert.ToInt64(PartAndGroup(1))))
                    End If

                ElseIf _
                    Request("fc") IsNot Nothing AndAlso
                    Request("fc").ToString <> "" Then
                    ' Only "testcon" is recognised, compared case-insensitively; any other fc
                    ' value writes nothing.
                    Select Case Request("fc").ToString.ToLower
                        Case "testCon".ToLower
                            Response.Clear()
                            If Request.QueryString.Count > 1 Then
                                ' Writes "1@" only when the second query value equals the current
                                ' user id, ignoring case; a mismatch or a missing value gives
                                ' "0@".
                                If Request.QueryString(1).ToString.ToLower = Veltarix.Client.Main.Get_UserID.ToLower Then
                                    Response.Write("1@")
                                Else
                                    Response.Write("0@")
                                End If
                            Else
                                Response.Write("0@")
                            End If
                    End Select
                End If
            Catch ex As Exception
                ' Rethrows with the original stack trace, so any failure from the branches above
                ' reaches the caller unchanged.
                Throw
            End Try
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Gets a long number from Querystring
    ''' </summary>
    ''' <returns></returns>
    Public Function GetRecordIdFrom() As Long

        ' Accepts three forms of the first query value: "123!456.zip" stores 123 as the session's
        ' ClientKey and returns 456; "789.zip" returns 789; "789" returns 789.
        Try
            If Request.QueryString(0).Split(Convert.ToChar("!")).Length > 1 Then
                Session("ClientKey") = Convert.ToInt64(Request.QueryString(0).Split(Convert.ToChar("!"))(0))
                GetRecordIdFrom = Convert.ToInt64(Split(Request.QueryString(0).Split(Convert.ToChar("!"))(1), ".")(0))
            Else
                Dim MyValue() As String = Split(Request.QueryString(0), ".")
                If MyValue.Length > 1 Then
                    GetRecordIdFrom = Convert.ToInt64(MyValue(0))
                Else
                    GetRecordIdFrom = Convert.ToInt64(Request.QueryString(0))
                End If
            End If
        Catch ex As Exception
            ' When parsing fails, Val keeps the leading digits, so "12abc" returns 12. A value of
            ' "0" leaves the function result at 0.
            If Request.QueryString(0) <> "0" Then GetRecordIdFrom = Convert.ToInt64(Val(Request.QueryString(0)))
        End Try

    End Function

#End Region

#Region " Private_Methods "

#End Region

End Class
