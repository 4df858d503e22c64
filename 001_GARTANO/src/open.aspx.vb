' Streams one file of an object version to the browser, either as a download or for inline
' display. Page_Load logs the user on when the request needs a session, then resolves the vault,
' object version and file from the query string. It works out the file size, sets the content
' headers and copies the file block by block from a vault download session into the response
' before ending it.
Imports System.Web.HttpServerUtility

Imports System.Web.HttpContext

Public Class openfile
    Inherits System.Web.UI.Page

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


        Dim iVaultID As Integer = -1
        iVaultID = Request.QueryString.Item("vaultid")
        Dim bOpenDialog As Boolean = True

        ' See if we need to automatic log on or give back an error instead of redirecting
        Dim sVaultGuid As String = Request.QueryString.Item("vault")
        Dim bRequiresLogin As Boolean = iVaultID = -1 And String.IsNullOrEmpty(sVaultGuid)
        Dim bGuestAllowed As Boolean = iVaultID = 0

        If bRequiresLogin Or (bGuestAllowed And Not Helper.IsLoggedOn(Session)) Then
            If Helper.IsLoggedOn(Session) = False Then
                Helper.AutomaticLogin(Application, Session, Request)
            End If

            ' Force a login screen if no automatic login is available
            Helper.VerifyLoggedOn(Response, Session, Request, False)
        End If

        ' Reads the vault ID again through Helper, so the raw query value serves only the login
        ' decision above.
        iVaultID = Helper.ParseVaultIDFromRequest(Request, Session)
        bOpenDialog = True
        ' Only showopendialog=0 switches from an attachment download to inline display.
        If Request.QueryString.Item("showopendialog") = "0" Then
            bOpenDialog = False
        End If

        Dim iObjID As Long = -1
        Dim oObjVer As MFilesAPI.ObjVer = Helper.ParseObjVersionFromRequest(Request)
        iObjID = oObjVer.ID
        Dim oFileVerReal As New MFilesAPI.FileVer
        oFileVerReal.ID = Helper.ParseFileIDFromRequest(Request)

        Dim oVault As MFilesAPI.Vault = Helper.GetVault(iVaultID, iObjID, oFileVerReal.ID, Request, Response, Session)

        Dim bGetLatestVersion As Boolean = False
        ' Version -1 makes GetObjectInfo return the latest version.
        If oObjVer.Version = -1 Then bGetLatestVersion = True

        Dim oObjectVersion As MFilesAPI.ObjectVersion = oVault.ObjectOperations.GetObjectInfo(oObjVer, bGetLatestVersion, False)

        ' The file ID and version come from the object version's file information and replace the
        ' ID parsed from the request.
        Dim oFileInfo As Helper.MFDocumentFileInformation = Helper.GetDocumentFileInfo(oObjectVersion, oFileVerReal.ID)
        oFileVerReal.ID = oFileInfo.FileID
        oFileVerReal.Version = oFileInfo.FileVer
        Dim sFileName As String = oFileInfo.FileName

        Dim lFileSize As Long = 0
        Dim lErrorCode As Object = 0
        ' Errors from GetFileSize are captured instead of thrown, so the code below can choose
        ' whether to retry.
        On Error Resume Next
        lFileSize = oVault.ObjectFileOperations.GetFileSize(oFileVerReal)
        lErrorCode = Err.Number
        On Error GoTo 0

        ' For this error code the latest version of the file is tried. If that fails with the same
        ' code, the size stays 0 and no download session is opened, which gives an empty body.
        If lErrorCode = -2147221503 Then
            On Error Resume Next
            oFileVerReal = oVault.ObjectFileOperations.GetLatestFileVersion(oFileVerReal.ID, False)
            lErrorCode = Err.Number
            On Error GoTo 0

            If lErrorCode = -2147221503 Then
                lFileSize = 0
            Else
                lFileSize = oVault.ObjectFileOperations.GetFileSize(oFileVerReal)
            End If
        ElseIf lErrorCode <> 0 Then
            lFileSize = oVault.ObjectFileOperations.GetFileSize(oFileVerReal)
        End If

        sFileName = Helper.EncodeDocumentFileName(sFileName)

        If bOpenDialog Then
            Response.AppendHeader("Content-Disposition", "attachment; filename=" & sFileName)
        Else
            Response.AppendHeader("Content-Disposition", "inline; filename=" & sFileName)
        End If
        ' Octet-stream is the fallback; the session's mime map replaces it when it holds the
        ' file's extension.
        Response.ContentType = "application/octet-stream"

        Dim oMimeTypes As System.Collections.SortedList
        oMimeTypes = Session.Item("mapMimeTypes")

        If oMimeTypes.ContainsKey(oFileInfo.FileExtension) Then
            Response.ContentType = oMimeTypes.Item(oFileInfo.FileExtension)
        End If

        ' Content-Length uses the size from GetFileSize, while the loop below runs to the download
        ' session's own FileSize.
        Response.AppendHeader("Content-Length", lFileSize)

        Dim oFileDownloadSession As MFilesAPI.FileDownloadSession = Nothing
        Dim iDownloadSessionID As Integer = 0
        ' A zero size skips the download session, so the loop below writes nothing.
        If lFileSize > 0 Then
            oFileDownloadSession = oVault.ObjectFileOperations.DownloadFileInBlocks_Begin(oFileVerReal.ID, oFileVerReal.Version)
            lFileSize = oFileDownloadSession.FileSize
            iDownloadSessionID = oFileDownloadSession.DownloadID
        End If

        ' Each read asks for up to 960 KiB, and both counters advance by the length of the
        ' returned array (UBound + 1). Example: a 2,000,000-byte file read in full blocks takes
        ' reads of 983,040, 983,040 and 33,920 bytes.
        Dim iBlockSize As Integer = 960 * 1024
        Dim lCurrBlockStart As Long = 0
        Dim lBytesDownloaded As Long = 0
        Dim bytBlock() As Byte
        Do While lFileSize > lBytesDownloaded And Not iDownloadSessionID = 0
            bytBlock = oVault.ObjectFileOperations.DownloadFileInBlocks_ReadBlock(iDownloadSessionID, iBlockSize, lCurrBlockStart)
            lCurrBlockStart = lCurrBlockStart + UBound(bytBlock) + 1
            lBytesDownloaded = lBytesDownloaded + UBound(bytBlock) + 1

            Response.BinaryWrite(bytBlock)
            ' Flushing after each block sends the data to the client as it is read instead of
            ' buffering the whole file.
            Response.Flush()
        Loop

        ' Ends the response so that nothing from page rendering is added after the file bytes.
        Response.End()
    End Sub

End Class
