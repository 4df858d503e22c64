Imports System.Web

''' <summary>
''' Serves a 128x128 PNG thumbnail of a vault document file after a logon check. Page_Load reads the
''' object version, vault ID and optional file ID from the request and resolves the vault. It
''' chooses which version's file to show, sets cache headers through SetBrowserCacheHeaders, fetches
''' the thumbnail bytes and writes them as the whole response. If the imageifnothumbnailavailable
''' query value is given and no thumbnail comes back, IsLocalUrl decides between redirecting to that
''' URL and retrying with the call marked "no error if failure".
''' </summary>
Public Class thumbnail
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
        ' The negative value, in minutes, marks the response as already expired until
        ' SetBrowserCacheHeaders sets its own expiry through Response.Cache.
        Response.Expires = -200000
        VerifyLoggedOn(Response, Session)

        'Get objid and fileid from request
        Dim lObjectId As Long
        lObjectId = -1


        Dim oObjVer As MFilesAPI.ObjVer
        oObjVer = ParseObjVersionFromRequest(Request)
        lObjectId = oObjVer.ID

        Dim lVaultId As Integer
        lVaultId = -1
        lVaultId = ParseVaultIDFromRequest(Request, Session)

        Dim lFileId As Integer = -1
        lFileId = ParseFileIDFromRequest(Request)

        Dim oVault As MFilesAPI.Vault
        oVault = GetVault(lVaultId, lObjectId, lFileId, Request, Response, Session)

        Dim bLatestCheckedIn As Boolean = False
        ' A version of -1 asks for the latest version, so GetObjectInfo is told to resolve the
        ' latest checked-in one.
        If oObjVer.Version = -1 Then
            bLatestCheckedIn = True
        End If
        Dim oObjectVersion As MFilesAPI.ObjectVersion = oVault.ObjectOperations.GetObjectInfo(oObjVer, bLatestCheckedIn, False)
        Dim oPreviousObjectVersion As MFilesAPI.ObjectVersion = Nothing
        Dim oPreviousObjVer As MFilesAPI.ObjVer

        ' For a checked-out version above 1, the version before it is also loaded; for example,
        ' checked-out version 5 also loads version 4.
        If oObjectVersion.ThisVersionCheckedOut = True And oObjVer.Version > 1 Then
            oPreviousObjVer = oObjVer.Clone
            oPreviousObjVer.Version = oObjVer.Version - 1
            oPreviousObjectVersion = oVault.ObjectOperations.GetObjectInfo(oPreviousObjVer, False, False)
        End If

        Dim CurrentDocumentFileInformation As Helper.MFDocumentFileInformation
        CurrentDocumentFileInformation = GetDocumentFileInfo(oObjectVersion, lFileId)
        Dim PreviousDocumentFileInformation As Helper.MFDocumentFileInformation
        PreviousDocumentFileInformation = Nothing
        If IsNothing(oPreviousObjectVersion) = False Then
            PreviousDocumentFileInformation = GetDocumentFileInfo(oPreviousObjectVersion, lFileId)
        End If

        Dim oDocumentFileInfo As Helper.MFDocumentFileInformation
        oDocumentFileInfo = Nothing

        'Check objVer.Version to find out version when this was made:
        If IsNothing(PreviousDocumentFileInformation) = False Then
            ' The previous version is used only if it holds the file (FileID not -1). Replacing
            ' oObjectVersion makes the thumbnail call and cache headers use that version as well.
            If PreviousDocumentFileInformation.FileID <> -1 Then
                oDocumentFileInfo = PreviousDocumentFileInformation
                oObjectVersion = oPreviousObjectVersion
            End If

        End If
        If IsNothing(oDocumentFileInfo) = True Then
            oDocumentFileInfo = CurrentDocumentFileInformation
        End If

        Dim oFileVer As New MFilesAPI.FileVer
        oFileVer.ID = oDocumentFileInfo.FileID
        oFileVer.Version = oDocumentFileInfo.FileVer

        Dim szFileTitle As String
        Dim szFilename As String
        szFileTitle = oDocumentFileInfo.FileTitle
        szFilename = szFileTitle & ".PNG"

        Dim szContentDisposition As String

        Dim bIsFile As Boolean = False
        ' A file ID in the request shortens the cache lifetime in SetBrowserCacheHeaders.
        If lFileId <> -1 Then 'If single file object's ID, not version:
            bIsFile = True
        End If
        SetBrowserCacheHeaders(oObjectVersion, bIsFile)

        Dim lLength As Long
        lLength = 0
        Dim abThumbnail() As Byte
        ReDim abThumbnail(-1) 'empty byte array to start with

        If Request.QueryString("imageifnothumbnailavailable") <> "" Then
            ' This first attempt passes False, unlike the calls marked "no error if failure"; a
            ' Nothing result leads to the redirect or the retry.
            abThumbnail = oVault.ObjectOperations.GetThumbnailAsBytes(oObjectVersion.ObjVer, oFileVer, 128, 128, False)
            If IsNothing(abThumbnail) = True Then
                ' The redirect happens only for URLs that IsLocalUrl accepts; any other value
                ' falls through to the retry.
                If IsLocalUrl(Request.QueryString("imageifnothumbnailavailable")) Then
                    Response.Redirect(Request.QueryString("imageifnothumbnailavailable"))
                Else
                    abThumbnail = oVault.ObjectOperations.GetThumbnailAsBytes(oObjectVersion.ObjVer, oFileVer, 128, 128, True) 'no error if failure
                End If
            End If

        Else
            abThumbnail = oVault.ObjectOperations.GetThumbnailAsBytes(oObjectVersion.ObjVer, oFileVer, 128, 128, True) 'no error if failure
        End If

        ' Content-Length comes from the actual byte count; an empty array gives 0.
        lLength = abThumbnail.GetLength(0)
        szFilename = EncodeDocumentFileName(szFilename)
        szContentDisposition = "filename=" & szFilename
        Response.AppendHeader("Content-Disposition", szContentDisposition)
        Response.AppendHeader("Content-Length", CStr(lLength))
        Response.ContentType = "image/png"

        Response.BinaryWrite(abThumbnail)
        Response.Flush()
        ' Ending here stops any further page output after the image bytes.
        Response.End()

    End Sub

    Private Function IsLocalUrl(ByVal szUrl As String) As Boolean
        If szUrl Is Nothing Then
            Return False
        End If
        Dim szTrimmed As String = szUrl.TrimStart()
        If szTrimmed.StartsWith("//") Or szTrimmed.StartsWith("/\") Or szTrimmed.StartsWith("\") Then
            Return False
        End If
        Dim oUri As Uri = Nothing
        If Uri.TryCreate(szTrimmed, UriKind.Absolute, oUri) Then
            If oUri.Scheme <> Uri.UriSchemeHttp And oUri.Scheme <> Uri.UriSchemeHttps Then
                Return False
            End If
            Return String.Compare(oUri.Host, Request.Url.Host, StringComparison.OrdinalIgnoreCase) = 0
        End If
        ' Relative input passes if it has no colon, or if a slash comes before the first colon:
        ' "/img/a.png" and "a/b:c" pass, "mailto:x" fails.
        Return szTrimmed.IndexOf(":") = -1 Or (szTrimmed.IndexOf("/") <> -1 And szTrimmed.IndexOf("/") < szTrimmed.IndexOf(":"))
    End Function

    ''' <summary>
    ''' Responses may be cached only privately, for 300 seconds by default or 5 seconds for
    ''' single-file objects or when a file ID was requested.
    ''' </summary>
    Private Sub SetBrowserCacheHeaders(ByVal objectversion As MFilesAPI.ObjectVersion, ByVal bIsFile As Boolean)
        Dim nSeconds As Double
        nSeconds = 300
        If objectversion.SingleFile = True Or bIsFile = True Then
            nSeconds = 5
        End If

        Response.Cache.SetCacheability(HttpCacheability.Private)
        Dim dtExpires As DateTime

        dtExpires = System.DateTime.Now.AddSeconds(nSeconds)
        Response.Cache.SetExpires(dtExpires)
        ' The expiry then holds even if a client's Cache-Control headers ask for the cached
        ' response to be invalidated.
        Response.Cache.SetValidUntilExpires(True)

    End Sub

End Class
