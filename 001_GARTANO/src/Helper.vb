' Shared helpers for the web pages of a document-vault front end built on MFilesAPI: they keep
' login and vault state in the ASP.NET session, read object, file and vault identifiers from query
' strings, and build link and redirect parameters. Login runs through InitializeMFilesAPI, which
' connects with the session's server application object, and then PerformLogin, which logs in to
' one vault and fills the session with the vault, its name, its ID, property listings and an
' object-type cache. AutomaticLogin chains both calls using registry settings. Many later helpers
' read the session key "oVault" that PerformLogin writes, so they assume a login has already
' happened. IsLoggedOn, VerifyLoggedOn and the redirecting GetVault send pages to relogin.aspx
' when that state is missing or does not match. The remaining functions format file names, sizes,
' dates and strings, serialize object versions for URLs, and look up per-vault view settings.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.IO
Imports System.Web.SessionState


Public Module Helper

#Region "enums"
''' <summary>
''' Stored in the session as "eViewMode". GetCurrentViewMode treats a stored 0 or a missing entry as
''' evmNormalView, so the enum needs no zero member.
''' </summary>
Public Enum enumViewMode As Integer
    evmNormalView = 1
    evmThumbnailsView = 2
End Enum
#End Region 'enums

    ''' <summary>
    ''' A module-level field is shared by every request in the application domain, so all callers
    ''' use this one resource manager instance.
    ''' </summary>
    Private m_oMFResourceManager As New MFilesAPI.MFResourceManager()

    ''' <summary>
    ''' With bEscape set, raw line breaks become the two-character text sequences \n and \r. For
    ''' example, "Line1" &amp; Lf &amp; "Line2" becomes "Line1\nLine2", so the result holds no
    ''' actual line break.
    ''' </summary>
    Public Function LoadResourceString(ByVal iLanguage As Integer, ByVal iStringId As Integer, Optional ByVal bEscape As Boolean = False) As String

        Dim szResourceString As String
        szResourceString = m_oMFResourceManager.LoadResourceString(iLanguage, iStringId)

        If bEscape Then
            szResourceString = szResourceString.Replace(ControlChars.Lf, "\n")
            szResourceString = szResourceString.Replace(ControlChars.Cr, "\r")
        End If

        Return szResourceString

    End Function

    Public Function GetLocaleSpecificDateFormat() As String
        Return m_oMFResourceManager.GetLocaleSpecificDateFormat
    End Function

    ''' <summary>
    ''' Changes the mode only when the session flag bAllowViewModeChange is true and the "viewmode"
    ''' query value is numeric. The number is stored as given and is not checked against
    ''' enumViewMode, so 5 would be stored as 5.
    ''' </summary>
    Public Sub ChangeViewMode(ByRef oRequest As HttpRequest, ByRef oSession As HttpSessionState)
        Dim bAllowChange As Boolean = CBool(oSession("bAllowViewModeChange"))

        If IsNumeric(oRequest.QueryString("viewmode")) And bAllowChange Then
            Dim lValue As Long = CLng(oRequest.QueryString("viewmode"))
            oSession("eViewMode") = lValue
        End If

    End Sub

    ''' <summary>
    ''' Builds a map from lower-cased icon title to a site-relative URL. Because MFDictionary.Item
    ''' assignment replaces existing keys, later scans win. Custom icons therefore override Standard
    ''' icons with the same title, and within one folder a .png beats a .gif and a .bmp beats both.
    ''' </summary>
    Public Function GetIcons(ByRef server As HttpServerUtility) As MFDictionary
        Dim arrSourceFiles() As String
        Dim dicIcons As New MFDictionary
        ' MapPath(".") resolves to the physical folder of the current request. The trailing
        ' backslash is added so the folder names below can be appended directly.
        Dim szSpecialPath As String = server.MapPath(".")

        If Right(szSpecialPath, 1) <> "\" Then
            szSpecialPath = szSpecialPath & "\"
        End If

        ' Directory.GetFiles returns an empty array when nothing matches, but it throws if the
        ' Icons\Standard or Icons\Custom folder itself is missing.
        arrSourceFiles = System.IO.Directory.GetFiles(szSpecialPath & "Icons\Standard\", "*.gif")
        StoreIconInfo(arrSourceFiles, dicIcons, "Standard")
        arrSourceFiles = System.IO.Directory.GetFiles(szSpecialPath & "Icons\Standard\", "*.png")
        StoreIconInfo(arrSourceFiles, dicIcons, "Standard")
        arrSourceFiles = System.IO.Directory.GetFiles(szSpecialPath & "Icons\Standard\", "*.bmp")
        StoreIconInfo(arrSourceFiles, dicIcons, "Standard")
        arrSourceFiles = System.IO.Directory.GetFiles(szSpecialPath & "Icons\Custom\", "*.gif")
        StoreIconInfo(arrSourceFiles, dicIcons, "Custom")
        arrSourceFiles = System.IO.Directory.GetFiles(szSpecialPath & "Icons\Custom\", "*.png")
        StoreIconInfo(arrSourceFiles, dicIcons, "Custom")
        arrSourceFiles = System.IO.Directory.GetFiles(szSpecialPath & "Icons\Custom\", "*.bmp")
        StoreIconInfo(arrSourceFiles, dicIcons, "Custom")

        Return dicIcons
    End Function

    ''' <summary>
    ''' Builds the query-string fragment for an object version without a leading "?" or "&amp;". For
    ''' example, type 0, ID 123, version 4 and file 7 give
    ''' "objtype=0&amp;docid=123&amp;docver=4&amp;fileid=7". Passing -1 as lFileID leaves out the
    ''' fileid pair.
    ''' </summary>
    Public Function GenerateObjectIdentificationParameters(ByRef oDoc As MFilesAPI.ObjectVersion, ByVal lFileID As Long) As String

        Dim szResult As String = ""
        Dim lType As Long
        Dim lObjID As Long
        Dim lObjVersion As Long

        lType = oDoc.ObjVer.Type
        lObjID = oDoc.ObjVer.ID
        lObjVersion = oDoc.ObjVer.Version

        szResult = szResult & "objtype=" & lType.ToString
        szResult = szResult & "&docid=" & lObjID.ToString
        szResult = szResult & "&docver=" & lObjVersion.ToString

        If lFileID <> -1 Then
            szResult = szResult & "&fileid=" & lFileID.ToString
        End If

        Return szResult

    End Function

    ''' <summary>
    ''' CInt of a missing session entry yields 0, so a session without "eViewMode" also falls back
    ''' to evmNormalView.
    ''' </summary>
    Public Function GetCurrentViewMode(ByRef oSession As HttpSessionState) As enumViewMode
        Dim eCurrentViewMode As enumViewMode

        eCurrentViewMode = CInt(oSession("eViewMode"))

        If IsNothing(eCurrentViewMode) Or eCurrentViewMode = CType(0, enumViewMode) Then
            eCurrentViewMode = enumViewMode.evmNormalView
        End If

        Return eCurrentViewMode
    End Function

    ''' <summary>
    ''' Plain holder for the file chosen by GetDocumentFileInfo. ID and version default to -1, which
    ''' means no file was found.
    ''' </summary>
    Class MFDocumentFileInformation
        Dim szFileTitle As String = ""
        Dim szFileExtension As String
        Dim iFileID As Integer = -1
        Dim iFileVer As Integer = -1

        ReadOnly Property FileName() As String
            Get
                ' The extension starts out as Nothing, so an unset extension gives the title
                ' followed by a bare dot, e.g. "report.".
                Return szFileTitle & "." & szFileExtension
            End Get
        End Property

        Property FileTitle() As String
            Get
                Return szFileTitle
            End Get

            Set(ByVal value As String)
                szFileTitle = value
            End Set
        End Property

        Property FileExtension() As String
            Get
                Return szFileExtension
            End Get

            Set(ByVal value As String)
                szFileExtension = value
            End Set
        End Property

        Property FileID() As Integer
            Get
                Return iFileID
            End Get

            Set(ByVal value As Integer)
                iFileID = value
            End Set
        End Property

        Property FileVer() As Integer
            Get
                Return iFileVer
            End Get

            Set(ByVal value As Integer)
                iFileVer = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' For a single-file document, the first file's ID, version and extension are used, but the
    ''' title comes from the object rather than the file, and iFileIDParam is ignored. For a
    ''' multi-file document, the file whose ID equals iFileIDParam is used. If none matches, the
    ''' result has empty title and extension with ID and version -1.
    ''' </summary>
    Public Function GetDocumentFileInfo(ByRef oOneDoc As MFilesAPI.ObjectVersion, ByVal iFileIDParam As Integer) As MFDocumentFileInformation
        Dim oOneDocumentFile As MFilesAPI.ObjectFile
        Dim oOneDocFileInfo As New MFDocumentFileInformation
        Dim szFileTitle As String = ""
        Dim szFileExtension As String = ""
        Dim iFileID As Integer = -1
        Dim iFileVersion As Integer = -1

        If oOneDoc.SingleFile Then
            ' The Files collection is indexed from 1, so Item(1) is the first file.
            szFileExtension = oOneDoc.Files.Item(1).Extension
            szFileTitle = oOneDoc.Title
            iFileID = oOneDoc.Files.Item(1).ID
            iFileVersion = oOneDoc.Files.Item(1).Version
        Else
            Dim iIndex As Integer = 1
            For Each oOneDocumentFile In oOneDoc.Files
                If oOneDocumentFile.ID = iFileIDParam Then
                    szFileExtension = oOneDocumentFile.Extension
                    szFileTitle = oOneDocumentFile.Title
                    iFileVersion = oOneDocumentFile.Version
                    iFileID = iFileIDParam
                    Exit For
                End If
            Next
        End If

        oOneDocFileInfo.FileTitle = szFileTitle
        oOneDocFileInfo.FileExtension = szFileExtension
        oOneDocFileInfo.FileID = iFileID
        oOneDocFileInfo.FileVer = iFileVersion

        Return oOneDocFileInfo
    End Function


    ''' <summary>
    ''' Decides whether the session's vault matches the one the request asks for. A numeric iVaultID
    ''' that differs from the session's "iVaultID" is mapped to a GUID through "dicVaultIDToGUID".
    ''' Otherwise a "vault" query GUID is used when there is no session vault or when it differs
    ''' from the session vault's GUID. A mismatch abandons the session and redirects to
    ''' relogin.aspx, carrying the vault, docid and fileid along. Response.Redirect ends the
    ''' response, so the final Return runs only when the vault matches.
    ''' </summary>
    Public Function GetVault(ByVal iVaultID As Integer, ByVal lDocID As Long, ByVal lFileID As Long, _
                             ByVal oRequest As HttpRequest, ByVal oResponse As HttpResponse, ByVal oSession As HttpSessionState) As MFilesAPI.Vault

        Dim vault As MFilesAPI.Vault = Helper.GetVault(oSession)

        Dim szRequestedVault As String = oRequest.QueryString.Item("vault")

        If IsNothing(szRequestedVault) Then
            szRequestedVault = ""
        End If

        Dim iCurrentVaultID As Integer = oSession("iVaultID")

        Dim szVaultListingScreen As String = Nothing

        If iVaultID >= 0 And iCurrentVaultID <> iVaultID Then
            ' The ID must be present in the map; an unmapped ID yields an empty GUID and raises
            ' UnknownVaultException.
            Dim dicVaultIDToGUID As IDictionary = oSession("dicVaultIDToGUID")
            szVaultListingScreen = CStr(dicVaultIDToGUID.Item(iVaultID))
            If String.IsNullOrEmpty(szVaultListingScreen) Then
                Throw New UnknownVaultException()
            End If
        ElseIf (Not String.IsNullOrEmpty(szRequestedVault) And IsNothing(vault)) Then
            szVaultListingScreen = szRequestedVault
        ElseIf (Not String.IsNullOrEmpty(szRequestedVault) AndAlso szRequestedVault <> vault.GetGUID) Then
            szVaultListingScreen = szRequestedVault
        Else
            ' In this branch the request asked for no different vault. A positive iVaultID still
            ' raises UnknownVaultException, as does a missing session vault. Only a zero or
            ' negative ID with a session vault falls through.
            If iVaultID > 0 Then
                Throw New UnknownVaultException()
            ElseIf IsNothing(vault) Then
                Throw New UnknownVaultException()
            End If
        End If

        ' Are we at wrong login screen ?
        If Not szVaultListingScreen Is Nothing Then

            Dim szRedirectURL As String = "relogin.aspx?vault=" & szVaultListingScreen

            If lDocID <> -1 Then
                szRedirectURL = szRedirectURL & "&docid=" & lDocID.ToString()
            End If

            If lFileID <> -1 Then
                szRedirectURL = szRedirectURL & "&fileid=" & lFileID.ToString()

            End If

            ' Abandoning the session before redirecting makes relogin.aspx start from a fresh
            ' session for the requested vault.
            oSession.Abandon()
            oResponse.Redirect(szRedirectURL)

        End If

        Return vault

    End Function

    ''' <summary>
    ''' Replaces each character in : \ / * ? " &lt; &gt; | with an underscore, then UTF-8
    ''' URL-encodes the result. For example, "a b:c.txt" becomes "a b_c.txt" and then "a%20b_c.txt".
    ''' UrlEncode writes spaces as "+" and a literal plus as "%2b", so the final Replace turns only
    ''' the spaces into %20.
    ''' </summary>
    Public Function EncodeDocumentFileName(ByVal szFileName As String) As String

        szFileName = Replace(szFileName, ":", "_")
        szFileName = Replace(szFileName, "\", "_")
        szFileName = Replace(szFileName, "/", "_")
        szFileName = Replace(szFileName, "*", "_")
        szFileName = Replace(szFileName, "?", "_")
        szFileName = Replace(szFileName, """", "_")
        szFileName = Replace(szFileName, "<", "_")
        szFileName = Replace(szFileName, ">", "_")
        szFileName = Replace(szFileName, "|", "_")

        szFileName = HttpUtility.UrlEncode(szFileName, New System.Text.UTF8Encoding).Replace("+", "%20")

        Return szFileName
    End Function

    ''' <summary>
    ''' Returns -1 when "fileid" is missing or not numeric, matching the "no file" value used by
    ''' GenerateObjectIdentificationParameters and GetDocumentFileInfo.
    ''' </summary>
    Public Function ParseFileIDFromRequest(ByRef oRequest As HttpRequest) As Integer
        Dim iFileID As Integer = -1

        If IsNumeric(oRequest.QueryString("fileid")) Then
            iFileID = CInt(oRequest.QueryString("fileid"))
        End If

        Return iFileID
    End Function

    ''' <summary>
    ''' A serialized "objver" query value takes priority and is decoded with UnserializeByteArray.
    ''' Otherwise the object version is built from "objtype" (default 0), "docid" and "docver"
    ''' (default -1).
    ''' </summary>
    Public Function ParseObjVersionFromRequest(ByRef rRequest As HttpRequest) As MFilesAPI.ObjVer
        Dim oObjVer As New MFilesAPI.ObjVerClass
        Dim iType As Integer = 0
        Dim iID As Integer = -1
        Dim iVer As Integer = -1

        If rRequest.QueryString("objver") <> "" Then

            oObjVer.Unserialize(UnserializeByteArray((rRequest.QueryString("objver"))))
            iID = oObjVer.ID
            iVer = oObjVer.Version
        Else
            If IsNumeric(rRequest.QueryString("objtype")) Then
                iType = CInt(rRequest.QueryString("objtype"))
            End If

            iID = CInt(rRequest.QueryString("docid"))
            iVer = -1
            If IsNumeric(rRequest.QueryString("docver")) Then
                iVer = CInt(rRequest.QueryString("docver"))
            End If

            oObjVer.SetIDs(iType, iID, iVer)
        End If

        Return oObjVer
    End Function

    ''' <summary>
    ''' Lookup order is an explicit "vaultid", then a "vault" GUID mapped through the session's
    ''' "dicGUIDToVaultID", then the session's current "iVaultID". A GUID that is not an exact key
    ''' in the map gives -1, which GetVault treats as no explicit vault ID.
    ''' </summary>
    Public Function ParseVaultIDFromRequest(ByRef oRequest As HttpRequest, ByRef oSession As HttpSessionState) As Integer
        Dim iVaultID As Integer = -1

        If oRequest.QueryString("vaultid") <> "" Then
            iVaultID = CInt(oRequest.QueryString("vaultid"))
        ElseIf oRequest.QueryString("vault") <> "" Then
            Dim szVaultGUID As String = oRequest.QueryString("vault")
            Dim dicGUIDToVaultID As IDictionary = oSession("dicGUIDToVaultID")
            If dicGUIDToVaultID.Contains(szVaultGUID) Then
                iVaultID = CInt(dicGUIDToVaultID.Item(szVaultGUID))
            End If
        Else
            iVaultID = CInt(oSession("iVaultID"))
        End If

        Return iVaultID
    End Function

    ''' <summary>
    ''' Cuts long strings to exactly iMaxLength characters, including a trailing "...". For example,
    ''' "Quarterly report" (16 characters) with a limit of 10 becomes "Quarter...". A limit of zero
    ''' or less leaves the string unchanged.
    ''' </summary>
    Public Function ResizeString(ByRef szOriginalString As String, ByVal iMaxLength As Integer) As String
        Dim szTransformedString As String = szOriginalString

        If iMaxLength > 0 And szOriginalString.Length > iMaxLength Then
            szTransformedString = szOriginalString.Substring(0, iMaxLength - 3) & "..."
        End If

        Return szTransformedString
    End Function

    ''' <summary>
    ''' Dictionary with string keys over DictionaryBase. The underlying Hashtable compares keys
    ''' case-sensitively, which is why StoreIconInfo lower-cases its keys. Add throws on a duplicate
    ''' key, while assigning through Item adds or replaces.
    ''' </summary>
    Class MFDictionary
        Inherits Collections.DictionaryBase

        Public Sub Add(ByVal key As String, ByVal value As Object)
            Dictionary.Add(key, value)
        End Sub

        Public Function Contains(ByVal key As String) As Boolean
            Return Dictionary.Contains(key)
        End Function

        Public Sub Remove(ByVal key As String)
            Dictionary.Remove(key)
        End Sub

        Default Public Property Item(ByVal key As String) As Object
            Get
                Return Dictionary.Item(key)
            End Get
            Set(ByVal value As Object)
                Dictionary.Item(key) = value
            End Set
        End Property

        ReadOnly Property Keys() As Collections.ICollection
            Get
                Return Dictionary.Keys
            End Get
        End Property

        ReadOnly Property Values() As Collections.ICollection
            Get
                Return Dictionary.Values
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Strips the folder part and the last extension from each full path and records the title
    ''' under the given folder name. For example, "...\Icons\Custom\Folder.PNG" adds key "folder"
    ''' with value "Icons/Custom/Folder.PNG". For an empty array UBound is -1, so the loop does not
    ''' run.
    ''' </summary>
    Public Sub StoreIconInfo(ByRef arrFileNames() As String, ByRef dicIcons As MFDictionary, ByRef szFolder As String)
        Dim i As Integer

        For i = 0 To UBound(arrFileNames)
            Dim szFileName As String = arrFileNames(i)
            Dim iIndex As Integer
            ' Taking the later of the last backslash and the last forward slash handles paths
            ' written with either separator.
            iIndex = Math.Max(InStrRev(szFileName, "\"), InStrRev(szFileName, "/"))
            If iIndex <> 0 Then
                szFileName = Mid(szFileName, iIndex + 1)
                iIndex = InStrRev(szFileName, ".")
                If iIndex <> 0 Then
                    Dim szTitle As String
                    szTitle = LCase(Left(szFileName, iIndex - 1))
                    dicIcons.Item(szTitle) = "Icons/" & szFolder & "/" & szFileName
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Writes each byte as exactly three decimal digits, zero-padded. For example, bytes {5, 42,
    ''' 200} give "005042200", a digits-only string that fits in a query string.
    ''' UnserializeByteArray reverses it.
    ''' </summary>
    Public Function SerializeByteArray(ByRef arrBytes() As Byte) As String
        Dim szResult As String = ""
        Dim iLoop As Integer

        For iLoop = 0 To UBound(arrBytes)
            Dim szPart As String
            szPart = CStr(CLng(arrBytes(iLoop)))
            If Len(szPart) = 1 Then
                szPart = "00" & szPart
            ElseIf Len(szPart) = 2 Then
                szPart = "0" & szPart
            End If

            szResult = szResult & szPart
        Next

        Return szResult
    End Function

    ''' <summary>
    ''' Reads the string in three-character groups, drops up to two leading zeros, and converts each
    ''' group to a byte. For example, "005042200" gives groups "005" → "5", "042" → "42" and "200",
    ''' which yields {5, 42, 200}. The group "000" reduces to "0", which becomes 0.
    ''' </summary>
    Public Function UnserializeByteArray(ByRef szSerialized As String) As Byte()
        Dim Iloop As Integer
        Dim iItems As Integer = Len(szSerialized) / 3
        Dim arrResult(iItems - 1) As Byte

        For Iloop = 0 To iItems - 1
            Dim iPos As Integer
            iPos = Iloop * 3 + 1
            Dim szPart As String
            szPart = Mid(szSerialized, iPos, 3)
            If Left(szPart, 1) = "0" Then szPart = Mid(szPart, 2, 2)
            If Left(szPart, 1) = "0" Then szPart = Mid(szPart, 2, 1)

            arrResult(Iloop) = CInt(szPart)
        Next


        Return arrResult

    End Function

    ''' <summary>
    ''' Sends a user who is not logged on to relogin.aspx and keeps the current query. Values are
    ''' URL-encoded again and names are copied as they are. When bShowLoginRequiredDialog is False,
    ''' "notify=false" is appended. For example, ?docid=5 becomes
    ''' relogin.aspx?docid=5&amp;notify=false.
    ''' </summary>
    Public Sub VerifyLoggedOn(ByRef oResponse As HttpResponse, ByRef oSession As HttpSessionState, ByRef oRequest As HttpRequest, ByVal bShowLoginRequiredDialog As Boolean)
        If Not IsLoggedOn(oSession) Then
            Dim szRedirectTo As String

            szRedirectTo = "relogin.aspx"

            Dim szOriginalParameters As String = ""
            For Each szParameter As String In oRequest.QueryString
                If szOriginalParameters <> "" Then szOriginalParameters = szOriginalParameters & "&"
                szOriginalParameters = szOriginalParameters & szParameter & "="
                szOriginalParameters = szOriginalParameters & HttpUtility.UrlEncode(oRequest.QueryString.Item(szParameter))
            Next

            If Not bShowLoginRequiredDialog Then
                If szOriginalParameters <> "" Then szOriginalParameters = szOriginalParameters & "&"
                szOriginalParameters = szOriginalParameters & "notify=false"
            End If

            If szOriginalParameters <> "" Then szRedirectTo = szRedirectTo & "?" & szOriginalParameters

            ' Response.Redirect ends the current response, so the calling page does not continue
            ' after this point.
            oResponse.Redirect(szRedirectTo)
        End If
    End Sub

    Public Sub VerifyLoggedOn(ByRef oResponse As HttpResponse, ByRef oSession As HttpSessionState)
        If Not IsLoggedOn(oSession) Then
            oResponse.Redirect("relogin.aspx")
        End If
    End Sub

    ''' <summary>
    ''' True only when the session holds a vault object and that vault reports LoggedIn.
    ''' </summary>
    Public Function IsLoggedOn(ByRef oSession As HttpSessionState) As Boolean
        Dim bLoggedOn As Boolean = True

        If Not IsNothing(oSession("oVault")) Then
            Dim oVault As MFilesAPI.Vault = GetVault(oSession)

            If Not oVault.LoggedIn Then
                bLoggedOn = False
            End If
        Else
            bLoggedOn = False
        End If

        Return bLoggedOn
    End Function

    ''' <summary>
    ''' This value names the registry subkey read by AutomaticLogin, so changing its format detaches
    ''' existing site settings. For example, INSTANCE_ID "1" with PATH_INFO "/gartano/default.aspx"
    ''' gives "1:gartano". A page at the root gives just "1".
    ''' </summary>
    Public Function GetSiteIdentification(ByRef oRequest As HttpRequest) As String
        Dim szSiteIdentification As String

        Dim szApp As String = oRequest.ServerVariables("INSTANCE_ID")
        Dim szURL As String = oRequest.ServerVariables("PATH_INFO")

        If Left(szURL, 1) = "/" Then szURL = Mid(szURL, 2)

        Dim iIndex As Integer
        iIndex = InStrRev(szURL, "/")
        If iIndex Then
            szApp = szApp & ":" & Left(szURL, iIndex - 1)
        End If

        szSiteIdentification = szApp

        Return szSiteIdentification
    End Function

    ''' <summary>
    ''' Requires the session's "oApplication" server application object to be set beforehand.
    ''' Protocol, server and endpoint come from application state, and the host name plus "-WWW" is
    ''' passed as the connect argument after them. The user name and auth type are stored in the
    ''' session whatever Connect returns, and the result is handed back for the caller to check.
    ''' </summary>
    Public Function InitializeMFilesAPI(ByRef oApplication As HttpApplicationState, ByRef oSession As HttpSessionState, ByRef mfauthtype As MFilesAPI.MFAuthType, ByRef szUserName As String, ByRef szPassword As String, ByRef szDomain As String) As MFilesAPI.MFServerConnection

        Dim iLoginResult As MFilesAPI.MFServerConnection

        Dim szPostfix As String
        szPostfix = System.Net.Dns.GetHostName()
        szPostfix = szPostfix & "-WWW"

        Dim oApp As MFilesAPI.MFilesServerApplication
        oApp = oSession("oApplication")

        iLoginResult = oApp.Connect(mfauthtype, szUserName, szPassword, szDomain, oApplication("ProtocolSequence"), oApplication("Server"), oApplication("Endpoint"), szPostfix, True)

        oSession("szUserName") = szUserName
        oSession("enumAuthType") = mfauthtype

        Return iLoginResult
    End Function

    ''' <summary>
    ''' Returns True when the session has no vault, so callers treat a missing login as read-only.
    ''' </summary>
    Public Function IsReadOnlyUser(ByVal oSession As HttpSessionState) As Boolean
        Dim vault As MFilesAPI.Vault = GetVault(oSession)
        Dim bIsReadOnlyUser As Boolean = True

        If Not IsNothing(vault) Then
            bIsReadOnlyUser = vault.ReadOnlyAccess
        End If

        Return bIsReadOnlyUser
    End Function


    ' Returns True, if automatic login carried out
    Public Function AutomaticLogin(ByRef oApplication As HttpApplicationState, ByRef oSession As HttpSessionState, ByRef oRequest As HttpRequest) As Boolean
        Dim bResult As Boolean = False
        Dim oRegKey As Microsoft.Win32.RegistryKey
        ' The registry subkey combines the application's "Version" value with
        ' GetSiteIdentification, so each site under IIS can carry its own automatic-login
        ' settings.
        Dim szSiteKey As String = "SOFTWARE\Motive\M-Files\" & oApplication.Item("Version") & "\Server\GARTANO\Sites\" & GetSiteIdentification(oRequest)

        oRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(szSiteKey, False)

        If Not IsNothing(oRegKey) Then
            Dim szUserName, szPassword, szDomain, szVault As String
            Dim mfauthtype As MFilesAPI.MFAuthType = MFilesAPI.MFAuthType.MFAuthTypeSpecificMFilesUser
            Dim iLoginResult As MFilesAPI.MFServerConnection
            Dim oVaults As MFilesAPI.VaultsOnServer

            ' A "WindowsUser" value of 1 switches from a vault-specific user to a specific Windows
            ' user; a missing value defaults to 0.
            If oRegKey.GetValue("WindowsUser", 0) = 1 Then
                mfauthtype = MFilesAPI.MFAuthType.MFAuthTypeSpecificWindowsUser
            End If

            szUserName = oRegKey.GetValue("UserName", "")
            szPassword = oRegKey.GetValue("Password", "")
            szDomain = oRegKey.GetValue("Domain", "")
            szVault = oRegKey.GetValue("Vault", "")
            oRegKey.Close()

            ' Automatic login runs only when both a user name and a vault GUID are configured;
            ' otherwise the function returns False and the caller must log in another way.
            If szUserName <> "" And szVault <> "" Then
                iLoginResult = Helper.InitializeMFilesAPI(oApplication, oSession, mfauthtype, szUserName, szPassword, szDomain)

                oVaults = Helper.GetMFilesServerApplication(oSession).GetVaults

                ' A successful connection that still lists no vaults is reported as
                ' AuthenticationFailedException.
                If iLoginResult = MFilesAPI.MFServerConnection.MFServerConnectionAuthenticated And oVaults.Count = 0 Then
                    Throw (New AuthenticationFailedException)
                End If

                Dim szVaultName As String = "unknown"

                Dim oVault As MFilesAPI.VaultOnServer
                ' The GUIDs are compared case-insensitively, without stripping braces. If nothing
                ' matches, the name stays "unknown", and PerformLogin still decides whether the
                ' vault exists.
                For Each oVault In oVaults
                    If oVault.GUID.ToLowerInvariant = szVault.ToLowerInvariant Then
                        szVaultName = oVault.Name
                        Exit For
                    End If
                Next

                Helper.PerformLogin(szVault, szVaultName, oSession)

                bResult = True

            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Combines two conditions: the value-list item name matches szFilterString as a wildcard
    ''' pattern, and the item is not deleted.
    ''' </summary>
    Public Function GetSearchConditionsForValueListWithHelpOfFilterString(ByVal szFilterString As String) As MFilesAPI.SearchConditions

        Dim oSearchConditions As MFilesAPI.SearchConditions
        Dim oSearchExpression As MFilesAPI.Expression
        Dim oSearchCondition As MFilesAPI.SearchCondition
        Dim ectType As MFilesAPI.MFConditionType
        Dim oTV As MFilesAPI.TypedValue

        oSearchConditions = New MFilesAPI.SearchConditions

        ' M-Files Name Condition
        oSearchExpression = New MFilesAPI.Expression
        oSearchExpression.DataPropertyValuePropertyDef = MFilesAPI.MFValueListItemPropertyDef.MFValueListItemPropertyDefName
        ectType = MFilesAPI.MFConditionType.MFConditionTypeMatchesWildcardPattern
        oTV = New MFilesAPI.TypedValue
        oTV.SetValue(MFilesAPI.MFDataType.MFDatatypeText, szFilterString)
        oSearchCondition = New MFilesAPI.SearchCondition
        oSearchCondition.Expression = oSearchExpression
        oSearchCondition.ConditionType = ectType
        oSearchCondition.TypedValue = oTV
        oSearchConditions.Add(0, oSearchCondition)


        ' Deleted condition:
        oSearchExpression = New MFilesAPI.Expression
        oSearchExpression.DataPropertyValuePropertyDef = MFilesAPI.MFValueListItemPropertyDef.MFValueListItemPropertyDefDeleted
        ectType = MFilesAPI.MFConditionType.MFConditionTypeEqual
        oTV = New MFilesAPI.TypedValue
        oTV.SetValue(MFilesAPI.MFDataType.MFDatatypeBoolean, False)

        oSearchCondition = New MFilesAPI.SearchCondition
        oSearchCondition.Expression = oSearchExpression
        oSearchCondition.ConditionType = ectType
        oSearchCondition.TypedValue = oTV
        oSearchConditions.Add(0, oSearchCondition)

        Return oSearchConditions
    End Function

    ''' <summary>
    ''' Matches the vault by GUID while ignoring braces and letter case, logs in, and rejects a
    ''' missing vault (UnknownVaultException) or an express product mode (ExpressEditionException).
    ''' </summary>
    Public Sub PerformLogin(ByVal szVaultGUID As String, ByVal szVaultName As String, ByRef Session As HttpSessionState)

        Dim vaults As MFilesAPI.VaultsOnServer
        vaults = GetMFilesServerApplication(Session).GetVaults

        Dim oVault As MFilesAPI.Vault
        oVault = Nothing

        For Each vaultOnServer As MFilesAPI.VaultOnServer In vaults
            Dim szLocalGUID As String = vaultOnServer.GUID
            szLocalGUID = szLocalGUID.Replace("{", "").Replace("}", "")
            szVaultGUID = szVaultGUID.Replace("{", "").Replace("}", "")
            If szLocalGUID.ToLowerInvariant = szVaultGUID.ToLowerInvariant Then
                oVault = vaultOnServer.LogIn()
            End If
        Next

        If IsNothing(oVault) Then
            Throw New UnknownVaultException()
        End If

        If oVault.SessionInfo.ProductMode = MFilesAPI.MFProductMode.MFProductModeExpress Then

            Throw (New ExpressEditionException)

        End If

        ' "oVault" must be stored first, because GetVaultSettings, PropertyListing, GetVault and
        ' the object-type cache below all read it from the session.
        Session("oVault") = oVault
        GetVaultSettings(Session).CropNonExistantVisibleColumnsFromViewSettings(oVault)
        Session("szVaultName") = szVaultName

        Session("oPropertyListings") = New PropertyListing(GetVault(Session))

        ' The key here is the GUID with braces removed inside the loop. If the GUID is not in the
        ' map, "iVaultID" becomes 0.
        Dim dicGUIDToVaultID As IDictionary = Session("dicGUIDToVaultID")
        Dim szID As String = dicGUIDToVaultID.Item(szVaultGUID)
        If szID Is Nothing Then
            Session("iVaultID") = 0
        Else
            Session("iVaultID") = CInt(szID)
        End If

        Dim oObjTypeCache As New CMFObjectTypeCache(GetVault(Session))

        Session("oObjTypeCache") = oObjTypeCache

    End Sub

    ''' <summary>
    ''' Throws SystemException for Nothing or an empty string. Otherwise it adds a trailing "/" only
    ''' when one is missing, so "a" and "a/" both give "a/".
    ''' </summary>
    Public Function PathAppendSlash(ByVal szSource As String) As String
        If IsNothing(szSource) Then
            Throw New SystemException
        End If

        If szSource = "" Then
            Throw New SystemException
        End If

        If Not szSource.EndsWith("/") Then
            szSource = szSource & "/"
        End If

        Return szSource
    End Function

    ' E.g. 3-1-2003 (DD-MM-YYYY and can depend on the Windows Regional and Language Options)
    ' returns True if validation succeeds
    Public Function ValidateDateString(ByVal szDate As String) As Boolean
        Dim bResult As Boolean = True
        Dim dtmDate As Date

        ' With On Error Resume Next, a CDate failure sets Err.Number instead of throwing, which is
        ' what marks an unparseable string as invalid.
        On Error Resume Next

        dtmDate = CDate(szDate)

        If (Err.Number <> 0) Then
            bResult = False
        End If

        On Error GoTo 0

        If bResult Then
            ' Dates that parse but fall before the year 1602 are also rejected.
            If dtmDate.Year < 1602 Then
                bResult = False
            End If

        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Both getters return Nothing when the session key is absent; they do not check the login
    ''' state.
    ''' </summary>
    Public Function GetMFilesServerApplication(ByVal Session As HttpSessionState) As MFilesAPI.MFilesServerApplication
        Return CType(Session("oApplication"), MFilesAPI.MFilesServerApplication)
    End Function

    Public Function GetVault(ByVal oSession As HttpSessionState) As MFilesAPI.Vault
        Return CType(oSession("oVault"), MFilesAPI.Vault)
    End Function

    ''' <summary>
    ''' Divides by 1024 into a Long, which rounds half to even. For example, 1536 bytes gives 2 and
    ''' 2560 bytes also gives 2. The digits are then grouped in threes with spaces from the right,
    ''' so 1536000 bytes gives "1 500 KB".
    ''' </summary>
    Public Function GetFormattedFileSize(ByVal lSize As Long) As String

        Dim lResult As Long = 0
        Dim szResult As String = ""

        lResult = lSize / 1024

        szResult = CStr(lResult)

        Dim iLoop As Integer = 0

        Dim szNewResult As String

        szNewResult = ""

        ' The loop walks backwards and inserts a space after each third digit counted from the
        ' right, but never before the first digit.
        For iLoop = Len(szResult) - 1 To 0 Step -1
            szNewResult = szResult.Chars(iLoop) & szNewResult
            If (Len(szResult) - iLoop) Mod 3 = 0 And iLoop <> 0 Then
                szNewResult = " " & szNewResult
            End If
        Next

        szNewResult = szNewResult & " KB"

        Return szNewResult
    End Function

    ''' <summary>
    ''' Splits at the last dot. For example, "report.v2.pdf" gives the title "report.v2" here and
    ''' "pdf" from ExtractExtensionFromFileName. A name with no dot gives the whole name as title
    ''' and an empty extension.
    ''' </summary>
    Public Function ExtractTitleFromFileName(ByVal szFileName As String) As String
        Dim iPos As Integer

        iPos = szFileName.LastIndexOf(".")

        Dim szResult As String = szFileName

        If iPos <> -1 Then
            szResult = szFileName.Substring(0, iPos)
        End If

        Return szResult
    End Function

    Public Function ExtractExtensionFromFileName(ByVal szFileName As String) As String
        Dim iPos As Integer

        iPos = szFileName.LastIndexOf(".")

        Dim szResult As String = ""

        If iPos <> -1 Then
            szResult = szFileName.Substring(iPos + 1)
        End If

        Return szResult
    End Function

    ''' <summary>
    ''' The general "bShowChangePassword" flag is further limited by
    ''' "bAllowInternalUsersChangePassword" for internal users and
    ''' "bAllowExternalUsersChangePassword" for all others. A logged-in vault must be in the
    ''' session, because SessionInfo is read from it.
    ''' </summary>
    Public Function IsChangingPasswordAllowed(ByRef oSession As HttpSessionState) As Boolean
        Dim bChangingPasswordIsAllowedInGeneral As Boolean = CBool(oSession("bShowChangePassword"))
        Dim bLoggedUserIsInternalUser As Boolean = GetVault(oSession).SessionInfo.InternalUser

        If bChangingPasswordIsAllowedInGeneral And bLoggedUserIsInternalUser And Not oSession("bAllowInternalUsersChangePassword") Then
            bChangingPasswordIsAllowedInGeneral = False
        ElseIf bChangingPasswordIsAllowedInGeneral And Not bLoggedUserIsInternalUser And Not oSession("bAllowExternalUsersChangePassword") Then
            bChangingPasswordIsAllowedInGeneral = False
        End If

        Return bChangingPasswordIsAllowedInGeneral
    End Function

    ''' <summary>
    ''' Returns True only for property definition IDs 38 through 45, each of which is listed.
    ''' </summary>
    Public Function IsWorkflowRelatedProperty(ByVal iPropertyDefID As Integer) As Boolean
        Dim bResult As Boolean = False

        If iPropertyDefID = 43 Or _
            iPropertyDefID = 44 Or _
            iPropertyDefID = 41 Or _
            iPropertyDefID = 39 Or _
            iPropertyDefID = 40 Or _
            iPropertyDefID = 42 Or _
            iPropertyDefID = 45 Or _
            iPropertyDefID = 38 Then
            bResult = True
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Returns the last entry of the session's "arrListingConditions". A missing or empty array
    ''' yields a CMFListingConditionEmpty, so callers never receive Nothing.
    ''' </summary>
    Public Function GetCurrentListingCondition(ByVal oSession As System.Web.SessionState.HttpSessionState) As CMFListingCondition
        Dim myListingCondition As CMFListingCondition = Nothing

        If IsArray(oSession("arrListingConditions")) Then
            Dim arr As Array = oSession("arrListingConditions")
            If arr.GetLength(0) <> 0 Then
                myListingCondition = oSession("arrListingConditions")(UBound(oSession("arrListingConditions")))
            End If
        End If

        If IsNothing(myListingCondition) Then
            myListingCondition = New CMFListingConditionEmpty()
        End If

        Return myListingCondition
    End Function

    ''' <summary>
    ''' This getter and the two after it read one field of the ViewSettings for view iView, taken
    ''' from the vault settings chosen by GetVaultSettings.
    ''' </summary>
    Public Function GetVisibleColumns(ByVal oSession As System.Web.SessionState.HttpSessionState, ByVal iView As Integer) As Long()
        Dim oVaultSettings As VaultSettings = Helper.GetVaultSettings(oSession)

        Dim oViewSettings As ViewSettings = oVaultSettings.GetViewSettings(iView)

        Return oViewSettings.AdditionalVisibleColumns.ToArray()
    End Function

    Public Function GetShowState(ByVal oSession As System.Web.SessionState.HttpSessionState, ByVal iView As Integer) As Boolean
        Dim oVaultSettings As VaultSettings = Helper.GetVaultSettings(oSession)

        Dim oViewSettings As ViewSettings = oVaultSettings.GetViewSettings(iView)

        Return oViewSettings.ShowObjectState
    End Function

    Public Function GetShowSize(ByVal oSession As System.Web.SessionState.HttpSessionState, ByVal iView As Integer) As Boolean
        Dim oVaultSettings As VaultSettings = Helper.GetVaultSettings(oSession)

        Dim oViewSettings As ViewSettings = oVaultSettings.GetViewSettings(iView)

        Return oViewSettings.ShowObjectSize
    End Function

    ''' <summary>
    ''' Maps a pseudo-view name to its numeric pseudo-view ID; any other name gives
    ''' PSEUDO_VIEW_NULL.
    ''' </summary>
    Public Function GetViewID(ByVal szName As String) As Integer
        Select Case szName
            Case VIEW_COLLECTION_MEMBERS
                Return PSEUDO_VIEW_COLLECTION_MEMBERS

            Case VIEW_MFD_DOCUMENT_FILES
                Return PSEUDO_VIEW_MFD_DOCUMENT_FILES

            Case VIEW_PROPERTY_FOLDER
                Return PSEUDO_VIEW_PROPERTY_FOLDER

            Case VIEW_QUICK_SEARCH
                Return PSEUDO_VIEW_QUICK_SEARCH

            Case VIEW_RELATIONSHIPS
                Return PSEUDO_VIEW_RELATIONSHIPS

            Case VIEW_SEARCH_STRING
                Return PSEUDO_VIEW_SEARCH_STRING

            Case VIEW_SHOW_HISTORY
                Return PSEUDO_VIEW_SHOW_HISTORY

            Case VIEW_SUBOBJECTS
                Return PSEUDO_VIEW_SUBOBJECTS

            Case VIEW_TRADITIONAL_FOLDER
                Return PSEUDO_VIEW_TRADITIONAL_FOLDER
        End Select

        Return PSEUDO_VIEW_NULL
    End Function

#Region "VAULT_SETTINGS"


    ''' <summary>
    ''' Settings are keyed by the vault GUID with braces removed and lower-cased. An unknown vault,
    ''' or no vault at all, falls back to the DEFAULT_VAULT_SETTINGS entry, so the session's
    ''' "oVaultSettings" map must contain that entry.
    ''' </summary>
    Public Function GetVaultSettings(ByVal oSession As System.Web.SessionState.HttpSessionState) As VaultSettings
        Dim oVault As MFilesAPI.Vault = Helper.GetVault(oSession)
        Dim oVaultSettings As VaultSettings = Nothing

        Dim dicVaultsSettings As System.Collections.Generic.IDictionary(Of String, VaultSettings) = CType(oSession("oVaultSettings"), Generic.IDictionary(Of String, VaultSettings))

        If Not IsNothing(oVault) Then
            Dim szVaultGuid As String = oVault.GetGUID.Replace("{", "").Replace("}", "")
            szVaultGuid = szVaultGuid.ToLowerInvariant()

            If dicVaultsSettings.ContainsKey(szVaultGuid) Then
                oVaultSettings = dicVaultsSettings.Item(szVaultGuid)
            Else
                'fallback
                oVaultSettings = dicVaultsSettings.Item(VaultSettings.DEFAULT_VAULT_SETTINGS)
            End If
        Else
            'fallback
            oVaultSettings = dicVaultsSettings.Item(VaultSettings.DEFAULT_VAULT_SETTINGS)
        End If

        Return oVaultSettings
    End Function

    ''' <summary>
    ''' Checks every ID in the collection, without stopping early, and returns True if any equals
    ''' iID.
    ''' </summary>
    Public Function DoesIDExist(ByVal iID As Integer, ByVal idCollection As MFilesAPI.IDs) As Boolean
        Dim bResult As Boolean = False
        Dim oTmpID As Integer

        For Each oTmpID In idCollection
            If oTmpID = iID Then
                bResult = True
            End If
        Next

        Return bResult
    End Function

#End Region 'VAULT_SETTINGS

End Module
