Imports System.Xml

''' <summary>
''' Page that answers login, search and property requests with XML bodies, and reports any error as
''' an XML document with an error element holding a description.
''' </summary>
Public Class xmlinterface
  Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

  End Sub

  Private designerPlaceholderDeclaration As System.Object

  Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
    InitializeComponent()
  End Sub

#End Region

  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' A large negative expiry marks the response as already expired, so clients and proxies do not
    ' reuse a cached answer.
    Response.Expires = -200000

    Dim iObjType As Integer, iObjID As Integer, iObjVer As Integer
    Dim oVault As MFilesAPI.Vault
    Dim szPassword As String, szDomain As String, szSearchString As String

    Dim szTask As String = Request.QueryString("task")
    Dim szUsername As String = Request.QueryString("username")
    ' The password is read only from a posted form: an address ends up in logs and histories.
    szPassword = ""
    szDomain = Request.QueryString("domain")
    Dim szVault As String = Request.QueryString("vault")
    szSearchString = Request.QueryString("searchstring")
    ' A non-empty posted form field overrides the query string value of the same name. An empty
    ' form field keeps the query string value.
    If (Not (Request.Form("task") = "")) Then
      szTask = Request.Form("task")
    End If
    If (Not (Request.Form("username") = "")) Then
      szUsername = Request.Form("username")
    End If
    If (Not (Request.Form("password") = "")) Then
      szPassword = Request.Form("password")
    End If
    If (Not (Request.Form("domain") = "")) Then
      szDomain = Request.Form("domain")
    End If
    If (Not (Request.Form("vault") = "")) Then
      szVault = Request.Form("vault")
    End If
    If (Not (Request.Form("searchstring") = "")) Then
      szSearchString = Request.Form("searchstring")
    End If

    ' -1 marks an ID that was not supplied. Non-numeric input is ignored, and a numeric form value
    ' wins over the query string.
    iObjType = -1
    iObjID = -1
    iObjVer = -1
    If (IsNumeric(Request.QueryString("objtype"))) Then
      iObjType = CType(Request.QueryString("objtype"), Integer)
    End If
    If (IsNumeric(Request.Form("objtype"))) Then
      iObjType = CType(Request.Form("objtype"), Integer)
    End If
    If (IsNumeric(Request.QueryString("objid"))) Then
      iObjID = CType(Request.QueryString("objid"), Integer)
    End If
    If (IsNumeric(Request.Form("objid"))) Then
      iObjID = CType(Request.Form("objid"), Integer)
    End If
    If (IsNumeric(Request.QueryString("objver"))) Then
      iObjVer = CType(Request.QueryString("objver"), Integer)
    End If
    If (IsNumeric(Request.Form("objver"))) Then
      iObjVer = CType(Request.Form("objver"), Integer)
    End If

    ' Any error from here on jumps to ErrorHandler. On success, execution also falls through to
    ' that label, where ShowError writes nothing because Err.Number is 0.
    On Error GoTo ErrorHandler
    oVault = Nothing
    ' Other tasks need a session that is already logged on or an automatic login; otherwise error
    ' 20067 is raised with a localized message. A successful login matches neither task below, so
    ' it writes no body.
    If (szTask = "login") Then
      oVault = LogIn(szUsername, szPassword, szDomain, szVault)
    Else
      If (Not (Helper.IsLoggedOn(Session))) Then
        Helper.AutomaticLogin(Application, Session, Request)
      End If

      If (Not (Helper.IsLoggedOn(Session))) Then
        Err.Raise(20067, , Helper.LoadResourceString(0, 20067, False))
      End If
      oVault = CType(Session("oVault"), MFilesAPI.Vault)
    End If

    If (szTask = "search") Then
      Search(szSearchString, oVault)
    ElseIf (szTask = "properties") Then
      Properties(iObjType, iObjID, iObjVer, oVault)
    End If

ErrorHandler:
    ShowError(Err)
    On Error GoTo 0
  End Sub
  ''' <summary>
  ''' Builds an ObjVer from the three IDs, which stay -1 when not supplied, and writes the vault's
  ''' property XML as returned.
  ''' </summary>
  Private Sub Properties(ByVal iObjType As Integer, ByVal iObjID As Integer, ByVal iObjVer As Integer, ByRef oVault As MFilesAPI.Vault)
    Dim oObjVer As New MFilesAPI.ObjVer
    oObjVer.SetIDs(iObjType, iObjID, iObjVer)
    Dim szResult As String = oVault.ObjectPropertyOperations.GetPropertiesAsXML(oObjVer, False)

    Response.ContentType = "text/xml"
    Response.Write(szResult)
  End Sub
  ''' <summary>
  ''' The search string is passed as exported search conditions XML, and the result XML is written
  ''' unchanged.
  ''' </summary>
  Private Sub Search(ByVal szSearchString As String, ByRef oVault As MFilesAPI.Vault)
    Dim searchresult As MFilesAPI.XMLSearchResult = oVault.ObjectSearchOperations.SearchForObjectsByExportedSearchConditionsXML(szSearchString, True)
    Dim szResult As String = searchresult.SearchResult

    Response.ContentType = "text/xml"
    Response.Write(szResult)
  End Sub
  ''' <summary>
  ''' Logs out any vault already held in the session first, so the session keeps one login. A
  ''' non-empty domain selects Windows authentication; otherwise a specific M-Files user is used.
  ''' </summary>
  Private Function LogIn(ByVal szUserName As String, ByVal szPassword As String, ByVal szDomain As String, ByVal szVault As String) As MFilesAPI.Vault
    If (Not (IsNothing(Session("oVault")))) Then
      GetVault().LogOutSilent()
    End If

    Dim authtype As MFilesAPI.MFAuthType = MFilesAPI.MFAuthType.MFAuthTypeSpecificMFilesUser
    If (Not (szDomain = "")) Then
      authtype = MFilesAPI.MFAuthType.MFAuthTypeSpecificWindowsUser
    End If
    Helper.InitializeMFilesAPI(Application, Session, authtype, szUserName, szPassword, szDomain)
    Helper.PerformLogin(szVault, "unknown", Session)
    LogIn = CType(Session("oVault"), MFilesAPI.Vault)
  End Function
  ''' <summary>
  ''' Writes output only for a non-zero error number. InnerText stores the description as text, so
  ''' characters such as "&lt;" are escaped in the output rather than read as markup.
  ''' </summary>
  Private Sub ShowError(ByRef oErr As ErrObject)
    If (Not (oErr.Number = 0)) Then
      Dim doc As XmlDocument = New XmlDocument

      Dim piRoot As XmlProcessingInstruction = doc.CreateProcessingInstruction("xml", "version='1.0'")
      doc.AppendChild(piRoot)

      Dim elErrorRoot As XmlElement = doc.CreateElement("error")
      doc.AppendChild(elErrorRoot)

      Dim elDescription As XmlElement = doc.CreateElement("description")
      elDescription.InnerText = oErr.Description
      elErrorRoot.AppendChild(elDescription)

      Response.ContentType = "text/xml"
      Response.Write(doc.OuterXml)
    End If
  End Sub
  Private Function GetVault() As MFilesAPI.Vault
    GetVault = CType(Session("oVault"), MFilesAPI.Vault)
  End Function
End Class
