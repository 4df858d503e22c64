' Shows the version comment history of one object version and lets the user add a comment to it.
' Page_Load checks the login, loads localized captions and the vault from the session, and decodes
' the object version from the query string. It then builds the history as HTML and, on the first
' load only, prefills the text box from the workflow state. The read-only flag set there is
' applied to the controls in Page_PreRender. On submit, the comment is written to the version, the
' current listing condition is notified, and m_bCloseWindow is raised.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MFilesAPI


Public Class objectcomments
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Property definition used in btnSubmit_Click for the new comment value.
    ''' </summary>
    Public Const PROPERTY_COMMENT As Integer = 33
    Public Const PROPERTY_LAST_MODIFIED_BY = 23
    Public Const PROPERTY_STATUS_CHANGED = 24
    ''' <summary>
    ''' HTML built in Page_Load; every value taken from the vault is already HTML-encoded, and only
    ''' the br tags are added as markup.
    ''' </summary>
    Public m_szCommentHistory As String
    ''' <summary>
    ''' Becomes True only at the end of btnSubmit_Click, even when no comment was written.
    ''' </summary>
    Public m_bCloseWindow As Boolean = False

    ''' <summary>
    ''' Decoded again on every request, postbacks included; Page_Load runs before the click handler,
    ''' so btnSubmit_Click writes to this same version.
    ''' </summary>
    Private m_oObjVer As New MFilesAPI.ObjVer
    ''' <summary>
    ''' Decided in Page_Load and applied to the controls in Page_PreRender.
    ''' </summary>
    Private m_bReadOnly As Boolean = False

    Public resDialogTitle As String
    Public resComment As String
    Public resCommentHistory As String
    Public resCancel As String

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
    Protected WithEvents txtNewComment As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A negative expiry marks the response as already expired, so the dialog is fetched fresh
        ' each time.
        Response.Expires = -200000
        ' Runs before the session vault is read below.
        VerifyLoggedOn(Response, Session)

        resDialogTitle = LoadResourceString(0, 27028, False)
        resComment = LoadResourceString(0, 27029, False)
        resCommentHistory = LoadResourceString(0, 27030, False)
        resCancel = LoadResourceString(0, IDS_WEB_BTNTITLE_CANCEL, False)
        btnSubmit.Text = LoadResourceString(0, IDS_WEB_BTNTITLE_OK, False)

        Dim oVault As Vault = DirectCast(Session.Item("oVault"), MFilesAPI.Vault)
        ' The objver query value holds a serialized ObjVer, decoded by UnserializeByteArray.
        m_oObjVer.Unserialize(UnserializeByteArray((Request.QueryString.Item("objver"))))
        Dim oObjVerInfo As ObjectVersion = oVault.ObjectOperations.GetObjectInfo(m_oObjVer, False, False)

        resDialogTitle = resDialogTitle & " - " & oObjVerInfo.Title
        Dim oCommentHistory As VersionComments = oVault.ObjectPropertyOperations.GetVersionCommentHistory(m_oObjVer)
        Dim szCommentHistory As String = ""
        ' Each entry adds "date (author)" and a br, then the comment and two brs; two entries give
        ' two such blocks in the order the vault returns them.
        For Each oComment As MFilesAPI.VersionComment In oCommentHistory

            ' All three display values are encoded, so text typed by users cannot inject markup.
            Dim szComment As String = System.Web.HttpUtility.HtmlEncode(oComment.VersionComment.TypedValue.DisplayValue)
            Dim szAuthor As String = System.Web.HttpUtility.HtmlEncode(oComment.LastModifiedBy.TypedValue.DisplayValue)
            Dim szStateChangeDate As String = System.Web.HttpUtility.HtmlEncode(oComment.StatusChanged.TypedValue.DisplayValue)

            szCommentHistory = szCommentHistory & szStateChangeDate & " (" & szAuthor & ")<br>"
            szCommentHistory = szCommentHistory & szComment & "<br><br>"
        Next
        m_szCommentHistory = szCommentHistory

        ' If the object is checked out, show the version comment of the
        ' workflow state in the comment box.
        If oObjVerInfo.ObjectCheckedOutToThisUser And IsPostBack = False Then
            ' Only reached on the first load, so a postback keeps what the user typed instead of
            ' resetting it to the workflow comment.
            Dim oWFState As ObjectVersionWorkflowState = oVault.ObjectPropertyOperations.GetWorkflowState(m_oObjVer, False)
            ' Copies the workflow comment only when it is neither NULL nor Nothing, which leaves
            ' the box empty otherwise.
            If oWFState.VersionComment.TypedValue.IsNULL = False And IsNothing(oWFState.VersionComment.TypedValue.Value) = False Then
                txtNewComment.Text = oWFState.VersionComment.TypedValue.DisplayValue
            End If
        End If

        ' Check that the user doesn't have write access.
        If (Not oObjVerInfo.ThisVersionLatestToThisUser) Or oVault.ReadOnlyAccess Then
            ' Set when this version is not the latest one for this user or when the whole vault is
            ' read-only.
            m_bReadOnly = True
        End If

    End Sub

    ''' <summary>
    ''' Runs after Page_Load and any click handler, so the flag is final here.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        btnCancel.Text = resCancel
        If m_bReadOnly Then
            txtNewComment.ReadOnly = True
            btnSubmit.Visible = False
            ' With the submit button hidden, Enter and the initial focus go to Cancel.
            formi.DefaultButton = "btnCancel"
            formi.DefaultFocus = "btnCancel"
        Else
            txtNewComment.ReadOnly = False
            btnSubmit.Visible = True
            formi.DefaultButton = "btnSubmit"
            formi.DefaultFocus = "btnSubmit"
        End If

    End Sub

    Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        Dim szComment As String = txtNewComment.Text
        ' Empty text writes nothing, but the window is still closed below.
        If szComment <> "" Then
            Dim oVault As MFilesAPI.Vault = DirectCast(Session.Item("oVault"), MFilesAPI.Vault)
            Dim oPropertyValue As New PropertyValue
            oPropertyValue.PropertyDef = PROPERTY_COMMENT
            oPropertyValue.TypedValue.SetValue(MFDataType.MFDatatypeMultiLineText, szComment)

            ' The version data returned by the call is passed to the listing condition so that it
            ' can react to the comment operation.
            Dim oObjVerAndProps As ObjectVersionAndProperties = oVault.ObjectPropertyOperations.SetVersionComment(m_oObjVer, oPropertyValue)

            ' Raise the event
            GetCurrentListingCondition().OnAfterObjectOperation(CMFListingCondition.enumObjectOperation.eooComment, oObjVerAndProps.VersionData)
        End If

        m_bCloseWindow = True
    End Sub

    Private Function GetCurrentListingCondition() As CMFListingCondition
        ' Looks up the condition through the session.
        GetCurrentListingCondition = Helper.GetCurrentListingCondition(Session)
    End Function

End Class
