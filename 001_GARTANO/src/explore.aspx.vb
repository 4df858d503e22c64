' Builds the HTML for a vault navigation tree, either the root level or one expanded branch, from
' parameters posted to the page. Page_Load parses the form-encoded request body into
' m_dicPageParams, stops if the session is not logged on, then calls GenerateVaultRootTree or,
' when view, level and nodeid are all given, GenerateSubTree. Both paths create nodes through
' AddViewNodes and AddTradFolderNodes, which take IDs from a session counter via GetNodeID and
' embed hidden inputs carrying each node's parent, tv, view and level into the next expansion
' request. The finished markup is left in m_szTree.
Imports System.IO
Imports System.Text
Imports System.Web
Imports MFilesAPI
Imports obout_ASPTreeView_2_NET

Public Class explore
    Inherits System.Web.UI.Page
    Implements CDSSerializedTypedValue

    Public m_bVaultRootTreeAsked As Boolean = True
    Public m_szTree As String = ""
    Private Shared VALUELISTITEM_LATESTORSPECIFIC_LATEST As Integer = 1
    Public resLoginRequired As String
    Public resNoResultsToDisplay As String
    ''' <summary>
    ''' Parsed request parameters, filled by Page_Load and read by GenerateSubTree and
    ''' GetSerializedTypedValue.
    ''' </summary>
    Private m_dicPageParams As Helper.MFDictionary


    Sub New()
        m_dicPageParams = New Helper.MFDictionary
    End Sub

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

    Protected WithEvents TreeView As System.Web.UI.WebControls.Literal

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A negative expiry in minutes marks the response as already expired, so the browser does
        ' not reuse a cached tree.
        Response.Expires = -200000


        'get page parameters
        Dim myReadRequest As Stream = Request.InputStream
        Dim binaryRequestLoad(myReadRequest.Length - 1) As [Byte]
        Dim bytesRead As Long = myReadRequest.Read(binaryRequestLoad, 0, myReadRequest.Length)
        ' The body is decoded as ASCII and then split on & and =, so "view=3&level=0&nodeid=n7"
        ' gives view "3", level "0" and nodeid "n7".
        Dim requestLoad As String = System.Text.Encoding.ASCII.GetString(binaryRequestLoad, 0, myReadRequest.Length)
        Dim parameters As Array
        If (requestLoad <> "") Then
            parameters = Split(requestLoad, "&")
            For i As Integer = 0 To parameters.GetLength(0) - 1
                Dim pair As Array = Split(parameters(i), "=")
                Dim key As String = pair(0)
                Dim value As String = pair(1)
                m_dicPageParams.Add(key, value)
            Next
        End If

        'PATCH_SECURITY_44322010 begin
        resLoginRequired = LoadResourceString(0, 26101, False)
        resNoResultsToDisplay = LoadResourceString(0, 26137, False)
        ' Response.End stops the request here, so nothing below runs without a logged-on session.
        If Not IsLoggedOn(Session) Then
            Response.Write("<font size='2'><i>" & resLoginRequired & "</i></font>")
            Response.End()
        End If
        'PATCH_SECURITY_44322010 end
        Dim oVault As MFilesAPI.Vault = Session("oVault")

        Dim oTree As New Tree
        oTree.FolderScript = "."
        oTree.FolderStyle = "Res"
        oTree.FolderIcons = "."
        oTree.ShowIcons = True
        ' All three parameters must be non-empty for a branch expansion; any missing one falls
        ' back to rebuilding the whole root tree.
        If m_dicPageParams("view") <> "" And m_dicPageParams("level") <> "" And m_dicPageParams("nodeid") <> "" Then
            GenerateSubTree(m_dicPageParams, oVault, oTree)
            Me.m_bVaultRootTreeAsked = False
            m_szTree = oTree.HTML()
        Else
            ' Vault Root Tree Asked
            ' Bug_36266  07/11/2008
            Session.Item("lListingID") = 0
            ' The counter was just reset to 0, so a fresh root tree numbers its nodes from 0
            ' again, while later subtree requests continue from where it stopped, keeping hidden
            ' field names unique on the page.
            GenerateVaultRootTree(oVault, oTree)
            Me.m_bVaultRootTreeAsked = True
            m_szTree = oTree.HTML()
        End If
    End Sub

    Private Sub GenerateVaultRootTree(ByRef oVault As MFilesAPI.Vault, ByRef oTree As Tree)
        Dim szRootIcon As String = Session.Item("dicIcons")("vaultmounting")
        ' The vault name is HTML-encoded because it becomes node text.
        oTree.Add("root", "vaultroot", HttpUtility.HtmlEncode(CStr(Session.Item("szVaultName"))), True, szRootIcon)

        Dim oVaultViewsEnum As MFilesAPI.Views
        oVaultViewsEnum = oVault.ViewOperations.GetViews(MFilesAPI.MFViewCategory.MFViewCategoryNormal)  'AUDIT
        Dim arrViewsToAdd As New ArrayList
        Dim oView As MFilesAPI.View
        For Each oView In oVaultViewsEnum
            If oView.Visible Then
                arrViewsToAdd.Add(oView)
            End If
        Next
        ' Views go first and traditional folders after them, both under the vaultroot node; -1 as
        ' the parent folder ID asks for the top-level folders, at level 0.
        AddViewNodes(arrViewsToAdd, True, "vaultroot", oTree, oVault)
        Me.AddTradFolderNodes(-1, True, "vaultroot", 0, oTree, oVault)
    End Sub

    Private Sub GenerateSubTree(ByRef dicPageParams As Helper.MFDictionary, ByRef oVault As MFilesAPI.Vault, ByRef oTree As Tree)

        Dim dicIcons As Object = Session.Item("dicIcons")
        Dim szPropertyFolderIcon As String = dicIcons("propertyfolder")

        oTree.SubTree = True


        ' The page parameters are strings and are converted implicitly here.
        Dim lView As Integer = dicPageParams("view")
        Dim iViewLevel As Integer = dicPageParams("level")
        Dim szNodeID As String = dicPageParams("nodeid")
        ' The level posted with a node is the level it sits on, so its children belong to the next
        ' level. For a view with two levels, clicking the view node posts level 0 and lists level
        ' 1; clicking one of those posts level 1, making iLastViewLevel 2, which equals
        ' Levels.Count, so the new nodes are leaves.
        Dim iLastViewLevel As Integer = iViewLevel + 1

        ' View -1 is what AddTradFolderNodes writes into its hidden view field.
        If lView = -1 Then ' lView = -1 <=> Tradionnal Folder
            ' The tv entry for this level holds the serialized TypedValue written by
            ' AddTradFolderNodes, whose Value is the folder ID to expand.
            Dim abTV() As Byte = Helper.UnserializeByteArray(dicPageParams("tv" & CStr(iViewLevel)))
            Dim oTypedValue As MFilesAPI.TypedValue = New MFilesAPI.TypedValue
            oTypedValue.Unserialize(abTV)
            AddTradFolderNodes(oTypedValue.Value, False, szNodeID, iLastViewLevel, oTree, oVault)
        Else
            Dim oView As MFilesAPI.View
            oView = oVault.ViewOperations.GetView(lView)

            '  Bug 00044623 : Les vues common ne sont pas traitées si la vue de départ est un dossier
            If (oView.ViewType = MFViewType.MFViewTypeFolder) Then
                Dim oVaultViewsEnum As MFilesAPI.Views
                oVaultViewsEnum = oVault.ViewOperations.GetViews(MFViewCategory.MFViewCategoryNormal, False, oView.ID)
                Dim arrViewsToAdd As New ArrayList
                Dim oChildView As MFilesAPI.View
                For Each oChildView In oVaultViewsEnum
                    If oChildView.Visible Then
                        arrViewsToAdd.Add(oChildView)
                    End If
                Next
                AddViewNodes(arrViewsToAdd, False, szNodeID, oTree, oVault)
            Else
                Dim bIsLastView As Boolean = False
                If iLastViewLevel = oView.Levels.Count Then
                    bIsLastView = True
                End If

                ' Passing the page gives the helper access to GetSerializedTypedValue, which reads
                ' the tv values posted for earlier levels.
                Dim oFolderNameListing As MFilesAPI.FolderNameListing = FolderNameHelper.GetFolderNameListing(oView, iLastViewLevel, oVault, Me)
                If oFolderNameListing.Count = 0 Then
                    ' On an empty listing the message is written directly to the response; the
                    ' loop below then adds no nodes.
                    Response.Write("<font size='2'><i>" & resNoResultsToDisplay & "</i></font>")
                Else
                    ' Sorting and the node text both use the same level expression, so the order
                    ' matches what is displayed.
                    oFolderNameListing.SortWithExpression(oView.Levels.Item(iLastViewLevel).Expression)
                End If

                For Each oTypedValue As MFilesAPI.TypedValue In oFolderNameListing
                    Dim szTextLine As String = oTypedValue.GetValueAsTextWithExpression(oView.Levels.Item(iLastViewLevel).Expression)
                    szTextLine = HttpUtility.HtmlEncode(szTextLine)
                    ' An empty value gets "-" so the node still has clickable text.
                    If szTextLine = "" Then szTextLine = "-"
                    ' Each value is serialized into the node's tv field, so a later expansion of
                    ' this node can send it back as tv plus its level.
                    Dim abTV As Byte() = oTypedValue.Serialize()
                    Dim szTV As String = Helper.SerializeByteArray(abTV)

                    Dim szListingID As String = Me.GetNodeID
                    Dim szParams As String = "<input type='hidden' name='hid_n" & szListingID & "_parent' value='" & EncodeAttributeValue(szNodeID) & "'>"
                    szParams &= "<input type='hidden' name='hid_n" & szListingID & "_tv' value='" & szTV & "'>"
                    szParams &= "<input type='hidden' name='hid_n" & szListingID & "_view' value='" & CStr(lView) & "'>"
                    szParams &= "<input type='hidden' name='hid_n" & szListingID & "_level' value='" & CStr(iLastViewLevel) & "'>" & vbCrLf

                    Dim szTextLineLink As String = "<a href='javascript:MFDocListing(" & szListingID & ");'><nobr>" & szTextLine & "</nobr></a>" & szParams
                    ' On the last level no explore.aspx page is given, so the node cannot be
                    ' expanded further; it only calls MFDocListing.
                    If bIsLastView Then
                        oTree.Add("root", szListingID, szTextLineLink, False, szPropertyFolderIcon)
                    Else
                        Dim szEXPLOREPage As String = "explore.aspx"
                        oTree.Add("root", "n" & szListingID, szTextLineLink, False, szPropertyFolderIcon, szEXPLOREPage)
                    End If

                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds one node per view. Listing views get an MFDocListing link and are expandable only if
    ''' they have grouping levels; other views get plain text and are expandable only if they have
    ''' child views. Every view node posts tv as 'null' and level 0, so expanding it starts at level
    ''' 1.
    ''' </summary>
    Public Sub AddViewNodes(ByRef arrViewsToAdd As ArrayList, ByVal bVaultLevelListing As Boolean, ByVal szParentNodeIDInJavaScript As String, ByRef oTree As Tree, ByRef oVault As MFilesAPI.Vault)

        Dim szViewFolderIcon As String = Session.Item("dicIcons")("viewfolderuser")
        Dim szViewCommonFolderIcon As String = Session.Item("dicIcons")("viewfoldercommon")
        Dim szRootNode As String = "root"
        If bVaultLevelListing Then
            szRootNode = "vaultroot"
        End If

        ' With ShowViewIDs on, the ID is appended to the link text of listing views only, since
        ' the other branch uses oView.Name directly.
        Dim bIDVueAffichees As Boolean = Helper.GetVaultSettings(Session).ShowViewIDs
        Dim oView As MFilesAPI.View
        For Each oView In arrViewsToAdd
            Dim szListingID As String = Me.GetNodeID
            Dim szViewName As String = oView.Name
            If bIDVueAffichees Then
                szViewName = szViewName & " " & oView.ID.ToString
            End If

            Dim szViewIcon As String = szViewFolderIcon
            If oView.Common Then
                szViewIcon = szViewCommonFolderIcon
            End If
            ' The parent ID goes through EncodeAttributeValue because it is placed inside a
            ' single-quoted attribute.
            Dim szParams As String = "<input type='hidden' name='hid_n" & szListingID & "_parent' value='" & EncodeAttributeValue(szParentNodeIDInJavaScript) & "'>"
            szParams &= "<input type='hidden' name='hid_n" & szListingID & "_tv' value='null'>"
            szParams &= "<input type='hidden' name='hid_n" & szListingID & "_view' value='" & CStr(oView.ID) & "'>"
            szParams &= "<input type='hidden' name='hid_n" & szListingID & "_level' value='0'>"
            If oView.ViewType = MFilesAPI.MFViewType.MFViewTypeListing Then
                Dim szTextLineLink As String = "<a href='javascript:MFDocListing(" & szListingID & ")'><nobr>" & HttpUtility.HtmlEncode(szViewName) & "</nobr></a>" & szParams
                If oView.Levels.Count = 0 Then
                    oTree.Add(szRootNode, "n" & szListingID, szTextLineLink, False, szViewIcon)
                Else
                    Dim szEXPLOREPage As String = "explore.aspx"
                    oTree.Add(szRootNode, "n" & szListingID, szTextLineLink, False, szViewIcon, szEXPLOREPage)
                End If
            Else
                Dim colViews As MFilesAPI.Views = oVault.ViewOperations.GetViews(MFilesAPI.MFViewCategory.MFViewCategoryNormal, False, oView.ID)
                If colViews.Count > 0 Then
                    Dim szEXPLOREPage As String = "explore.aspx"
                    Dim szText As String = "<nobr>" & HttpUtility.HtmlEncode(oView.Name) & "</nobr>" & szParams
                    oTree.Add(szRootNode, "n" & szListingID, szText, False, szViewIcon, szEXPLOREPage)
                Else
                    Dim szText As String = "<nobr>" & HttpUtility.HtmlEncode(oView.Name) & "</nobr>" & szParams
                    oTree.Add(szRootNode, "n" & szListingID, szText, False, szViewIcon)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds one node per child folder of lParentTraditionalFolderID, sorted with
    ''' CMFTraditionalFolderComparer. Each node's tv field holds the folder ID as a serialized
    ''' integer TypedValue and its view field is -1, which GenerateSubTree recognises when the node
    ''' is expanded.
    ''' </summary>
    Public Sub AddTradFolderNodes(ByVal lParentTraditionalFolderID As Integer, ByVal bVaultLevelListing As Boolean, ByRef szParentNodeIDInJavaScript As String, ByVal iLevel As Integer, ByRef oTree As Tree, ByRef oVault As MFilesAPI.Vault)
        Dim oTraditionalFolderContent As MFilesAPI.TraditionalFolderContents = Nothing
        Dim oTraditionals As MFilesAPI.TraditionalFolders = Nothing
        Dim oFolder As MFilesAPI.TraditionalFolder
        oTraditionalFolderContent = oVault.TraditionalFolderOperations.GetTraditionalFolderContents(lParentTraditionalFolderID)
        oTraditionals = oTraditionalFolderContent.TraditionalFolders

        Dim lstTrdFolders As New List(Of MFilesAPI.TraditionalFolder)
        For Each oFolder In oTraditionals
            lstTrdFolders.Add(oFolder)
        Next
        lstTrdFolders.Sort(New CMFTraditionalFolderComparer)

        Dim szRootNode As String = "root"
        If bVaultLevelListing Then
            szRootNode = "vaultroot"
        End If
        Dim szTradIcon As String = Session.Item("dicIcons")("traditionalfolder")
        For Each oFolder In lstTrdFolders
            Dim szListingID As String = Me.GetNodeID
            Dim oTV As New TypedValue
            oTV.SetValue(MFilesAPI.MFDataType.MFDatatypeInteger, oFolder.ID)
            Dim abTV As Byte() = oTV.Serialize()
            Dim szSerializedTypedValue As String = Helper.SerializeByteArray(abTV)

            Dim szParams As String = "<input type='hidden' name='hid_n" & szListingID & "_parent' value='" & EncodeAttributeValue(szParentNodeIDInJavaScript) & "'>"
            szParams &= "<input type='hidden' name='hid_n" & szListingID & "_tv' value='" & szSerializedTypedValue & "'>"
            szParams &= "<input type='hidden' name='hid_n" & szListingID & "_view' value='-1'>"
            szParams &= "<input type='hidden' name='hid_n" & szListingID & "_level' value='" & CStr(iLevel) & "'>"
            ' Only folders that report children get the explore.aspx page, so empty folders appear
            ' as leaves.
            If oFolder.HasChildren Then
                Dim szEXPLOREPage As String = "explore.aspx"
                Dim szTextLineLink As String = "<a href='javascript:MFDocListing(" & szListingID & ")'><nobr>" & HttpUtility.HtmlEncode(oFolder.Name) & "</nobr></a>" & szParams
                oTree.Add(szRootNode, "n" & szListingID, szTextLineLink, False, szTradIcon, szEXPLOREPage)
            Else
                Dim szTextLineLink As String = "<a href='javascript:MFDocListing(" & szListingID & ")'><nobr>" & HttpUtility.HtmlEncode(oFolder.Name) & "</nobr></a>" & szParams
                oTree.Add(szRootNode, "n" & szListingID, szTextLineLink, False, szTradIcon)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Returns the current session counter and increments it; a counter of 5 returns "5" and leaves
    ''' 6, and callers prefix the result with "n" for tree node IDs.
    ''' </summary>
    Public Function GetNodeID() As String
        Dim szResult As String = Session.Item("lListingID")
        Session.Item("lListingID") = CType(Session.Item("lListingID"), Long) + 1
        GetNodeID = szResult
    End Function

    ''' <summary>
    ''' HTML-encodes and then replaces apostrophes with &amp;#39;, because the values sit in
    ''' single-quoted attributes. "O'Brien &amp; Co" becomes "O&amp;#39;Brien &amp;amp; Co". Nothing
    ''' is returned unchanged.
    ''' </summary>
    Private Shared Function EncodeAttributeValue(ByVal szValue As String) As String
        If szValue Is Nothing Then Return szValue
        Return HttpUtility.HtmlEncode(szValue).Replace("'", "&#39;")
    End Function

    ' IMPORTANT !!
    ' cette méthode suppose que toutes les données utiles du niveau de vue donné existent dans le dictionnaire
    ' il est donc indispensable de s'assurer qu'elles existent avant d'appeler cette méthode..
    Public Function GetSerializedTypedValue(ByVal iViewLevel As Integer) As String Implements CDSSerializedTypedValue.GetSerializedTypedValue
        ' For level 2 the key is "tv2", the name the expansion request uses for that level's
        ' value.
        Dim szTVKey As String = "tv" & CStr(iViewLevel)
        Return m_dicPageParams(szTVKey)
    End Function
End Class
