Public Class uploadfile
    Inherits System.Web.UI.Page

    Private m_oObjVer As New MFilesAPI.ObjVer
    Private m_lFileID As Long = 0
    Private m_lFileVer As Long = 0

    Public m_bCloseWindow As Boolean = False
    Public m_bCloseWindowError As Boolean = False


    Public resUpdateDocument As String
    Public resUpdateDocumentHelpText As String
    Public resUpdate As String
    Public resCancel As String
    Public resFileSizeZero As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Response.Expires = -200000
        VerifyLoggedOn(Response, Session)

        '26131; To change title of this document, press new title
        resUpdateDocument = LoadResourceString(0, 26131, False)

        '26132; Press Browse-button to open SelectFileDialog.
        resUpdateDocumentHelpText = LoadResourceString(0, 26132, False)

        '26133; Update file
        btnUpdate.Text = LoadResourceString(0, 26133, False)

        '26134; Cancel
        resCancel = LoadResourceString(0, IDS_WEB_BTNTITLE_CANCEL, False)

        '26138; File that you want to upload is empty. Please choose another file.
        resFileSizeZero = LoadResourceString(0, 26138, False)

        If (Request.QueryString("objver") <> "" And Request.QueryString("fileid") <> "" And Request.QueryString("filever") <> "") Then
            'This is upload file:
            m_oObjVer.Unserialize(UnserializeByteArray((Request.QueryString("objver"))))
            m_lFileID = Request.QueryString("fileid")
            m_lFileVer = Request.QueryString("filever")
        End If
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click

        VerifyLoggedOn(Response, Session)
        Dim oVault As MFilesAPI.Vault
        oVault = Session("oVault")


        If fileupload.PostedFile.ContentLength = 0 Then
            m_bCloseWindowError = True
            Exit Sub
        End If
        Dim objstreamSource As System.IO.Stream
        objstreamSource = fileupload.PostedFile.InputStream

        Dim lFileSize As Long
        lFileSize = 0


        lFileSize = objstreamSource.Length

        'File size to upload to server once
        Dim nBlockSize As Integer = (15 * 64 * 1024) '15 times 64 kB... whatever

        Dim bBlockSent As Boolean
        bBlockSent = False

        'Actual file size to upload
        Dim nActualTransactionSize As Long
        nActualTransactionSize = 0

        'Upload transaction ID
        Dim uploadID As Integer
        uploadID = oVault.ObjectFileOperations.UploadFileBlockBegin()

        Dim bytesSourceToUpload() As Byte
        Dim nCurrentBlockSize As Long
        Do While (True)
            nCurrentBlockSize = 0
            ReDim bytesSourceToUpload(nBlockSize - 1)
            nCurrentBlockSize = objstreamSource.Read(bytesSourceToUpload, 0, nBlockSize)

            ReDim Preserve bytesSourceToUpload(nCurrentBlockSize - 1)

            If nCurrentBlockSize = 0 And bBlockSent = True Then
                Exit Do
            End If


            oVault.ObjectFileOperations.UploadFileBlock(uploadID, lFileSize, nActualTransactionSize, bytesSourceToUpload)

            bBlockSent = True

            If nCurrentBlockSize = 0 Then
                Exit Do
            End If

            nActualTransactionSize = nActualTransactionSize + nCurrentBlockSize

        Loop

        'committing the upload by file-/name version:
        oVault.ObjectFileOperations.UploadFileCommit(uploadID, m_lFileID, m_lFileVer, nActualTransactionSize)

        'SUCCESS! Update file name extension in database!

        Dim oObjectVersion As MFilesAPI.ObjectVersion = oVault.ObjectOperations.GetObjectInfo(m_oObjVer, False, False)
        Dim objectFiles As MFilesAPI.ObjectFiles = oObjectVersion.Files
        Dim objectFile As MFilesAPI.ObjectFile
        Dim lPosition As Integer
        Dim szExtension As String
        szExtension = ""
        lPosition = InStrRev(fileupload.PostedFile.FileName, ".")
        If lPosition <> 0 Then
            szExtension = LCase(Mid(fileupload.PostedFile.FileName, lPosition + 1))
        End If

        For Each objectFile In objectFiles
            If objectFile.ID = m_lFileID And objectFile.Version = m_lFileVer Then
                If LCase(objectFile.Extension) = szExtension Then
                    Exit For 'Extension is the same
                Else
                    'Filetype has changed... RENAME FILENAME IN M-FILES!:
                    Dim oFileVer As New MFilesAPI.FileVer
                    oFileVer.ID = m_lFileID
                    oFileVer.Version = m_lFileVer
                    oVault.ObjectFileOperations.RenameFile(m_oObjVer, oFileVer, objectFile.Title, szExtension, False)

                    Exit For 'Extension is changed.
                End If
            End If
        Next
        m_bCloseWindow = True


    End Sub
End Class
