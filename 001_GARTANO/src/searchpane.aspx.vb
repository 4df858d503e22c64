' Fills public string fields for the search pane page: a background image path from the session's
' icon table, plus localized labels loaded with Helper.LoadResourceString.
Imports System.Web
Partial Public Class searchpane
    Inherits System.Web.UI.Page

    Private designerPlaceholderDeclaration As System.Object

    Public szSearchPaneBackgroundImage As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub
    Public resSearch As String
    Public resQuickSearchHelpText As String
    Public resSearchInMetaData As String
    Public resSearchInFileContents As String
    Public resSearchInMetaDataAndFileContents As String
    Public resViewModeThumbNails As String
    Public resViewModeDetails As String
    Public resSearchWithinThisFolder As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Expires = -200000
        ' dicIcons is read from the session and indexed late-bound, so it must already be in the
        ' session with a searchpanebackground entry before this page loads.
        szSearchPaneBackgroundImage = CStr(Session.Item("dicIcons")("searchpanebackground"))

        resSearch = Helper.LoadResourceString(0, 26100, False)
        resQuickSearchHelpText = Helper.LoadResourceString(0, 26099, False)

        resSearchInMetaData = Helper.LoadResourceString(0, 27016, False)
        resSearchInFileContents = Helper.LoadResourceString(0, 27017, False)
        resSearchInMetaDataAndFileContents = Helper.LoadResourceString(0, 27018, False)
        resViewModeThumbNails = Helper.LoadResourceString(0, 27019, False)
        resViewModeDetails = Helper.LoadResourceString(0, 27020, False)
        ' Only this label goes through a named ResourceIDs constant; the others pass literal IDs,
        ' which are looked up the same way.
        resSearchWithinThisFolder = Helper.LoadResourceString(0, IDS_WEB_CHECK_SEARCH_WITHIN_THIS_FOLDER, False)
    End Sub

End Class
