Option Strict Off

Imports MFilesAPI
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class addusers
    Inherits System.Web.UI.Page

    Public m_bCloseWindow As Boolean = False

    Public resDialogTitle As String
    Public resAdd As String
    Public resClose As String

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
        Dim oVault As Vault
        Dim oUsersData As KeyNamePairs
        Dim oUserData As KeyNamePair
        Dim bListUser As Boolean
        Dim lIndex As Long
        Dim aszFilter As Array

        ' A negative expiry marks the page as already expired, so the browser fetches a fresh user
        ' list each time instead of showing a cached one.
        Response.Expires = -200000
        VerifyLoggedOn(Response, Session)

        resDialogTitle = LoadResourceString(0, 27050, False)
        resAdd = LoadResourceString(0, 26164, False)
        resClose = LoadResourceString(0, 26165, False)

        oVault = DirectCast(Session.Item("oVault"), Vault)

        ' The filter holds colon-separated user keys that are already in the list. Those users are
        ' skipped, so only users not yet added are offered.
        aszFilter = Split(Request.QueryString.Item("filter"), ":")

        oUsersData = oVault.UserOperations.GetUserList()
        For Each oUserData In oUsersData
            lIndex = 0
            bListUser = True
            ' Users with an empty name are never listed.
            If String.IsNullOrEmpty(oUserData.Name) Then bListUser = False

            If bListUser Then
                For lIndex = 0 To UBound(aszFilter)
                    ' Keys are compared as text, so a filter entry must match the key's string
                    ' form exactly.
                    If CStr(aszFilter(lIndex)) = CStr(oUserData.Key) Then
                        bListUser = False
                        Exit For
                    End If
                Next
            End If

            If bListUser Then
                ' The item's value carries the user key and its text carries the name.
                Me.listboxUsers.Items.Add(New ListItem(oUserData.Name, oUserData.Key))
            End If
        Next
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Me.btnAdd.Text = resAdd
    End Sub
End Class
