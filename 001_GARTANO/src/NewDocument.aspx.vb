' First step of creating a new document: the page collects files through m_FileUpload and keeps
' the target object type id in view state. OK redirects to editdocprops.aspx with that type id and
' keepuploadedfiles=1. Cancel clears the uploaded files and raises g_iCloseWindow for the page
' markup.
#Region " Imports "

Imports MFilesAPI
Imports GARTANO.Helper
#End Region ' Imports

''' <summary>
''' It provides the infrastructure to add a new object file which will be used to create a new object later.
''' </summary>
''' <remarks></remarks>
Partial Public Class NewDocument
    Inherits System.Web.UI.Page

    Public g_szErr As String = ""
    ''' <summary>
    ''' False converts to 0 here; Cancel sets it to 1.
    ''' </summary>
    Public g_iCloseWindow As Integer = False

    'language resources
    Public resTitle As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Expires = -200000
        VerifyLoggedOn(Response, Session)

        'load the language resources
        resTitle = LoadResourceString(0, IDS_WEB_BTNTITLE_NEW_DOCUMENT, False)
        m_lblIntroduction.Text = LoadResourceString(0, IDS_WEB_MSG_NEW_DOCUMENT_UPLOAD_INTRO, False)

        If IsPostBack = False Then
            ' Clearing only on the first request keeps files added during later postbacks.
            m_FileUpload.UploadedFiles.Clear() 'clear this collection from the previous session

            'set the ObjectTypeId
            Dim iObjectTypeId As Integer = 0
            ' A missing objecttypeid leaves 0; a non-numeric value fails the implicit
            ' string-to-Integer conversion.
            If IsNothing(Request.QueryString.Item("objecttypeid")) = False Then
                iObjectTypeId = Request.QueryString.Item("objecttypeid")
            End If
            ' The query string is only read on the first request, and postbacks take the id back
            ' from view state.
            ObjectType = iObjectTypeId
        End If

    End Sub

    Protected Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Dim szErr As String = m_FileUpload.ErrorMessage
        If String.IsNullOrEmpty(szErr) = False Then
            g_szErr = szErr
        End If

        ' With no files the OK button reads as Skip, yet it still redirects, so a document can be
        ' started without a file.
        If m_FileUpload.UploadedFiles.Count > 0 Then
            m_FileUpload.OkButtonText = LoadResourceString(0, IDS_WEB_BTNTITLE_OK, False)
        Else
            m_FileUpload.OkButtonText = LoadResourceString(0, IDS_WEB_BTNTITLE_SKIP, False)
        End If
        m_FileUpload.CancelButtonText = LoadResourceString(0, IDS_WEB_BTNTITLE_CANCEL, False)
    End Sub

    Protected Sub m_FileUpload_OK(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_FileUpload.OK
        'redirect to the document properties page
        Dim szNewLink As String
        szNewLink = "editdocprops.aspx?objecttypeid=" & ObjectType & "&keepuploadedfiles=1"
        ' Passing True ends the response here, so nothing after the redirect runs for this
        ' request.
        Response.Redirect(szNewLink, True)
    End Sub

    Protected Sub m_FileUpload_Cancel(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_FileUpload.Cancel
        m_FileUpload.UploadedFiles.Clear()
        g_iCloseWindow = 1
    End Sub

    Private ReadOnly Property Vault() As MFilesAPI.Vault
        Get
            Return Session.Item("oVault")
        End Get
    End Property

    Private Property ObjectType() As Integer
        Get
            ' Before the setter has run, the view state entry is Nothing, which converts to 0.
            Return ViewState("ObjectType")
        End Get
        Set(ByVal Value As Integer)
            ViewState("ObjectType") = Value
        End Set
    End Property
End Class
