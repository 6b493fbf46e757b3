Imports System.Data.OleDb

''' <summary>
''' Builds a two-row frameset page by hand: a fixed 64-pixel header frame and a contents frame below
''' it.
''' </summary>
Public Class MainWebForm
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The page has a body only when tp is present and non-empty; otherwise the response is
        ' empty.
        If Not Request("tp") Is Nothing AndAlso Request("tp").ToString <> "" Then
            ' The header frame loads logo.aspx, and the contents frame loads hts.aspx with tp and
            ' id passed on URL-encoded, so any characters in them cannot break the src attribute.
            Response.Write("<html><head>" & _
                           "<TITLE>Header, Footer and Contents Frameset</TITLE>" & _
                           "<meta name='GENERATOR' content='Microsoft Visual Studio .NET 7.1'>" & _
                           "<meta content='http://schemas.microsoft.com/intellisense/ie5' name='vs_targetSchema'>" & _
                           "</head>" & _
                           "<frameset rows='64,*' border='1' FRAMESPACING='2' TOPMARGIN='0' LEFTMARGIN='0' MARGINHEIGHT='0' MARGINWIDTH='0'>" & _
                           "	<frame name='header' src='logo.aspx' scrolling='no' border='0' frameborder='no' noresize TOPMARGIN='0' LEFTMARGIN='0' MARGINHEIGHT='0' MARGINWIDTH='0' > " & _
                           "	<frameset  >" & _
                           "		<frame name='contents' src='hts.aspx?tp=" & Server.UrlEncode(Request("tp")) & "&id=" & Server.UrlEncode(Request("id")) & "'" & _
                           " TOPMARGIN='0' LEFTMARGIN='0' MARGINHEIGHT='0' MARGINWIDTH='0' FRAMEBORDER='0' BORDER='0'>" & _
                           "	</frameset>" & _
                           "</frameset></html>")

        End If
    End Sub

#Region " Web Form Designer Generated Code "

    'The Web Form Designer requires the following declaration.
    'Do not modify it using the code editor.

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' InitializeComponent is empty, so this handler has no effect on the page.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


End Class
