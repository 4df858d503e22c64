''' <summary>
''' The listing pane. Builds the listing condition from the request (tree, quick search, the
''' listings of one object, Back, sorting), keeps Session("arrListingConditions") with the current
''' condition last, performs the object operations no other page handles, and renders the current
''' condition's listing into m_szListing.
''' </summary>
Partial Public Class doclisting
    Inherits System.Web.UI.Page

    Public m_szListing As String = ""
    Public m_bMoreResults As Boolean = False
    Public m_bNoResults As Boolean = False
    Public m_szSelectedItemId As String = "null"
    Public m_iSelectedRow As Integer = -1
    Public m_bClearProperties As Boolean = False

    Public resMoreResultsAvailable As String
    Public resNoResultsToDisplay As String
    Public resConfirmUndoCheckOut As String
    Public resConfirmDeletion As String
    Public resOpenWhenCheckedOutWarning As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Expires = -200000
        Helper.VerifyLoggedOn(Response, Session)

        resMoreResultsAvailable = Helper.LoadResourceString(0, 27051, False)
        resNoResultsToDisplay = Helper.LoadResourceString(0, 26137, False)
        resConfirmUndoCheckOut = Helper.LoadResourceString(0, 26537, False)
        resConfirmDeletion = Helper.LoadResourceString(0, 26103, False)
        resOpenWhenCheckedOutWarning = Helper.LoadResourceString(0, IDS_WEB_OPEN_WHEN_CHECKED_OUT_WARNING, False)

        Dim oVault As MFilesAPI.Vault = Helper.GetVault(Session)
        Helper.ChangeViewMode(Request, Session)

        If Request.Form("operation") & "" <> "" Then
            PerformObjectOperation(oVault, Request.Form("operation"))
        ElseIf Request.Form("view") & "" <> "" Then
            SetListingCondition(GetFolderCondition(oVault, CInt(Request.Form("view")), CInt(Request.Form("level"))))
        ElseIf Not IsNothing(Request.Form("quicksearch")) Then
            Dim szSearchString As String = Request.Form("quicksearch")
            Dim bMetadata As Boolean = Request.Form("searchin") <> "filecontents"
            Dim bFileData As Boolean = Request.Form("searchin") <> "metadata"
            Session("szSearchString") = szSearchString
            If Request.Form("withinfolder") = "1" Then
                SetListingCondition(New CMFListingConditionQuickSearch(szSearchString, bMetadata, bFileData, _
                    Helper.GetCurrentListingCondition(Session).GetSearchConditions()))
            Else
                SetListingCondition(New CMFListingConditionQuickSearch(szSearchString, bMetadata, bFileData))
            End If
        ElseIf Request.QueryString("listing") & "" <> "" Then
            SetListingCondition(GetObjectCondition(oVault, Request.QueryString("listing"), Helper.ParseObjVersionFromRequest(Request)))
        ElseIf Request.QueryString("back") & "" <> "" Then
            ' Back drops the current condition; the one below it becomes current again.
            Dim arrConditions As CMFListingCondition() = Session("arrListingConditions")
            If Not IsNothing(arrConditions) AndAlso arrConditions.Length > 0 Then
                ReDim Preserve arrConditions(arrConditions.Length - 2)
                Session("arrListingConditions") = arrConditions
            End If
        ElseIf IsNumeric(Request.QueryString("sortcolumn")) Then
            Session("iSortColumn") = CInt(Request.QueryString("sortcolumn"))
            Helper.GetCurrentListingCondition(Session).ColumnDescending(CInt(Request.QueryString("sortcolumn"))) = _
                (Request.QueryString("sort") = "descending")
        End If

        ' Any other request (Refresh, view mode) lists the current condition again.
        Dim bMoreResults As Boolean = False
        Dim oListing As CMFListing = Helper.GetCurrentListingCondition(Session).GetListing(oVault, bMoreResults)
        oListing.Init(Request, Session)
        m_szListing = oListing.PrintListing(Helper.GetCurrentViewMode(Session))
        m_bMoreResults = bMoreResults
        m_bNoResults = InStr(m_szListing, "id='title_") = 0 And InStr(m_szListing, "<span class=""MFObj"">") = 0
        m_iSelectedRow = oListing.SelectedRow
        If m_iSelectedRow >= 0 Then m_szSelectedItemId = oListing.SelectedItemId
    End Sub

    ''' <summary>
    ''' Conditions with a Back button are pushed onto the array; any other one replaces the array.
    ''' </summary>
    Private Sub SetListingCondition(ByVal oCondition As CMFListingCondition)
        Dim arrConditions As CMFListingCondition() = Session("arrListingConditions")
        If IsNothing(arrConditions) Or Not oCondition.ShowBackButton Then
            arrConditions = New CMFListingCondition() {}
        End If
        ReDim Preserve arrConditions(arrConditions.Length)
        arrConditions(arrConditions.Length - 1) = oCondition
        Session("arrListingConditions") = arrConditions
    End Sub

    ''' <summary>
    ''' A tree node: view -1 is a traditional folder whose id is in hidtv(level). A view with
    ''' grouping levels lists the folder names of the next level while levels remain, and the
    ''' objects of the chosen values at its last level.
    ''' </summary>
    Private Function GetFolderCondition(ByVal oVault As MFilesAPI.Vault, ByVal iView As Integer, ByVal iLevel As Integer) As CMFListingCondition
        Dim oTypedValue As New MFilesAPI.TypedValue
        If iView = -1 Then
            oTypedValue.Unserialize(Helper.UnserializeByteArray(CStr(Request.Form("hidtv" & CStr(iLevel)))))
            Return New CMFListingConditionTraditionalFolder(oTypedValue.Value)
        End If

        Dim oView As MFilesAPI.View = oVault.ViewOperations.GetView(iView)
        Dim oSearchConditions As New MFilesAPI.SearchConditions
        If oView.Levels.Count = 0 Then
            ' The view's own conditions and those of every ancestor view.
            Dim oCurrentView As MFilesAPI.View = oView
            Do
                For Each oCondition As MFilesAPI.SearchCondition In oCurrentView.SearchConditions
                    oSearchConditions.Add(-1, oCondition)
                Next
                If Not oCurrentView.HasParent Then Exit Do
                oCurrentView = oVault.ViewOperations.GetView(oCurrentView.Parent)
            Loop
        ElseIf iLevel < oView.Levels.Count Then
            Return New CMFListingConditionPropertyFolders(oView, iLevel + 1, _
                New System.Collections.Specialized.NameValueCollection(Request.Form), oVault)
        Else
            ' The values chosen above the last level, then the value chosen at it.
            oSearchConditions = New CMFListingConditionPropertyFolders(oView, iLevel, Request.Form, oVault).GetSearchConditions()
            Dim oLastLevelCondition As New MFilesAPI.SearchCondition
            oLastLevelCondition.Expression = oView.Levels(iLevel).Expression
            oLastLevelCondition.ConditionType = MFilesAPI.MFConditionType.MFConditionTypeEqual
            oLastLevelCondition.TypedValue.Unserialize(Helper.UnserializeByteArray(CStr(Request.Form("hidtv" & CStr(iLevel)))), False)
            oSearchConditions.Add(-1, oLastLevelCondition)
        End If
        Return New CMFListingConditionView(oSearchConditions, oView.SearchFlags, oView.ID)
    End Function

    ''' <summary>
    ''' The listings of one object: history, relationships, collection members, sub-objects and
    ''' the files of a multi-file document.
    ''' </summary>
    Private Function GetObjectCondition(ByVal oVault As MFilesAPI.Vault, ByVal szListing As String, ByVal oObjVer As MFilesAPI.ObjVer) As CMFListingCondition
        Select Case szListing
            Case "history"
                Return New CMFListingConditionShowHistory(oObjVer.ObjID)
            Case "relationships"
                Return New CMFListingConditionRelationships(oObjVer)
            Case "members"
                Return New CMFListingConditionCollectionMembers(oObjVer)
            Case "subobjects"
                Return New CMFListingConditionSubObjects(oObjVer, oVault)
            Case Else
                Return New CMFListingConditionShowMFDDocumentFiles(oObjVer, Request.QueryString("latest") = "1")
        End Select
    End Function

    ''' <summary>
    ''' The task pane operations on the posted object version (and file), told to the current
    ''' condition where its enum names them. The file operations work on a version checked out to
    ''' the user, as the task pane offers them only then.
    ''' </summary>
    Private Sub PerformObjectOperation(ByVal oVault As MFilesAPI.Vault, ByVal szOperation As String)
        Dim oObjVer As New MFilesAPI.ObjVer
        oObjVer.Unserialize(Helper.UnserializeByteArray(CStr(Request.Form("objver"))))
        Dim oFileVer As New MFilesAPI.FileVer
        If IsNumeric(Request.Form("fileid")) Then
            oFileVer.ID = CInt(Request.Form("fileid"))
            oFileVer.Version = CInt(Request.Form("filever"))
        End If
        Dim oCondition As CMFListingCondition = Helper.GetCurrentListingCondition(Session)

        Select Case szOperation
            Case "checkout"
                oCondition.OnAfterObjectOperation(CMFListingCondition.enumObjectOperation.eooCheckOut, _
                    oVault.ObjectOperations.CheckOut(oObjVer.ObjID))
            Case "undocheckout"
                oVault.ObjectOperations.UndoCheckout(oObjVer)
            Case "delete"
                Dim oDeleted As MFilesAPI.ObjectVersion = oVault.ObjectOperations.GetObjectInfo(oObjVer, True, False)
                oVault.ObjectOperations.RemoveObject(oObjVer.ObjID)
                oCondition.OnAfterObjectOperation(CMFListingCondition.enumObjectOperation.eooDelete, oDeleted)
                m_bClearProperties = True
            Case "renamefile", "deletefile"
                If szOperation = "renamefile" Then
                    Dim szFileName As String = Request.Form("filename")
                    oVault.ObjectFileOperations.RenameFile(oObjVer, oFileVer, _
                        Helper.ExtractTitleFromFileName(szFileName), Helper.ExtractExtensionFromFileName(szFileName), True)
                Else
                    oVault.ObjectFileOperations.RemoveFile(oObjVer, oFileVer)
                End If
                oCondition.OnAfterObjectOperation(CMFListingCondition.enumObjectOperation.eooModifyFiles, _
                    oVault.ObjectOperations.GetObjectInfo(oObjVer, True, False))
            Case "convertsfd", "convertmfd"
                oVault.ObjectOperations.SetSingleFileObject(oObjVer, szOperation = "convertsfd")
                oCondition.OnAfterObjectOperation(CMFListingCondition.enumObjectOperation.eooEditProperties, _
                    oVault.ObjectOperations.GetObjectInfo(oObjVer, True, False))
        End Select
    End Sub

    ''' <summary>
    ''' A resource string as the inside of a JavaScript string literal.
    ''' </summary>
    Public Function JSString(ByVal szValue As String) As String
        Return HttpUtility.JavaScriptStringEncode(szValue)
    End Function

End Class
