Imports System.Web
Imports MFilesAPI
Partial Public Class selectvault
    Inherits System.Web.UI.Page

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Public resSelectVault As String
    Public szSelectVaultImage As String
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Expires = -200000
        szSelectVaultImage = CStr(Session.Item("dicIcons")("selectvault"))
        resSelectVault = Helper.LoadResourceString(0, 26098, False)
        btnLogIn.Text = Helper.LoadResourceString(0, 26097, False)
        ' The vault choice and any automatic login happen only on the first request; the login
        ' button posts back and is handled in btnLogIn_Click.
        If Not Page.IsPostBack Then
            Dim vaults As VaultsOnServer = Helper.GetMFilesServerApplication(Session).GetVaults()
            Dim szVaultGUID As String = ""
            If Not Request.QueryString.Item("vault") = "" Then
                szVaultGUID = Request.QueryString.Item("vault")
            Else
                If Not Request.QueryString.Item("vaultid") = "" Then
                    ' CInt throws on a non-numeric vaultid. The session must hold
                    ' "dicVaultIDToGUID". An id that is not in it leaves the GUID empty, and the
                    ' page goes on to the normal selection.
                    Dim vaultid As Integer = CInt(Request.QueryString.Item("vaultid"))
                    Dim dicVaultIDToGUID As IDictionary = CType(Session.Item("dicVaultIDToGUID"), IDictionary)
                    If dicVaultIDToGUID.Contains(vaultid) Then
                        szVaultGUID = CStr(dicVaultIDToGUID.Item(vaultid))
                    End If
                End If
            End If
            ' DocID and FileID live in view state so they survive the postback from the login
            ' button.
            DocID = Request.QueryString.Item("docid")
            FileID = Request.QueryString.Item("fileid")

            Dim bAlreadyHandled As Boolean = False
            If szVaultGUID <> "" Then
                ' If a vault GUID was given in the query string, then PerformLogin using the given vault GUID.
                Helper.PerformLogin(szVaultGUID, "", Session)
                bAlreadyHandled = True
            Else
                If vaults.Count = 1 Then
                    ' If only one vault, then PerformLogin using the only vault (the Select Vault page has no point)
                    Dim Vault As VaultOnServer = vaults.Item(1)
                    Helper.PerformLogin(Vault.GUID, Vault.Name, Session)
                    bAlreadyHandled = True
                Else
                    If Helper.IsLoggedOn(Session) Then
                        ' The middle tier discovered our login in the session state
                        bAlreadyHandled = True
                    End If
                End If
            End If

            If bAlreadyHandled Then
                ' we have a one vault or we are already logged in, so no need to render the Select Vault page.
                PerformRedirect()
            End If

            ' Render options for each vault
            Dim iCounter As Integer = 0
            ' Items are inserted in server order. Each item value is the vault GUID that
            ' btnLogIn_Click passes to PerformLogin.
            For Each Vault As VaultOnServer In vaults
                rb.Items.Insert(iCounter, Vault.Name)
                rb.Items(iCounter).Value = Vault.GUID
                iCounter += 1
            Next
            ' Disable the next button in the unusal case that there are no vaults (this is most likely a server config error)
            If vaults.Count = 0 Then
                btnLogIn.Enabled = False
            Else
                ' select the first once directly
                rb.SelectedIndex = 0
            End If
        End If
    End Sub

    Private Sub btnLogIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogIn.Click
        ' The first vault is preselected on first load, so an item is selected unless the list is
        ' empty, and then the button is disabled.
        Helper.PerformLogin(rb.SelectedValue, rb.SelectedItem.Text, Session)
        PerformRedirect()
    End Sub

    Private Sub PerformRedirect()
        Dim szPage As String = GetRedirectPage()

        ' redirect
        Response.Redirect(szPage)
        ' Response.End stops the request, so the vault list below is not built once a login has
        ' been handled.
        Response.End()
    End Sub

    Private Function GetRedirectPage() As String
        ' default to webaccess page
        Dim szPage As String = "webaccess.aspx"

        ' stamp document if not empty
        If DocID <> "" Then
            szPage = "openfile.aspx"
            ' With docid 12 and fileid 3 this gives "openfile.aspx?docid=12&fileid=3". Without a
            ' docid, a fileid is dropped and the default page is used.
            szPage = szPage + "?docid=" + DocID
            If FileID <> "" Then
                szPage = szPage + "&fileid=" + FileID
            End If
        End If

        Return szPage
    End Function

    Private Property DocID() As String
        Set(ByVal Value As String)
            ViewState.Item("DocID") = Value
        End Set
        Get
            ' CStr of a missing view state entry gives "", which GetRedirectPage treats as no
            ' document.
            Return CStr(ViewState.Item("DocID"))
        End Get
    End Property

    Private Property FileID() As String
        Set(ByVal Value As String)
            ViewState.Item("FileID") = Value
        End Set
        Get
            Return CStr(ViewState.Item("FileID"))
        End Get
    End Property
End Class
