Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Web
Imports System.Web.SessionState
Imports Microsoft.Win32


''' <summary>
''' Application and session setup for the web access site. Connection settings are set per
''' application, layout and vault settings per session, and the vault is logged out when the session
''' ends.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region

    ''' <summary>
    ''' Connection settings are resolved in three steps, each overriding the last: TCP defaults,
    ''' then a local RPC endpoint from configuration, then the GARTANO registry key.
    ''' </summary>
    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)

        ' Fires when the application is started
        '// Initialize the application variable


        Dim szRegistryPath As String
        Dim vntValue As String

        ' Set up defaults
        Application.Item("Version") = System.Web.Configuration.WebConfigurationManager.AppSettings("MFVersion")
        Application.Item("Server") = "localhost"
        Application.Item("ProtocolSequence") = "ncacn_ip_tcp"
        Application.Item("Endpoint") = "2266"

        ' See if a local name pipe is allowed
        Dim sLpcEndpoint As String = System.Web.Configuration.WebConfigurationManager.AppSettings("MFServerLPCEndpoint")
        ' Concatenating with "" turns a missing setting into "", so an absent and an empty setting
        ' both keep the TCP defaults.
        If String.Concat(sLpcEndpoint, "") <> "" Then

            ' Local RPC uses an empty server name together with the configured endpoint.
            Application.Item("Server") = ""
            Application.Item("ProtocolSequence") = "ncalrpc"
            Application.Item("Endpoint") = sLpcEndpoint

        End If
        szRegistryPath = CStr("SOFTWARE\Motive\M-Files\" & Application("Version") & "\Server\GARTANO")

        Dim oRegistryKey As RegistryKey
        ' The key is opened read-only. When it is missing, the values chosen above stand.
        oRegistryKey = Registry.LocalMachine.OpenSubKey(szRegistryPath, False)
        If Not IsNothing(oRegistryKey) Then
            ' The current value is passed as the default, so a value absent from the key keeps the
            ' earlier choice.
            vntValue = CStr(oRegistryKey.GetValue("Server", Application.Item("Server")))
            Application.Set("Server", vntValue)

            vntValue = CStr(oRegistryKey.GetValue("ProtocolSequence", Application.Item("ProtocolSequence")))
            Application.Set("ProtocolSequence", vntValue)

            vntValue = CStr(oRegistryKey.GetValue("Endpoint", Application.Item("Endpoint")))
            Application.Set("Endpoint", vntValue)
        End If

        CMFUploadedFiles.Initialize(Application)

    End Sub

    ''' <summary>
    ''' Each session gets its own server application object. Settings are read from the per-site key
    ''' under the same version path, with hard-coded defaults as the fallback.
    ''' </summary>
    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)

        Dim szRegistryPath As String
        Dim oRegistryKey As RegistryKey
        Dim iVaultID As Integer
        Dim lTimeoutInSeconds As Long

        ' Fires when the session is started
        '// Initialize global variables
        Dim oApplication As New MFilesAPI.MFilesServerApplication
        Session.Item("oApplication") = oApplication

        ' oVault is Nothing here, and Session_End checks for that before logging out.
        Session.Item("oVault") = Nothing
        Session.Item("szVaultName") = ""
        Session.Item("szSearchString") = ""
        Session.Item("arrListingConditions") = Nothing
        Session.Item("lListingID") = 0
        Session.Item("dicIcons") = Helper.GetIcons(Server)
        Session.Item("szShortErrDesc") = ""
        Session.Item("szLongErrDesc") = ""
        Session.Item("oDocProps") = Nothing
        Session.Item("iFormCtrlCount") = 0
        Session.Item("enumAuthType") = Nothing
        Session.Item("szUserName") = Nothing
        ' //Used for checkin with metadata.
        Session.Item("dicDocProps") = New Helper.MFDictionary
        Session.Item("iDocPropsNum") = 0

        ' Now load defaults from the registry
        szRegistryPath = CStr("SOFTWARE\Motive\M-Files\" & Application("Version") & "\Server\GARTANO\Sites\" & Helper.GetSiteIdentification(Request))

        oRegistryKey = Registry.LocalMachine.OpenSubKey(szRegistryPath, False) ' open read only

        ' Hard coded defauls
        Session.Item("iExplorePaneWidthInPixels") = 260
        Session.Item("iTaskPaneWidthInPixels") = 140
        Session.Item("iSearchPaneHeightInPixels") = 60
        Session.Item("iListingPaneHeightInPercentages") = 70
        Session.Item("bShowRefreshButton") = True
        Session.Item("bAllowViewModeChange") = True
        Session.Item("iThumbnailViewColumns") = 4
        Session.Item("szTitle") = Helper.LoadResourceString(0, 30000, False) & " " & Application.Item("Version")
        Session.Item("szCustomLoginText") = ""
        Session.Item("bForceMFilesUserLogin") = False
        Session.Item("bShowChangePassword") = True
        Session.Item("bAllowExternalUsersChangePassword") = True
        Session.Item("bAllowInternalUsersChangePassword") = True
        Session.Item("iObjectListingNameLength") = 80
        Session.Item("bConfirmBeforeOpenFileIfCheckedOutToOtherUser") = False

        ' Defautl mime types to filename extension mapping
        Dim mapMimeTypes As New SortedList
        mapMimeTypes.Add("htm", "text/html")
        mapMimeTypes.Add("html", "text/html")

        mapMimeTypes.Add("pdf", "application/pdf")
        Session.Item("mapMimeTypes") = mapMimeTypes

        ' The collection always holds the default settings under their own GUID, even when the
        ' site key is missing.
        Dim oDefaultVaultSettings As New VaultSettings
        Dim oVaultSettingsCollection As New Dictionary(Of String, VaultSettings)

        oVaultSettingsCollection.Add(oDefaultVaultSettings.GUID, oDefaultVaultSettings)

        Session.Item("oVaultSettings") = oVaultSettingsCollection

        If Not IsNothing(oRegistryKey) Then
            ' No registry key means hard coded defaults

            Session.Item("iExplorePaneWidthInPixels") = oRegistryKey.GetValue("ExplorePaneWidthInPixels", 260)
            Session.Item("iTaskPaneWidthInPixels") = oRegistryKey.GetValue("TaskPaneWidthInPixels", 140)
            Session.Item("iSearchPaneHeightInPixels") = oRegistryKey.GetValue("SearchPaneHeightInPixels", 60)
            Session.Item("iListingPaneHeightInPercentages") = oRegistryKey.GetValue("ListingPaneHeightInPercentages", 70)
            Session.Item("iThumbnailViewColumns") = oRegistryKey.GetValue("ThumbnailViewColumns", 4)

            ' Appending "" turns a missing value into "". Only an exact "0" turns these options
            ' off; anything else leaves them on.
            If (oRegistryKey.GetValue("ShowRefreshButton") & "") = "0" Then
                Session.Item("bShowRefreshButton") = False
            End If

            If (oRegistryKey.GetValue("AllowViewModeChange") & "") = "0" Then
                Session.Item("bAllowViewModeChange") = False
            End If

            If (oRegistryKey.GetValue("ShowChangePassword") & "") = "0" Then
                Session.Item("bShowChangePassword") = False
            End If

            If (oRegistryKey.GetValue("AllowExternalUsersChangePassword") & "") = "0" Then
                Session.Item("bAllowExternalUsersChangePassword") = False
            End If

            If (oRegistryKey.GetValue("AllowInternalUsersChangePassword") & "") = "0" Then
                Session.Item("bAllowInternalUsersChangePassword") = False
            End If

            ' Off by default; only an exact "1" turns it on.
            If (oRegistryKey.GetValue("ConfirmBeforeOpenFileIfCheckedOutToOtherUser") & "") = "1" Then
                Session.Item("bConfirmBeforeOpenFileIfCheckedOutToOtherUser") = True
            End If

            If (oRegistryKey.GetValue("PageTitle") & "") <> "" Then
                Session.Item("szTitle") = CStr(oRegistryKey.GetValue("PageTitle"))
            End If

            If (oRegistryKey.GetValue("LoginText") & "") <> "" Then
                Session.Item("szCustomLoginText") = CStr(oRegistryKey.GetValue("LoginText"))
            End If

            If (oRegistryKey.GetValue("ForceMFilesUserLogin") & "") = "1" Then
                Session.Item("bForceMFilesUserLogin") = True
            End If

            Session.Item("iObjectListingNameLength") = oRegistryKey.GetValue("ObjectListingNameLength", 80)

            Dim oVaultConfigKey As RegistryKey
            Dim oVaultSpecificKey As RegistryKey

            oVaultConfigKey = oRegistryKey.OpenSubKey("Vaults")

            Dim oVaultSettings As VaultSettings
            oVaultSettingsCollection = New Dictionary(Of String, VaultSettings)

            ' Site-level defaults are loaded first. Each vault subkey then starts from a clone of
            ' them and overrides only what it sets.
            oDefaultVaultSettings = New VaultSettings
            oDefaultVaultSettings.LoadDefaultSettingsFromRegistry(oRegistryKey)

            If Not IsNothing(oVaultConfigKey) Then

                Dim aszVaults() As String = oVaultConfigKey.GetSubKeyNames

                For Each szGuid As String In aszVaults
                    oVaultSettings = oDefaultVaultSettings.Clone(szGuid)
                    oVaultSpecificKey = oVaultConfigKey.OpenSubKey(szGuid)
                    oVaultSettings.LoadFromRegistry(oVaultSpecificKey)
                    oVaultSpecificKey.Close()
                    ' Dictionary.Add throws on a repeated key. No vault subkey may therefore carry
                    ' the GUID the defaults are added under after the loop.
                    oVaultSettingsCollection.Add(oVaultSettings.GUID, oVaultSettings)
                Next
                oVaultConfigKey.Close()
            End If
            ' Make sure the defaults are in the collection
            oVaultSettingsCollection.Add(oDefaultVaultSettings.GUID, oDefaultVaultSettings)

            Session.Item("oVaultSettings") = oVaultSettingsCollection


            Dim oMimeTypesKey As RegistryKey
            oMimeTypesKey = oRegistryKey.OpenSubKey("MimeTypes")
            If Not IsNothing(oMimeTypesKey) Then
                Dim aszValueNames() As String
                ' A MimeTypes key replaces the built-in mapping entirely rather than extending it.
                mapMimeTypes.Clear()
                aszValueNames = oMimeTypesKey.GetValueNames
                For Each szValueName As String In aszValueNames
                    mapMimeTypes.Add(szValueName, oMimeTypesKey.GetValue(szValueName))
                Next

                Session.Item("mapMimeTypes") = mapMimeTypes
                oMimeTypesKey.Close()
            End If
        End If

        ' Extensions are joined with no separator, each prefixed by a dot. Example: htm, html and
        ' pdf give ".htm.html.pdf".
        Dim szBrowserExtensions As String = ""
        For Each szExtension As String In mapMimeTypes.Keys
            szBrowserExtensions &= "." & szExtension
        Next

        Session.Item("szBrowserExtensions") = szBrowserExtensions

        ' Create a vaultid to guid mapping
        Dim szKey As String
        Dim szVaultid As String
        Dim oVaultIDToGUIDMap As IDictionary
        Dim oGUIDToVaultIDMap As IDictionary

        ' Vault IDs are read as vaultid0, vaultid1 and so on, stopping at the first missing or
        ' empty value. Example: with vaultid0 and vaultid1 set and vaultid2 absent, two vaults are
        ' mapped and vaultid3 is never read.
        szKey = "vaultid0"
        iVaultID = 0
        szVaultid = ""
        If Not IsNothing(oRegistryKey) Then
            szVaultid = CStr(oRegistryKey.GetValue(szKey, ""))
        End If

        oVaultIDToGUIDMap = New Hashtable
        oGUIDToVaultIDMap = New Hashtable

        ' The loop is entered only when vaultid0 was read, so oRegistryKey is not Nothing inside
        ' it. Hashtable.Add throws if a GUID repeats.
        While szVaultid.Length <> 0
            oVaultIDToGUIDMap.Add(iVaultID, szVaultid)
            oGUIDToVaultIDMap.Add(szVaultid, iVaultID)
            iVaultID += 1
            szKey = "vaultid" & iVaultID.ToString()
            szVaultid = CStr(oRegistryKey.GetValue(szKey, ""))
        End While

        Session.Item("dicVaultIDToGuid") = oVaultIDToGUIDMap
        Session.Item("dicGUIDToVaultID") = oGUIDToVaultIDMap


        ' //Session time out settings.
        If Not IsNothing(oRegistryKey) Then
            lTimeoutInSeconds = CLng(oRegistryKey.GetValue("SessionTimeout", -1))
            ' A missing value reads as -1. Zero or negative values keep the configured session
            ' timeout. Session.Timeout is in minutes: the seconds are rounded up.
            If lTimeoutInSeconds > 0 Then
                Session.Timeout = CInt(Math.Ceiling(lTimeoutInSeconds / 60))
            End If
            oRegistryKey.Close()
        End If

    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)

        ' Fires at the beginning of each request

    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)

        ' Fires upon attempting to authenticate the use
    End Sub

    ''' <summary>
    ''' Every error is stored in the session. Only a WebAccessException at the base is cleared and
    ''' rendered through showerror.aspx; other errors continue to normal error handling.
    ''' </summary>
    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        Dim ex As Exception
        ' Fires when an error occurs. A request without session state (a missing page, a static
        ' file) has nowhere to keep it.
        If Not IsNothing(Context.Session) Then Session("oLastErr") = Server.GetLastError

        ex = Server.GetLastError().GetBaseException

        If TypeOf ex Is WebAccessException Then
            Context.ClearError()
            Server.Execute("showerror.aspx")
        End If

    End Sub

    ''' <summary>
    ''' Session_End is raised only for in-process session state. Uploaded files are handled before
    ''' the vault is logged out.
    ''' </summary>
    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)

        ' Fires when the session ends
        CMFUploadedFiles.SessionEnded(Application, Session)

        If Not IsNothing(GetVault()) Then
            GetVault().LogOutSilent()
        End If


    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)

        ' Fires when the application ends

    End Sub

    ''' <summary>
    ''' Parses a string of numbers separated by a delimiter to an array of long integers. 
    ''' Returns en empty array if includes no values.
    ''' </summary>
    ''' <param name="szText">source text to be parsed</param>
    ''' <param name="chSeparator">delimiter to be used in the source text</param>
    ''' <returns>The parsed array of integers, empty array if no integers could be parsed.</returns>
    ''' <remarks></remarks>
    Public Function ParseNumbersFromText(ByVal szText As String, ByVal chSeparator As Char) As Long()

        ' szText must not be Nothing, since Split runs before the length check. An empty string
        ' returns an empty array.
        Dim arrParsed() As String = szText.Split(New Char() {chSeparator})
        Dim arrRet() As Long = {}
        If szText.Length Then
            Dim arrValues(arrParsed.GetLength(0) - 1) As Long
            Dim iIterator As Integer
            For iIterator = 0 To arrParsed.GetLength(0) - 1
                Try
                    ' An entry that fails to convert is left as 0 and keeps its position. Example:
                    ' "3,x,5" gives {3, 0, 5}.
                    arrValues(iIterator) = CType(arrParsed(iIterator), Long)
                Catch ex As Exception
                End Try
            Next
            arrRet = arrValues
        End If

        Return arrRet
    End Function

    ''' <summary>
    ''' Returns Nothing while no vault is stored in the session.
    ''' </summary>
    Private Function GetVault() As MFilesAPI.Vault
        Return CType(Session("oVault"), MFilesAPI.Vault)
    End Function
End Class
