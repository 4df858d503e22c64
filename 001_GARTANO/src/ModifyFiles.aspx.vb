#Region " Imports "

Imports System.IO
Imports MFilesAPI
Imports GARTANO.Helper
#End Region ' Imports

''' <summary>
''' It provides the infrastructure to modify object files related to objects.
''' </summary>
''' <remarks></remarks>
Partial Public Class ModifyFiles
    Inherits System.Web.UI.Page

    Public g_szErr As String = ""
    ''' <summary>
    ''' Both flags hold 0 or 1. Only the OK and Cancel handlers set them to 1.
    ''' </summary>
    Public g_iCloseWindow As Integer = False 'close window after modification is finished
    Public g_iRefreshListing As Integer = False
    'language resources
    Public resTitle As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Expires = -200000
        VerifyLoggedOn(Response, Session)

        'load the language resources
        resTitle = LoadResourceString(0, IDS_WEB_DLGTITLE_MODIFY_FILES, False)
        m_lblModifyFiles.Text = LoadResourceString(0, IDS_WEB_MSG_SELECT_FILES_FOR_OBJECT, False)

        If IsPostBack = False Then
            m_FileUpload.UploadedFiles.Clear() 'clear this collection from the previous session

            'set the ObjVer property
            Dim oObjVer As ObjVer = New ObjVer
            ' The object version is read from the query string only on the first request and kept
            ' in view state afterwards, so postbacks don't need it again.
            Dim szObjVer As String = Request.QueryString("objver")
            oObjVer.Unserialize(UnserializeByteArray(szObjVer))
            Me.ObjVer = oObjVer

            'fill the file list
            Dim oObjectFiles As ObjectFiles
            oObjectFiles = Vault.ObjectFileOperations.GetFiles(oObjVer)

            Dim oObjectFile As ObjectFile
            ' Every current file of the object is listed so the user can delete, replace or rename
            ' it.
            For Each oObjectFile In oObjectFiles
                m_FileUpload.UploadedFiles.AddFile(oObjVer, oObjectFile)
            Next
        End If

    End Sub

    Protected Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Dim szErr As String = m_FileUpload.ErrorMessage
        ' The control's error is copied only when present, so g_szErr otherwise stays empty.
        If String.IsNullOrEmpty(szErr) = False Then
            g_szErr = szErr
        End If
        m_FileUpload.OkButtonText = LoadResourceString(0, IDS_WEB_BTNTITLE_OK, False)
        m_FileUpload.CancelButtonText = LoadResourceString(0, IDS_WEB_BTNTITLE_CANCEL, False)
    End Sub

    Protected Sub m_FileUpload_Cancel(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_FileUpload.Cancel
        m_FileUpload.UploadedFiles.Clear()
        ' Cancelling changes nothing in the vault, so the listing is not refreshed.
        g_iRefreshListing = False
        g_iCloseWindow = 1
    End Sub

    Protected Sub m_FileUpload_OK(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_FileUpload.OK
        'if the user deleted any files, we should remove it now.
        Dim oFileVer As FileVer
        ' Removals are applied first, against the object version stored at page load.
        For Each oFileVer In m_FileUpload.UploadedFiles.DeletedAssociatedFiles
            Vault.ObjectFileOperations.RemoveFile(ObjVer, oFileVer)
        Next

        'if the user uploaded upgraded any files, add the source files to the object
        For iFile As Integer = 0 To m_FileUpload.UploadedFiles.Count - 1
            Dim oUploadedFile As CMFUploadedFile
            oUploadedFile = m_FileUpload.UploadedFiles(iFile)

            ' Files without a new source file are left unchanged. An existing file with a source
            ' gets its contents replaced, and only then is it renamed if its name changed.
            If oUploadedFile.AssociatedWithObjectFile = True And oUploadedFile.HasSourceFile() = True Then
                'the uploaded file was a source file of an existing file - make sure the contents are updated.
                Vault.ObjectFileOperations.UploadFile(oUploadedFile.FileVer.ID, oUploadedFile.FileVer.Version, oUploadedFile.SourcePath)
                'we might need to rename the file. oUploadedFile stores the new name
                If oUploadedFile.FileNameChanged = True Then
                    Vault.ObjectFileOperations.RenameFile(ObjVer, oUploadedFile.FileVer, oUploadedFile.Title, oUploadedFile.Extension, True)
                End If
            ElseIf oUploadedFile.AssociatedWithObjectFile = False And oUploadedFile.HasSourceFile() = True Then
                'the user has uploaded a new file - add it now
                Vault.ObjectFileOperations.AddFile(ObjVer, oUploadedFile.Title, oUploadedFile.Extension, oUploadedFile.SourcePath)
            End If
        Next

        Dim oObjectVersion As ObjectVersion
        ' Object info is read after all file changes so the listing is updated with the result.
        oObjectVersion = Vault.ObjectOperations.GetObjectInfo(ObjVer, True, False)
        GetCurrentListingCondition.OnAfterObjectOperation(CMFListingCondition.enumObjectOperation.eooModifyFiles, oObjectVersion)

        ' Cleared so the next opening of the page starts with an empty list.
        m_FileUpload.UploadedFiles.Clear()
        g_iRefreshListing = 1 'signal the master page to refresh
        g_iCloseWindow = 1 'close this window
    End Sub

    Private ReadOnly Property Vault() As MFilesAPI.Vault
        Get
            Return Session.Item("oVault")
        End Get
    End Property

    Private Property ObjVer() As MFilesAPI.ObjVer
        Get
            ' Each read unserializes a fresh ObjVer from view state.
            Dim oObjVer As New ObjVer
            oObjVer.Unserialize(ViewState("ObjVer"))
            Return oObjVer
        End Get
        Set(ByVal Value As ObjVer)
            Me.ViewState("ObjVer") = Value.Serialize
        End Set
    End Property
    Private Function GetCurrentListingCondition() As CMFListingCondition
        GetCurrentListingCondition = Helper.GetCurrentListingCondition(Session)
    End Function
End Class
