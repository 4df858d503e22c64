' Runs the check-in dialog for one object version. The first request reads the version from the
' query string, keeps it in ViewState and loads the object's current files into the upload
' control. Confirming writes each file change to the vault, checks the object in, tells the
' current listing condition about the check-in and updates the session's selected object.
' Cancelling only discards the upload list. Both outcomes set the integer flags that ask for the
' window to close and, after a check-in, for the listing to refresh.
Option Strict Off

Imports MFilesAPI

Partial Public Class checkin
    Inherits System.Web.UI.Page

    Public g_szErr As String = ""
    ''' <summary>
    ''' Set to 1 by the OK and Cancel handlers; the refresh flag stays 0 on cancel.
    ''' </summary>
    Public g_iCloseWindow As Integer = 0
    Public g_iRefreshListing As Integer = 0

    Public resTitle As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim collFiles As ObjectFiles
        Dim oObjVer As ObjVer
        Dim oFile As ObjectFile
        Dim szObjVer As String

        Response.Expires = -200000
        VerifyLoggedOn(Response, Session)

        resTitle = LoadResourceString(0, IDS_WEB_DLGTITLE_CHECKIN, False)
        Me.m_lblSelectFiles.Text = LoadResourceString(0, IDS_WEB_MSG_SELECT_FILES_FOR_OBJECT, False)

        ' Only the first request loads the version; postbacks read it back from ViewState through
        ' the ObjVer property.
        If Not Page.IsPostBack Then
            Me.m_FileUpload.UploadedFiles.Clear()

            oObjVer = New ObjVer()
            szObjVer = Request.QueryString("objver")
            oObjVer.Unserialize(UnserializeByteArray(szObjVer))
            Me.ObjVer = oObjVer

            collFiles = Me.Vault.ObjectFileOperations.GetFiles(oObjVer)
            For Each oFile In collFiles
                Me.m_FileUpload.UploadedFiles.AddFile(oObjVer, oFile)
            Next
        End If
    End Sub

    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Dim szErr As String
        ' The upload control's error is copied only when non-empty, so an empty value never clears
        ' an error already set.
        szErr = Me.m_FileUpload.ErrorMessage
        If Not String.IsNullOrEmpty(szErr) Then
            Me.g_szErr = szErr
        End If
        m_FileUpload.OkButtonText = LoadResourceString(0, IDS_WEB_BTNTITLE_CHECK_IN, False)
        m_FileUpload.CancelButtonText = LoadResourceString(0, IDS_WEB_BTNTITLE_CANCEL, False)
    End Sub
    Public ReadOnly Property Vault() As Vault
        Get
            Vault = Session.Item("oVault")
        End Get
    End Property

    Protected Sub m_FileUpload_Cancel(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_FileUpload.Cancel
        Me.m_FileUpload.UploadedFiles.Clear()
        Me.g_iRefreshListing = 0
        Me.g_iCloseWindow = 1
    End Sub

    Protected Sub m_FileUpload_OK(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_FileUpload.OK
        Dim i As Integer
        Dim oFileData As CMFUploadedFile

        Dim oCheckedInData As ObjectVersion

        ' Any count other than one, including zero, marks the object as not single-file before the
        ' files are written.
        If Me.m_FileUpload.UploadedFiles.Count <> 1 Then
            Me.Vault.ObjectOperations.SetSingleFileObject(Me.ObjVer, False)
        End If
        For i = 0 To Me.m_FileUpload.UploadedFiles.Count - 1
            oFileData = Me.m_FileUpload.UploadedFiles.Item(i)
            ' An existing file with a new source has its content replaced and is renamed if its
            ' name changed. A new entry with a source is added. Entries without a source are left
            ' as they are.
            If oFileData.AssociatedWithObjectFile And oFileData.HasSourceFile Then
                Me.Vault.ObjectFileOperations.UploadFile(oFileData.FileVer.ID, _
                    oFileData.FileVer.Version, oFileData.SourcePath)
                If oFileData.FileNameChanged Then
                    Me.Vault.ObjectFileOperations.RenameFile(Me.ObjVer, _
                        oFileData.FileVer, oFileData.Title, oFileData.Extension, True)
                End If
            ElseIf Not oFileData.AssociatedWithObjectFile And oFileData.HasSourceFile Then
                Me.Vault.ObjectFileOperations.AddFile(Me.ObjVer, _
                    oFileData.Title, oFileData.Extension, _
                    oFileData.SourcePath)
            End If
        Next
        ' Check-in follows every file change on the same version, and its result feeds both the
        ' listing notification and the selection update.
        oCheckedInData = Me.Vault.ObjectOperations.CheckIn(Me.ObjVer)
        Me.GetCurrentListingCondition.OnAfterObjectOperation( _
            CMFListingCondition.enumObjectOperation.eooCheckIn, oCheckedInData)

        ' Update selected object version:
        Dim oSelected As ObjVer
        oSelected = DirectCast(Me.Session.Item("SelectedObject"), ObjVer)
        If Not IsNothing(oSelected) Then
            With oCheckedInData.ObjVer
                .Version = -1
                ' Only type and ID decide the match. The stored selection takes the checked-in
                ' version with Version set to -1.
                If .Type = oSelected.Type And .ID = oSelected.ID Then
                    Me.Session.Item("SelectedObject") = oCheckedInData.ObjVer
                End If
            End With
        End If

        Me.m_FileUpload.UploadedFiles.Clear()

        Me.g_iRefreshListing = 1
        Me.g_iCloseWindow = 1
    End Sub

    ''' <summary>
    ''' Each read builds a fresh ObjVer from the serialized bytes, so changes to the returned object
    ''' are not kept unless it is assigned back.
    ''' </summary>
    Private Property ObjVer() As ObjVer
        Get
            Dim oObjVer As ObjVer
            oObjVer = New ObjVer()
            oObjVer.Unserialize(Me.ViewState.Item("ObjVer"))

            ObjVer = oObjVer
        End Get
        Set(ByVal Value As ObjVer)
            Me.ViewState.Item("ObjVer") = Value.Serialize
        End Set
    End Property

    Private Function GetCurrentListingCondition() As CMFListingCondition
        GetCurrentListingCondition = Helper.GetCurrentListingCondition(Me.Session)
    End Function
End Class
