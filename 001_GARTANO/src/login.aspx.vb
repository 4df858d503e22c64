#Region " Imports "

Imports System.Web
Imports System.Web.UI.WebControls
Imports MFilesAPI
Imports GARTANO.Helper
#End Region ' Imports

''' <summary>
''' Logs the user on to the document server and forwards him to the vault selection.
''' </summary>
''' <remarks></remarks>
Partial Public Class login
    Inherits System.Web.UI.Page

    'language resources

    Public resLoginText As String
    Public resAuthType As String
    Public resUserName As String
    Public resPassword As String
    Public resDomain As String
    Public resWindowsUser As String

    Public szLoginImage As String

#Region " Web Form Designer Generated Code "

    'This declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A negative expiry in minutes marks the page as already expired, so the browser fetches
        ' it anew instead of showing a cached login form.
        Response.Expires = -200000
        ' The icon dictionary must already be in the session before this page loads.
        szLoginImage = Session("dicIcons")("login")

        ' Reaching the login page with an open vault ends that session and reloads the page, so an
        ' old vault connection never carries over to a new sign-in.
        If IsNothing(Session("oVault")) = False Then
            Session.Abandon()
            Response.Redirect("login.aspx")
            Response.End()
        End If

        ' Automatic sign-in skips the form entirely and goes straight to the vault page.
        If AutomaticLogin(Application, Session, Request) Then
            'redirect to webaccess.aspx
            Response.Redirect("webaccess.aspx")
            Response.End()
        End If

        'load the language resources
        resLoginText = LoadResourceString(0, 26092, False)
        resAuthType = LoadResourceString(0, 26093, False)
        resUserName = LoadResourceString(0, 26094, False)
        resPassword = LoadResourceString(0, 26095, False)
        resDomain = LoadResourceString(0, 26096, False)

        If Session.Item("szCustomLoginText") <> "" Then
            resLoginText = Session.Item("szCustomLoginText")
        End If

        resWindowsUser = LoadResourceString(0, 26027, False)
        'set the captions
        btnLogIn.Text = LoadResourceString(0, 26097, False)
        'windows user was not checked (the default)
        'we are hiding the domain text field
        If chkWindowsUser.Checked = False Then
            txtDomain.Visible = False
        Else
            'this action can be caused only by an postback
            txtDomain.Visible = True
        End If

        chkWindowsUser.Text = resWindowsUser
    End Sub

    Private Sub btnLogIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogIn.Click

        'login the user:
        Dim eAuthType As MFAuthType
        ' The sign-in is a vault user unless the Windows user box is checked.
        eAuthType = MFilesAPI.MFAuthType.MFAuthTypeSpecificMFilesUser

        If chkWindowsUser.Checked = True Then
            eAuthType = MFilesAPI.MFAuthType.MFAuthTypeSpecificWindowsUser
        End If

        Dim oServerConnection As MFilesAPI.MFServerConnection = InitializeMFilesAPI(Application, Session, eAuthType, txtUserName.Text, txtPassword.Text, txtDomain.Text)

        ' If this was successful, then let's continue.
        ' Get the vaultinfo object in order to make the connection. - GetVaults might return zero vaults even when
        ' it won't throw an exc. if the user does not have access to any vault
        ' if no vault is available let the user know that he may not have access to any vault
        Dim vaults As MFilesAPI.VaultsOnServer
        vaults = GetMFilesServerApplication(Session).GetVaults

        ' An anonymous connection with no vaults counts as a failed sign-in rather than an empty
        ' vault choice.
        If oServerConnection = MFilesAPI.MFServerConnection.MFServerConnectionAnonymous And vaults.Count = 0 Then
            'no vault found that is why we throw an exc, the correct logged on type message will be displayed in the loop
            Throw New AuthenticationFailedException
        End If

        'open the selectvault.aspx
        Response.Redirect(GetRedirectLink())
    End Sub

    ''' <summary>
    ''' Builds the selectvault.aspx link carrying the requested vault, document and file. vault wins
    ''' over vaultid. "&amp;" goes only between parameters, and "?" only when at least one exists.
    ''' For vaultid=5 and fileid=7 the result is "selectvault.aspx?vaultid=5&amp;fileid=7".
    ''' </summary>
    Public Function GetRedirectLink() As String
        Dim szDestination As String
        szDestination = "selectvault.aspx"

        Dim szRedirLink As String
        szRedirLink = ""

        'pass the requested vault, document and file on to the selectvault.aspx page
        If Request.QueryString("vault") <> "" Then
            szRedirLink = szRedirLink & "vault=" & Request.QueryString("vault")
        ElseIf Request.QueryString("vaultid") <> "" Then
            szRedirLink = szRedirLink & "vaultid=" & Request.QueryString("vaultid")
        End If
        If Request.QueryString("docid") <> "" Then
            If szRedirLink <> "" Then
                szRedirLink = szRedirLink & "&"
            End If
            szRedirLink = szRedirLink & "docid=" & Request.QueryString("docid")
        End If
        If Request.QueryString("fileid") <> "" Then
            If szRedirLink <> "" Then
                szRedirLink = szRedirLink & "&"
            End If
            szRedirLink = szRedirLink & "fileid=" & Request.QueryString("fileid")
        End If

        Dim szTarget As String
        If szRedirLink <> "" Then
            szTarget = szDestination & "?" & szRedirLink
        Else
            szTarget = szDestination
        End If

        GetRedirectLink = szTarget
    End Function
    Private Function GetVault() As MFilesAPI.Vault
        GetVault = Session("oVault")
    End Function

End Class
