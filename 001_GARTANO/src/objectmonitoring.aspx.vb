' Lists the users who monitor an object, as HTML option elements, and sets up the OK and Cancel
' buttons. Page_Load reads the colon-separated user IDs from the monitoring query value and
' matches them against the vault's user list, building m_szMonitoring. The readonly query value
' sets m_bReadOnly, which Page_PreRender uses to hide OK and to move the default button and focus
' to Cancel.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MFilesAPI


Public Class objectmonitoring
    Inherits System.Web.UI.Page
    Public m_bCloseWindow As Boolean = False
    Public m_szMonitoring As String
    Public m_bReadOnly As Boolean = False

    Public resDialogTitle As String
    Public resAdd As String
    Public resRemove As String
    Public resOK As String
    Public resCancel As String
    Public resMonitoredBy As String
    Public resHelpText As String


    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents formi As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents btnOK As System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Expires = -200000
        VerifyLoggedOn(Response, Session)

        resDialogTitle = LoadResourceString(0, 27045, False)
        resAdd = LoadResourceString(0, 26164, False)
        resRemove = LoadResourceString(0, IDS_WEB_BTNTITLE_REMOVE, False)
        resOK = LoadResourceString(0, IDS_WEB_BTNTITLE_OK, False)
        resCancel = LoadResourceString(0, IDS_WEB_BTNTITLE_CANCEL, False)
        resMonitoredBy = LoadResourceString(0, 27046, False)
        resHelpText = LoadResourceString(0, 26226, False)

        Dim oVault As MFilesAPI.Vault = CType(Session.Item("oVault"), MFilesAPI.Vault)
        ' For example, "3:17" gives {"3","17"}; an absent or empty value gives a single empty
        ' element, which the check below skips.
        Dim aszMonitoring As Array = Split(Request.QueryString.Item("monitoring"), ":")
        Dim oUsers As KeyNamePairs = oVault.UserOperations.GetUserList()

        m_szMonitoring = ""
        Dim szHiddenText As String = LoadResourceString(0, IDS_WEB_VALUE_LIST_ITEM_HIDDEN, False)
        If aszMonitoring(0) <> "" Then
            ' Looping over users first puts the options in user-list order, not query order; IDs
            ' with no matching user are dropped, and an ID repeated in the query gives repeated
            ' options.
            For Each oUser As KeyNamePair In oUsers
                Dim i As Long = 0
                For i = 0 To UBound(aszMonitoring)
                    If aszMonitoring(i) = oUser.Key Then
                        Dim szUserName As String = oUser.Name
                        ' A user with no name is listed with the "(hidden)" text.
                        If String.IsNullOrEmpty(szUserName) Then
                            szUserName = szHiddenText
                        End If
                        ' Both the key and the name are encoded before they are placed in the
                        ' option markup.
                        m_szMonitoring = m_szMonitoring & "<option value=""" & System.Web.HttpUtility.HtmlEncode(CStr(oUser.Key)) & """>" & System.Web.HttpUtility.HtmlEncode(szUserName) & "</option>"
                    End If
                Next
            Next
        End If

        ' Check if the user has read only access.
        If Request.QueryString.Item("readonly") = "true" Then
            ' Set only by the exact value "true"; any other value leaves the dialog editable.
            m_bReadOnly = True
        End If
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        If Not m_bReadOnly Then
            formi.DefaultButton = "btnOK"
            formi.DefaultFocus = "btnOK"
        Else
            formi.DefaultButton = "btnCancel"
            formi.DefaultFocus = "btnCancel"
        End If
        btnOK.Text = resOK
        ' In read-only mode only Cancel is shown.
        btnOK.Visible = Not m_bReadOnly
        btnCancel.Text = resCancel
    End Sub
End Class
