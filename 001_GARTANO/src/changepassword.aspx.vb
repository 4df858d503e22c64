Option Strict Off

Imports MFilesAPI
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class changepassword
    Inherits System.Web.UI.Page

    Public resOldPassword As String
    Public resNewPassword As String
    Public resConfirmNewPassword As String
    Public resOK As String
    Public resCancel As String
    Public resPasswordsDoesNotMatch As String

    Public m_bCloseWindow As Boolean = False
    ''' <summary>
    ''' Stays empty unless a click fails one of the checks.
    ''' </summary>
    Public m_szErrorMessage As String = ""

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "
    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        VerifyLoggedOn(Response, Session)

        resOldPassword = LoadResourceString(0, 27053, False)
        resNewPassword = LoadResourceString(0, 27054, False)
        resConfirmNewPassword = LoadResourceString(0, 27055, False)
        resOK = LoadResourceString(0, IDS_WEB_BTNTITLE_OK, False)
        resCancel = LoadResourceString(0, IDS_WEB_BTNTITLE_CANCEL, False)
        resPasswordsDoesNotMatch = LoadResourceString(0, 26555, False)

        btnOk.Text = resOK
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOk.Click
        Dim oVault As Vault

        ' The mismatch check runs before the permission check, so a mismatch is reported even when
        ' changing the password is not allowed.
        If txtNewPassword1.Text <> txtNewPassword2.Text Then
            m_szErrorMessage = resPasswordsDoesNotMatch
            Return
        End If

        ' Permission is checked again on every click, not only when the page loads.
        If Not IsChangingPasswordAllowed(Session) Then
            m_szErrorMessage = LoadResourceString(0, IDS_WEB_MSG_CHANGING_PASSWORD_NOT_ALLOWED, False)
            Return
        End If

        oVault = DirectCast(Session.Item("oVault"), Vault)

        ' If ChangePassword raises an error, m_bCloseWindow stays False and the error propagates.
        oVault.ChangePassword(txtOldPassword.Text, txtNewPassword1.Text)
        m_bCloseWindow = True
    End Sub
End Class
