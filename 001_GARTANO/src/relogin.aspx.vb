' Prepares the relogin page. It writes a script block declaring bAlert from the optional notify
' query parameter, loads a localized string into resLoginRequired, and builds szLink, a quoted URL
' back to login.aspx that carries the vault and document parameters forward.
Imports System.Web
Imports System.Web.UI

Partial Public Class relogin
    Inherits System.Web.UI.Page

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Public resLoginRequired As String
    Public szLink As String
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A large negative Expires value makes the response already stale, so the browser
        ' refetches the page instead of reusing a cached copy.
        Response.Expires = -200000
        resLoginRequired = Helper.LoadResourceString(0, 26101, False)
        szLink = "login.aspx"
        Dim szScript As String = ""
        szScript += "<script language='javascript'>"
        If Request.QueryString.Item("notify") <> "" Then
            ' CBool accepts "true", "false" or numeric text; other text raises an exception. A
            ' missing notify behaves like notify=true.
            Dim bNotify As Boolean = CBool(Request.QueryString.Item("notify"))
            If bNotify Then
                szScript += "var bAlert = new Boolean( 1 );"
            Else
                szScript += "var bAlert = new Boolean( null );"
            End If
        Else
            szScript += "var bAlert = new Boolean( 1 );"
        End If
        szScript += "</script>"
        Response.Write(szScript)

        ' vault takes precedence over vaultid, and docid and fileid are forwarded only when one of
        ' them is present. For example, vault=a b&docid=7 gives 'login.aspx?vault=a+b&docid=7'.
        If Not Request.QueryString.Item("vault") = "" Or Not Request.QueryString.Item("vaultid") = "" Then
            If Request.QueryString.Item("vault") <> "" Then
                szLink += "?vault=" + HttpUtility.UrlEncode(Request.QueryString.Item("vault"))
            Else
                szLink += "?vaultid=" + HttpUtility.UrlEncode(Request.QueryString.Item("vaultid"))
            End If
            If Request.QueryString.Item("docid") <> "" Then
                szLink += "&docid=" + HttpUtility.UrlEncode(Request.QueryString.Item("docid"))
            End If
            If Request.QueryString.Item("fileid") <> "" Then
                szLink += "&fileid=" + HttpUtility.UrlEncode(Request.QueryString.Item("fileid"))
            End If
        End If
        szLink = "'" + szLink + "'"
    End Sub

End Class
