Imports System.Data
Imports System.Security
Imports iData.CData
Imports Veltarix.Client.Main
Imports iMethods.Main
Imports iData
Imports Veltarix.Shared.Resources.Strings
Imports iData.db
Imports System.Web.HttpContext
Imports iData.server
Imports Veltarix.Client.Package
Imports System.Web
Imports Veltarix.Client.Package.Webskin
Imports iMethods
Imports Veltarix.Client.Package.Events
Imports Veltarix.Client.Package.Methods
Imports outPost.Shared

Partial Class Frmlogin
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object


    ''' <summary>
    ''' Runs before Page_Load, and its only work is the designer call; InitializeComponent has an
    ''' empty body.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The integer values are None=0, SimpleName=1, Password=2 and UsernameAndPassword=3.
    ''' LogInFunction and ButtonClick both compare the stored Session("PrivacyMethod") integer with
    ''' these members, so their order must keep matching the values read from the "Privacy_" column.
    ''' </summary>
    Enum LoginState As Integer

        None
        SimpleName
        Password
        UsernameAndPassword

    End Enum

    ''' <summary>
    ''' Handles the first request only, by one of three routes. An "id" parameter starts the login
    ''' flow, an "fc" parameter runs a short command, and anything else is refused.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' A postback from the login button returns here, so the form state set on the first load
        ' is not reset before BtnLogin_Click runs.
        If IsPostBack Then Return

        Response.BufferOutput = True

        ' Hides the name and password fields by default; LogInFunction shows them again only when
        ' the package's privacy setting asks for input.
        Me.loginStyle(Frmlogin.LoginState.None)
        If Request("id") IsNot Nothing Then
            ' Must run before LogInFunction, which reads the GroupIdentifier this stores in the
            ' session structure.
            SetRecordIdFrom()
            Me.LogInFunction()
        ElseIf Request("fc") IsNot Nothing AndAlso Request("fc").ToString <> "" Then

            ' Command names are compared in lowercase, so "testCon" matches any casing; an unknown
            ' command writes nothing.
            Select Case Request("fc").ToString.ToLower

                Case "testCon".ToLower
                    ' The value compared is the second query parameter taken by position, not by
                    ' name. It is matched case-insensitively against Get_UserID, so
                    ' "?fc=testcon&u=ABC" answers "1@" when the user ID is "abc", and "0@"
                    ' otherwise.
                    If Request.QueryString.Count > 1 Then


                        ' Empties the page and the buffered output (buffering is on from above),
                        ' so the reply body is only the short "1@" or "0@" marker.
                        Me.DisposeControls()
                        If Request.QueryString(1).ToString.ToLower = Veltarix.Client.Main.Get_UserID.ToLower Then
                            Response.Write("1@")
                        Else
                            Response.Write("0@")
                        End If

                    Else
                        Response.Write("0@")
                    End If
            End Select
        Else
            ' The login panel is emptied as well, so the refusal text is the only visible content.
            loginStyle(Frmlogin.LoginState.None)
            PanelLogin.Controls.Clear()
            Response.Write("Access denied [006]")
        End If


    End Sub

    ''' <summary>
    ''' Stores the group identifier parsed from the request in a new session structure, unless this
    ''' is a redirect request for a session that already holds one.
    ''' </summary>
    Private Sub SetRecordIdFrom()

        ' For Long values, Nothing compares as 0, so this keeps the existing session only when its
        ' GroupIdentifier is non-zero.
        If Request("id").IndexOf("redirect") >= 0 AndAlso Structure_Property(Session) IsNot Nothing AndAlso Structure_Property(Session).GroupIdentifier <> Nothing Then
            Exit Sub
        End If


        ' Reads the first query parameter by position. If it contains "!", only the text before
        ' the first "!" is used, so "42!abc" gives 42.
        Dim RecID As String = Request.QueryString(0)
        If RecID.Split(CChar("!")).Length > 1 Then
            ' Replacing the structure drops any earlier user name, password or event id held in
            ' the session.
            Structure_Property(Session) = New SessionStructure
            Structure_Property(Session).GroupIdentifier = CLng(Val(Request.QueryString(0).Split(CChar("!"))(0)))
        Else
            Structure_Property(Session) = New SessionStructure
            ' This branch reads "id" by name. Val takes the leading digits, so "15" or "15x" both
            ' give 15, and non-numeric text gives 0.
            Structure_Property(Session).GroupIdentifier = CLng(Val(Request("id")))
        End If


    End Sub


#Region "Private Functions"
    ''' <summary>
    ''' Loads the package row for the session's group identifier. By the row's privacy setting it
    ''' either opens the package at once or shows the matching login form and waits for a postback.
    ''' Relies on SetRecordIdFrom having filled the session first.
    ''' </summary>
    Public Sub LogInFunction()

        Dim IsPortalAccess As Boolean
        Dim dr As DataRow
        Dim LogInSQL As String

        Try

            LogInSQL = Veltarix.Client.Main.LogInFunctionSQL(Structure_Property(Session).GroupIdentifier)
            ' GetSingleRow gives Nothing when no row is found; that case is reported below as a
            ' removed package.
            dr = iData.db.GetSingleRow(Veltarix.Client.Main.db.GetRows(LogInSQL, Structure_Property(Session).GroupIdentifier))


            Response.Expires = 0
            Response.ExpiresAbsolute = Now.AddDays(1)
            ' Sets response expiry and a script timeout of 600000 seconds before any package can
            ' be built.
            Server.ScriptTimeout = 600000
            ' A new GUID marks this login event; ButtonClick replaces it after each empty or
            ' failed attempt.
            Structure_Property(Session).GroupEventUnicID = System.Guid.NewGuid().ToString
            Structure_Property(Session).IsLocal = Veltarix.Client.Main.IsLocalConnection(Request.UserHostAddress)

            If Not dr Is Nothing Then

                ' Only a local connection takes its name from Get_UserName. A remote visitor is
                ' "Somebody" until ButtonClick stores the typed name.
                If Veltarix.Client.Main.IsLocalConnection(Request.UserHostAddress) Then
                    Structure_Property(Session).LoginUserName = Veltarix.Client.Main.Get_UserName
                Else
                    Structure_Property(Session).LoginUserName = "Somebody"
                End If


                ' Kept in the session because ButtonClick reads it on postback to decide which
                ' check to run.
                Session("PrivacyMethod") = CInt(dr("Privacy_"))

                ' Reset here; only CreatePackage sets it to True.
                Session("IsAuthenticated") = False
                ' Kept so the Password case in ButtonClick can compare the typed text against it.
                Structure_Property(Session).LoginPassword = dr("PasswordValue").ToString
                Structure_Property(Session).PackageName = dr("PackageName").ToString

                Structure_Property(Session).Bandwidth = CInt(dr("Bandwidth"))

                ' Expiry is checked only when IsExpirationDate is true. For example, an
                ' ExpirationDate of yesterday writes the expired message and leaves; Finally still
                ' runs, but IsPortalAccess is False, so no package is built.
                If CBool(dr("IsExpirationDate")) AndAlso DateAndTime.Now > CDate(dr("ExpirationDate")) Then

                    RaiseHttpEvents(EventAction.HasExpired, Structure_Property(Session), Nothing)
                    PanelLogin.Controls.Clear()
                    Response.Write("Access denied." & ControlChars.NewLine & "This package has Expired.")

                    Exit Sub
                End If

                If CBool(dr("InActive")) Then
                    RaiseHttpEvents(EventAction.PackageRemoved, Structure_Property(Session), Nothing)
                    PanelLogin.Controls.Clear()
                    Response.Write("Access denied. This package has been removed")

                    Exit Sub
                End If

                ' Only None, and SimpleName on a local connection, set IsPortalAccess. The other
                ' modes show a form and wait for BtnLogin. A value outside 0 to 3 leaves the
                ' fields hidden and builds nothing.
                Select Case CInt(Session("PrivacyMethod"))

                    'anybody can try to login
                    Case Frmlogin.LoginState.None
                        IsPortalAccess = True
                    ' A local connection skips the name prompt because its name already came from
                    ' Get_UserName.
                    Case Frmlogin.LoginState.SimpleName
                        ' username required
                        If Not Veltarix.Client.Main.IsLocalConnection(Request.UserHostAddress) Then
                            loginStyle(Frmlogin.LoginState.SimpleName)
                        Else
                            IsPortalAccess = True
                        End If

                    Case Frmlogin.LoginState.Password
                        'password required
                        Me.loginStyle(Frmlogin.LoginState.Password)

                    Case Frmlogin.LoginState.UsernameAndPassword
                        ' username and password required
                        Me.loginStyle(Frmlogin.LoginState.UsernameAndPassword)

                End Select
            Else
                RaiseHttpEvents(EventAction.PackageRemoved, Structure_Property(Session), Nothing)
                PanelLogin.Controls.Clear()
                Response.Write("Access denied. This package has been removed")

                Exit Sub

            End If
        Catch
            ' Any exception in the steps above ends here, such as a failed conversion of a column
            ' value.
            RaiseHttpEvents(EventAction.Error_, Structure_Property(Session), Nothing)
            Response.Write("Access denied.")

            Exit Sub

        Finally

            ' Runs on every exit, including the early Exit Subs. Those paths leave IsPortalAccess
            ' False, so only the open-access cases build the package from here.
            iData.db.ClearDS(dr)
            If IsPortalAccess Then CreatePackage()

        End Try
    End Sub

    ''' <summary>
    ''' On postback, checks the form input against the privacy mode stored by LogInFunction. On
    ''' success it builds the package; on failure it shows a message, renews the event GUID and
    ''' redraws the same form.
    ''' </summary>
    Sub ButtonClick()

        Dim FinalTest As Boolean
        Select Case CInt(Session("PrivacyMethod"))

            ' No check is made; whatever the name box holds becomes the user name.
            Case Frmlogin.LoginState.None
                Structure_Property(Session).LoginUserName = Me.TxtUserName.Text
                FinalTest = True

            Case Frmlogin.LoginState.SimpleName

                If TxtUserName.Text <> "" Then
                    Structure_Property(Session).LoginUserName = TxtUserName.Text

                    FinalTest = True
                Else

                    JavaScriptMessage("Please provide your name", Me)
                    Structure_Property(Session).GroupEventUnicID = System.Guid.NewGuid.ToString

                    loginStyle(Frmlogin.LoginState.SimpleName)

                End If

            Case Frmlogin.LoginState.Password

                ' Exact, case-sensitive comparison with the PasswordValue loaded by LogInFunction.
                If Structure_Property(Session).LoginPassword = Me.TxtPassword.Text Then

                    Structure_Property(Session).LoginUserName = Me.TxtUserName.Text

                    FinalTest = True
                Else
                    'оповещаем о том что попытка не удалась
                    RaiseHttpEvents(EventAction.Login_Failed, Structure_Property(Session), Nothing)

                    JavaScriptMessage("Wrong password", Me)

                    Structure_Property(Session).GroupEventUnicID = System.Guid.NewGuid.ToString

                    loginStyle(Frmlogin.LoginState.Password)

                End If


            Case Frmlogin.LoginState.UsernameAndPassword

                Structure_Property(Session).LoginUserName = Me.TxtUserName.Text

                Dim LogInSQL As String = Veltarix.Client.Main.LogInSQL(Me.TxtUserName.Text, Me.TxtPassword.Text, Structure_Property(Session).GroupIdentifier)
                ' The database does the match. The login passes only when a row exists and IsMatch
                ' is not null and above 0, so IsMatch=1 passes while 0 or DBNull fails.
                Dim dr As DataRow = iData.db.GetSingleRow(Veltarix.Client.Main.db.GetRows(LogInSQL, Me.TxtUserName.Text, Me.TxtPassword.Text, Structure_Property(Session).GroupIdentifier))

                If Not dr Is Nothing AndAlso Not IsDBNull(dr("IsMatch")) AndAlso CInt(dr("IsMatch")) > 0 Then

                    Structure_Property(Session).LoginUserName = Me.TxtUserName.Text
                    Structure_Property(Session).LoginPassword = Me.TxtPassword.Text
                    ' Only this mode records a user ID, taken from the matched row.
                    Structure_Property(Session).LoginUserID = CLng(dr("UserID_"))
                    FinalTest = True
                Else
                    'оповещаем о том что попытка не удалась
                    RaiseHttpEvents(EventAction.Login_Failed, Structure_Property(Session), Nothing)

                    JavaScriptMessage("Username and password do not match", Me)

                    Structure_Property(Session).GroupEventUnicID = System.Guid.NewGuid.ToString
                    ' LoginUserName was already set to the typed name above, so this puts the
                    ' typed name back into the box for the next try.
                    Me.TxtUserName.Text = Structure_Property(Session).LoginUserName
                    loginStyle(Frmlogin.LoginState.UsernameAndPassword)


                End If

        End Select


        ' Only a successful check in one of the cases above sets FinalTest.
        If FinalTest Then
            Me.CreatePackage()

        End If

    End Sub

    ''' <summary>
    ''' Shows the fields a mode needs and adds Enter-key script. In the two-field modes, Enter in
    ''' the name box moves focus to the password box, and Enter in the password box clicks the
    ''' button. In SimpleName, Enter in the name box clicks the button.
    ''' </summary>
    Private Sub loginStyle(ByVal ls As Frmlogin.LoginState)

        Select Case ls
            ' Only hides the fields; labels and button text keep their earlier values.
            Case Frmlogin.LoginState.None

                LabelName.Visible = False
                TxtUserName.Visible = False
                LabelPass.Visible = False
                TxtPassword.Visible = False

            Case Frmlogin.LoginState.UsernameAndPassword

                labelLoginTitle.Text = "&nbsp; Please enter your login and click OK."
                LabelName.Text = "Username:"
                LabelPass.Text = "password:"
                BtnLogin.Text = "Login"

                TxtUserName.Attributes.Add("onkeydown", "if(event.which || event.keyCode){if ((event.which == 13) || (event.keyCode == 13)) {document.getElementById('" & TxtPassword.UniqueID & "').focus();return false;}} else {return true}; ")
                TxtPassword.Attributes.Add("onkeydown", "if(event.which || event.keyCode){if ((event.which == 13) || (event.keyCode == 13)) {document.getElementById('" & BtnLogin.UniqueID & "').click();return false;}} else {return true}; ")

                LabelName.Visible = True
                TxtUserName.Visible = True
                LabelPass.Visible = True
                TxtPassword.Visible = True


            Case Frmlogin.LoginState.SimpleName

                labelLoginTitle.Text = "&nbsp; Please enter your name and click OK."
                LabelName.Text = "Name:"
                LabelPass.Text = "password:"
                BtnLogin.Text = "OK"
                TxtUserName.Attributes.Add("onkeydown", "if(event.which || event.keyCode){if ((event.which == 13) || (event.keyCode == 13)) {document.getElementById('" & BtnLogin.UniqueID & "').click();return false;}} else {return true}; ")

                LabelName.Visible = True
                TxtUserName.Visible = True
                LabelPass.Visible = False
                TxtPassword.Visible = False


            Case Frmlogin.LoginState.Password
                labelLoginTitle.Text = "&nbsp; Please enter your password and click OK."
                LabelName.Text = "Name:"
                LabelPass.Text = "password:"
                BtnLogin.Text = "Login"

                TxtUserName.Attributes.Add("onkeydown", "if(event.which || event.keyCode){if ((event.which == 13) || (event.keyCode == 13)) {document.getElementById('" & TxtPassword.UniqueID & "').focus();return false;}} else {return true}; ")
                TxtPassword.Attributes.Add("onkeydown", "if(event.which || event.keyCode){if ((event.which == 13) || (event.keyCode == 13)) {document.getElementById('" & BtnLogin.UniqueID & "').click();return false;}} else {return true}; ")

                LabelName.Visible = True
                TxtUserName.Visible = True
                LabelPass.Visible = True
                TxtPassword.Visible = True

        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Only calls the base renderer, so output is unchanged.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        MyBase.Render(writer)
    End Sub

    ''' <summary>
    ''' Removes every control and discards buffered output, so whatever is written afterwards is the
    ''' whole response.
    ''' </summary>
    Public Sub DisposeControls()

        Panel2.Controls.Clear()
        PanelLogin.Controls.Clear()
        Me.Controls.Clear()
        Me.Response.Clear()

    End Sub

    Private Sub RedirectToFile()

        ' Asks the browser to load the URL in Session("RedirectURL") after one second; the header
        ' value is "1;URL=" followed by that URL.
        Response.AppendHeader("Refresh", "1;URL=" & CStr(Context.Session("RedirectURL")))
    End Sub

    ''' <summary>
    ''' Builds the final response, either a delayed download redirect or the package output. The
    ''' page is emptied and the session marked authenticated first.
    ''' </summary>
    Private Sub CreatePackage()


        DisposeControls()

        Session("IsAuthenticated") = True

        ' The download route needs both a stored RedirectURL and "redirect" in the id parameter;
        ' otherwise the package is built.
        If Session("RedirectURL") IsNot Nothing AndAlso Request("id").IndexOf("redirect") >= 0 Then
            Response.Write("Downloading File...")
            RedirectToFile()
        Else


            Dim GroupIdentifier As Long = Structure_Property(Session).GroupIdentifier

            ' Compression of the response is set up before the package text is written.
            SetCompressedStream(Me.Context.ApplicationInstance)

            Dim str As String = CreateXSLTResponse(iData.Types.CStr(GroupIdentifier), IsLocalConnection(Request.UserHostAddress))

            ' An empty result means no package content, which is reported with the identifier,
            ' e.g. "Access denied [002]" and then "PackID: 42".
            If str <> "" Then
                RaiseHttpEvents(EventAction.PackageOpened, Structure_Property(Session), Nothing)
                Response.Write(str)
            Else
                Response.Write("Access denied [002]" & Environment.NewLine & "PackID: " & GroupIdentifier)

            End If
        End If

        Try

        Catch ex As Exception
            Response.Write(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Reached only on postback, since Page_Load returns early for postbacks.
    ''' </summary>
    Private Sub BtnLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnLogin.Click
        ButtonClick()
    End Sub

End Class
