''' <summary>
''' Describes what a listing shows and how to fetch it. Each subclass implements GetListing to query
''' the vault its own way, returning a CMFListing and reporting through bMoreResultsAvailable
''' whether results were cut off. The base keeps the view number and a single sorted column with its
''' direction, which header links and comparers read. Overridable members supply the listing
''' comparer, the status and info text, search conditions for follow-up searches, and whether to
''' show a back button or expand multi-file documents. OnAfterObjectOperation lets a condition react
''' to operations done on listed objects; only the quick search uses it, keeping touched objects
''' visible.
''' </summary>
Public MustInherit Class CMFListingCondition

    ''' <summary>
    ''' These are the operation codes passed to OnAfterObjectOperation. The quick search keeps every
    ''' code except eooDelete in its extra-object list.
    ''' </summary>
    Public Enum enumObjectOperation As Integer
        eooCheckIn = 0
        eooCheckOut = 1
        eooNewDocument = 2
        eooEditProperties = 3
        eooWorkflow = 4
        eooAssignment = 5
        eooComment = 6
        eooModifyFiles = 7
        eooDelete = 8
    End Enum

    ''' <summary>
    ''' Only one column is sorted at a time; column 0 ascending until changed through SortedColumn
    ''' or ColumnDescending.
    ''' </summary>
    Private m_bDescending As Boolean = False
    Private m_iSortedColumn As Integer = 0
    ''' <summary>
    ''' This is returned by View. Subclasses pass a pseudo-view constant, or the real view ID for
    ''' views and property folders.
    ''' </summary>
    Private m_iView As Integer

    Public Sub New(ByVal iView As Integer)
        m_iView = iView
    End Sub

    ''' <summary>
    ''' Each implementation must return a listing and should set bMoreResultsAvailable. Non-search
    ''' sources set it to False, and searches copy MoreResults from the search results.
    ''' </summary>
    Public MustOverride Function GetListing(ByRef oVault As MFilesAPI.Vault, ByRef bMoreResultsAvailable As Boolean) As CMFListing

    ''' <summary>
    ''' Formats "user (host)" from the checkout fields without checking whether this version is the
    ''' checked-out one. The history condition narrows this to a single row.
    ''' </summary>
    Public Overridable Function GetDocumentVersionStatus(ByRef oDocVerData As MFilesAPI.ObjectVersion) As String
        Dim szStatus As String = ""
        szStatus = oDocVerData.CheckedOutToUserName & " (" & oDocVerData.CheckedOutToHostName & ")"
        Return szStatus
    End Function

    ''' <summary>
    ''' Creates the comparer from the current sort column and direction, so changing the sort before
    ''' this call changes the order it produces.
    ''' </summary>
    Public Overridable Function GetListingComparer( _
        ByRef oObjectProperties As ObjectProperties, _
        ByRef oSession As System.Web.SessionState.HttpSessionState _
        ) As CMFListingComparer
        Return New DocumentVersionComparer(m_iSortedColumn, m_bDescending, oSession, oObjectProperties, Me)
    End Function

    ''' <summary>
    ''' Returns the caption shown above the listing. The base has none, so it returns an empty
    ''' string.
    ''' </summary>
    Public Overridable Function GetListingInfo(ByRef oSession As System.Web.SessionState.HttpSessionState) As String
        Return ""
    End Function

    Public Overridable Sub OnAfterObjectOperation(ByVal eObjOperation As enumObjectOperation, ByVal ovAfterOperation As MFilesAPI.ObjectVersion)

    End Sub

    ''' <summary>
    ''' Returns conditions a follow-up search can start from. The base gives an empty collection.
    ''' </summary>
    Public Overridable Function GetSearchConditions() As MFilesAPI.SearchConditions
        Return New MFilesAPI.SearchConditions
    End Function

    Public Overridable ReadOnly Property ExpandMFDs() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property ShowBackButton() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Property SortedColumn() As Integer
        Get
            Return m_iSortedColumn
        End Get
        Set(ByVal value As Integer)
            m_iSortedColumn = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the descending flag only for the sorted column; other columns read False.
    ''' The setter also moves the sort to iColumn. For example, setting ColumnDescending(4) = True
    ''' makes SortedColumn 4, after which ColumnDescending(2) reads False and ColumnDescending(4)
    ''' reads True.
    ''' </summary>
    Default Public Property ColumnDescending(ByVal iColumn As Integer) As Boolean
        Get
            If m_iSortedColumn = iColumn Then
                Return m_bDescending
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            m_iSortedColumn = iColumn
            m_bDescending = value
        End Set
    End Property

    Public ReadOnly Property View() As Integer
        Get
            Return m_iView
        End Get
    End Property

End Class

Public Class CMFListingConditionCollectionMembers
    Inherits CMFListingCondition

    Private m_oObjVer As MFilesAPI.ObjVer

    ''' <summary>
    ''' Stores the collection's ObjVer; GetListing asks the vault for that collection's members.
    ''' </summary>
    Public Sub New(ByRef oObjVer As MFilesAPI.ObjVer)
        MyBase.New(PSEUDO_VIEW_COLLECTION_MEMBERS)
        m_oObjVer = oObjVer
    End Sub

    Public Overrides Function GetListing(ByRef oVault As MFilesAPI.Vault, ByRef bMoreResultsAvailable As Boolean) As CMFListing
        ' Collection membership is fetched whole, so no further results are reported.
        bMoreResultsAvailable = False
        Dim oObjectVersions As MFilesAPI.ObjectVersions = oVault.ObjectOperations.GetCollectionMembers(m_oObjVer)
        Return New CMFObjectListing(Me, oObjectVersions)
    End Function

    Public Overrides Function GetListingInfo(ByRef oSession As System.Web.SessionState.HttpSessionState) As String
        Return LoadResourceString(0, 26989, False)
    End Function

    Public Overrides ReadOnly Property ShowBackButton() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <summary>
''' Uses the null pseudo-view and yields a listing built with no object versions.
''' </summary>
Public Class CMFListingConditionEmpty
    Inherits CMFListingCondition

    Public Sub New()
        MyBase.New(PSEUDO_VIEW_NULL)
    End Sub

    Public Overrides Function GetListing(ByRef oVault As MFilesAPI.Vault, ByRef bMoreResultsAvailable As Boolean) As CMFListing
        bMoreResultsAvailable = False
        Return New CMFObjectListing(Me)
    End Function

End Class

''' <summary>
''' Lists the property folders at one level of a grouping view. The form's hidden "hidtv" fields
''' carry the typed values chosen at earlier levels, which FolderNameHelper reads back through this
''' object as a CDSSerializedTypedValue.
''' </summary>
Public Class CMFListingConditionPropertyFolders
    Inherits CMFListingCondition
    Implements CDSSerializedTypedValue

    Private m_view As MFilesAPI.View
    Private m_iLevel As Integer
    Private m_form As System.Collections.Specialized.NameValueCollection
    Private m_vault As MFilesAPI.Vault

    ''' <summary>
    ''' MyBase receives view.ID, so View reports the real view. iLevel is an index into view.Levels,
    ''' and form is the posted collection read by GetSerializedTypedValue.
    ''' </summary>
    Public Sub New(ByVal view As MFilesAPI.View, ByVal iLevel As Integer, _
                   ByVal form As System.Collections.Specialized.NameValueCollection, ByVal vault As MFilesAPI.Vault)
        MyBase.New(view.ID)
        m_view = view
        m_iLevel = iLevel
        m_form = form
        m_vault = vault
    End Sub

    ''' <summary>
    ''' The folder names are sorted with the level's own expression before the listing is built.
    ''' bMoreResultsAvailable is left as the caller passed it.
    ''' </summary>
    Public Overrides Function GetListing(ByRef oVault As MFilesAPI.Vault, ByRef bMoreResultsAvailable As Boolean) As CMFListing
        Dim oLevel As MFilesAPI.ExpressionEx = m_view.Levels(m_iLevel)
        Dim oFolderNameListing As MFilesAPI.FolderNameListing = FolderNameHelper.GetFolderNameListing(m_view, m_iLevel, oVault, Me)
        oFolderNameListing.SortWithExpression(oLevel.Expression)
        Return New CMFPropertyFolderListing(Me, oFolderNameListing, oLevel.Expression)
    End Function

    ''' <summary>
    ''' Builds the conditions for the folder path chosen so far. This uses the vault captured in the
    ''' constructor, not one passed in by the caller.
    ''' </summary>
    Public Overrides Function GetSearchConditions() As MFilesAPI.SearchConditions
        Return FolderNameHelper.GetFinalLevelSearchConditions(m_view, m_iLevel, Me, m_vault)
    End Function

    Public Overrides ReadOnly Property ShowBackButton() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Reads the posted field for a given level; for example, level 2 reads "hidtv2". A
    ''' NameValueCollection returns Nothing when that field was not posted.
    ''' </summary>
    Public Function GetSerializedTypedValue(ByVal iViewLevel As Integer) As String Implements CDSSerializedTypedValue.GetSerializedTypedValue
        Dim szKey As String = "hidtv" & CStr(iViewLevel)
        Return m_form(szKey)
    End Function

End Class

''' <summary>
''' Runs a full-text quick search, optionally narrowed by earlier search conditions. Objects changed
''' by later operations stay in the results even if the repeated search no longer finds them.
''' </summary>
Public Class CMFListingConditionQuickSearch
    Inherits CMFListingCondition

    Private m_szSearchString As String
    Private m_arrPreviousSearchConditions As MFilesAPI.SearchConditions
    Private m_bSearchMetadata As Boolean
    Private m_bSearchFileData As Boolean
    ''' <summary>
    ''' Holds objects reported through OnAfterObjectOperation, keyed by ObjID through ObjIDComparer.
    ''' GetListing appends these when the search result lacks them.
    ''' </summary>
    Private m_dicAdditionalObjects As New Dictionary(Of MFilesAPI.ObjID, MFilesAPI.ObjectVersion)(New ObjIDComparer())

    ''' <summary>
    ''' Without earlier conditions, an empty collection is stored, which makes GetListing use the
    ''' plain string search.
    ''' </summary>
    Public Sub New(ByRef szSearchString As String, ByVal bSearchMetadata As Boolean, ByVal bSearchFileData As Boolean)
        MyBase.New(PSEUDO_VIEW_QUICK_SEARCH)
        m_szSearchString = szSearchString
        m_arrPreviousSearchConditions = New MFilesAPI.SearchConditions
        m_bSearchMetadata = bSearchMetadata
        m_bSearchFileData = bSearchFileData
    End Sub

    Public Sub New(ByRef szSearchString As String, ByVal bSearchMetadata As Boolean, ByVal bSearchFileData As Boolean, _
                   ByVal arrPreviousSearchConditions As MFilesAPI.SearchConditions)
        MyBase.New(PSEUDO_VIEW_QUICK_SEARCH)
        m_szSearchString = szSearchString
        m_bSearchMetadata = bSearchMetadata
        m_bSearchFileData = bSearchFileData
        m_arrPreviousSearchConditions = arrPreviousSearchConditions
    End Sub

    Public Overrides Function GetListing(ByRef oVault As MFilesAPI.Vault, ByRef bMoreResultsAvailable As Boolean) As CMFListing
        Dim oObjectVersions As MFilesAPI.ObjectVersions
        Dim dicResults As Dictionary(Of MFilesAPI.ObjID, MFilesAPI.ObjectVersion)

        ' All-words matching is always set. File data and metadata are each added only when
        ' chosen, so with neither chosen only the all-words flag is passed.
        Dim eFlags As MFilesAPI.MFFullTextSearchFlags = MFilesAPI.MFFullTextSearchFlags.MFFullTextSearchFlagsTypeAllWords
        If m_bSearchFileData Then
            eFlags = eFlags Or MFilesAPI.MFFullTextSearchFlags.MFFullTextSearchFlagsLookInFileData
        End If
        If m_bSearchMetadata Then
            eFlags = eFlags Or MFilesAPI.MFFullTextSearchFlags.MFFullTextSearchFlagsLookInMetaData
        End If

        Dim oResults As MFilesAPI.ObjectSearchResults = Nothing
        Dim oSearchConditions As MFilesAPI.SearchConditions
        Dim oCondition As MFilesAPI.SearchCondition
        ' With earlier conditions, the search text becomes a "contains" condition on any field
        ' using the same flags. It is appended to the result of Clone() rather than to the stored
        ' collection, and the combined set is searched. Otherwise the string search is used
        ' directly.
        If m_arrPreviousSearchConditions.Count > 0 Then
            oCondition = New MFilesAPI.SearchCondition
            oCondition.Expression.SetAnyFieldExpression(eFlags)
            oCondition.ConditionType = MFilesAPI.MFConditionType.MFConditionTypeContains
            oCondition.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeText, m_szSearchString)
            oSearchConditions = m_arrPreviousSearchConditions.Clone()
            oSearchConditions.Add(-1, oCondition)
            oResults = oVault.ObjectSearchOperations.SearchForObjectsByConditions( _
                oSearchConditions, MFilesAPI.MFSearchFlags.MFSearchFlagNone, True)
        Else
            oResults = oVault.ObjectSearchOperations.SearchForObjectsByString(m_szSearchString, True, eFlags)
        End If

        ' The vault's truncation flag is passed back to the caller unchanged.
        bMoreResultsAvailable = oResults.MoreResults
        oObjectVersions = oResults.ObjectVersions

        dicResults = New Dictionary(Of MFilesAPI.ObjID, MFilesAPI.ObjectVersion)(New ObjIDComparer())
        Dim oAdditionalVersion As MFilesAPI.ObjectVersion
        ' The lookup dictionary is filled only when extra objects exist. Dictionary.Add throws if
        ' the search result contains the same ObjID twice.
        If m_dicAdditionalObjects.Count > 0 Then
            For Each oObjectVersion As MFilesAPI.ObjectVersion In oObjectVersions
                dicResults.Add(oObjectVersion.ObjVer.ObjID, oObjectVersion)
            Next
            ' Each remembered object missing from the new results is fetched again with the
            ' latest-version argument True and appended. Objects already found by the search are
            ' not duplicated.
            For Each kvp As KeyValuePair(Of MFilesAPI.ObjID, MFilesAPI.ObjectVersion) In m_dicAdditionalObjects
                If Not dicResults.ContainsKey(kvp.Key) Then
                    oAdditionalVersion = oVault.ObjectOperations.GetObjectInfo(kvp.Value.ObjVer, True, False)
                    oObjectVersions.Add(-1, oAdditionalVersion)
                End If
            Next
        End If

        Return New CMFObjectListing(Me, oObjectVersions)
    End Function

    ''' <summary>
    ''' An object is remembered once, under its first reported version, for any operation
    ''' AddAdditionalObject accepts.
    ''' </summary>
    Public Overrides Sub OnAfterObjectOperation(ByVal eObjOperation As CMFListingCondition.enumObjectOperation, ByVal ovAfterOperation As MFilesAPI.ObjectVersion)
        If AddAdditionalObject(eObjOperation) And Not m_dicAdditionalObjects.ContainsKey(ovAfterOperation.ObjVer.ObjID) Then
            m_dicAdditionalObjects.Add(ovAfterOperation.ObjVer.ObjID, ovAfterOperation)
        End If
        ' A deleted object is no longer listed, though it was remembered.
        If eObjOperation = enumObjectOperation.eooDelete Then m_dicAdditionalObjects.Remove(ovAfterOperation.ObjVer.ObjID)
    End Sub

    ''' <summary>
    ''' Unlike GetListing, this always appends the text condition to the earlier conditions, even
    ''' when there are none. It uses the fixed flags from GetDefaultAnyFieldConditions instead of
    ''' the user's metadata and file-data choices.
    ''' </summary>
    Public Overrides Function GetSearchConditions() As MFilesAPI.SearchConditions
        Dim oSearchConditions As MFilesAPI.SearchConditions
        Dim oCondition As New MFilesAPI.SearchCondition
        oCondition.Expression.SetAnyFieldExpression(GetDefaultAnyFieldConditions())
        oCondition.ConditionType = MFilesAPI.MFConditionType.MFConditionTypeContains
        oCondition.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeText, m_szSearchString)
        oSearchConditions = m_arrPreviousSearchConditions.Clone()
        oSearchConditions.Add(-1, oCondition)
        Return oSearchConditions
    End Function

    ''' <summary>
    ''' Every enumObjectOperation value but a delete is listed, so any other reported operation marks
    ''' the object to be kept in the results.
    ''' </summary>
    Private Function AddAdditionalObject(ByVal eObjOperation As CMFListingCondition.enumObjectOperation) As Boolean
        Dim bAdd As Boolean = False
        If eObjOperation = enumObjectOperation.eooCheckOut Or _
            eObjOperation = enumObjectOperation.eooEditProperties Or _
            eObjOperation = enumObjectOperation.eooNewDocument Or _
            eObjOperation = enumObjectOperation.eooAssignment Or _
            eObjOperation = enumObjectOperation.eooWorkflow Or _
            eObjOperation = enumObjectOperation.eooComment Or _
            eObjOperation = enumObjectOperation.eooCheckIn Or _
            eObjOperation = enumObjectOperation.eooModifyFiles Then
            bAdd = True
        End If
        Return bAdd
    End Function

    Private Shared Function GetDefaultAnyFieldConditions() As MFilesAPI.MFFullTextSearchFlags
        ' Returns a fixed flag combination stored as a literal. It does not depend on the search
        ' options of this instance.
        Return CType(805306372, MFilesAPI.MFFullTextSearchFlags)
    End Function

End Class

''' <summary>
''' Lists every object related to the stored ObjVer, with the relationships mode set to all, and
''' offers a back button.
''' </summary>
Public Class CMFListingConditionRelationships
    Inherits CMFListingCondition

    Private m_oObjVer As MFilesAPI.ObjVer

    Public Sub New(ByRef oObjVer As MFilesAPI.ObjVer)
        MyBase.New(PSEUDO_VIEW_RELATIONSHIPS)
        m_oObjVer = oObjVer
    End Sub

    Public Overrides Function GetListing(ByRef oVault As MFilesAPI.Vault, ByRef bMoreResultsAvailable As Boolean) As CMFListing
        bMoreResultsAvailable = False
        Dim oObjectVersions As MFilesAPI.ObjectVersions = oVault.ObjectOperations.GetRelationships( _
            m_oObjVer, MFilesAPI.MFRelationshipsMode.MFRelationshipsModeAll)
        Return New CMFObjectListing(Me, oObjectVersions)
    End Function

    Public Overrides Function GetListingInfo(ByRef oSession As System.Web.SessionState.HttpSessionState) As String
        Return LoadResourceString(0, 26987, False)
    End Function

    Public Overrides ReadOnly Property ShowBackButton() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <summary>
''' The stored string is treated as exported search conditions, not as free text. It is passed
''' unchanged to the vault's exported-conditions search.
''' </summary>
Public Class CMFListingConditionSearchString
    Inherits CMFListingCondition

    Private m_szSearchString As String

    Public Sub New(ByRef szSearchString As String)
        MyBase.New(PSEUDO_VIEW_SEARCH_STRING)
        m_szSearchString = szSearchString
    End Sub

    Public Overrides Function GetListing(ByRef oVault As MFilesAPI.Vault, ByRef bMoreResultsAvailable As Boolean) As CMFListing
        Dim oResults As MFilesAPI.ObjectSearchResults = _
            oVault.ObjectSearchOperations.SearchForObjectsByExportedSearchConditions(m_szSearchString, True)
        bMoreResultsAvailable = oResults.MoreResults
        Dim oObjectVersions As MFilesAPI.ObjectVersions = oResults.ObjectVersions
        Return New CMFObjectListing(Me, oObjectVersions)
    End Function

End Class

''' <summary>
''' Lists the version history of one object. Its status column shows checkout details only on the
''' row for the checked-out version.
''' </summary>
Public Class CMFListingConditionShowHistory
    Inherits CMFListingCondition

    Private m_oObjID As MFilesAPI.ObjID

    Public Sub New(ByRef oObjID As MFilesAPI.ObjID)
        MyBase.New(PSEUDO_VIEW_SHOW_HISTORY)
        m_oObjID = oObjID
    End Sub

    Public Overrides Function GetListing(ByRef oVault As MFilesAPI.Vault, ByRef bMoreResultsAvailable As Boolean) As CMFListing
        Dim oObjectVersions As MFilesAPI.ObjectVersions = oVault.ObjectOperations.GetHistory(m_oObjID)
        bMoreResultsAvailable = False
        Return New CMFObjectListing(Me, oObjectVersions)
    End Function

    Public Overrides Function GetDocumentVersionStatus(ByRef oDocVerData As MFilesAPI.ObjectVersion) As String
        Dim szStatus As String = ""
        ' For example, with CheckedOutVersion 5, the row for version 5 shows "user (host)" and the
        ' row for version 4 shows an empty status.
        If oDocVerData.CheckedOutVersion = oDocVerData.ObjVer.Version Then
            szStatus = oDocVerData.CheckedOutToUserName & " (" & oDocVerData.CheckedOutToHostName & ")"
        End If
        Return szStatus
    End Function

    Public Overrides Function GetListingInfo(ByRef oSession As System.Web.SessionState.HttpSessionState) As String
        Return LoadResourceString(0, 26120, False)
    End Function

    Public Overrides ReadOnly Property ShowBackButton() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <summary>
''' Lists the files of one multi-file document version. The version data is refreshed before each
''' listing, comparer or caption request, so all three work from current vault data.
''' </summary>
Public Class CMFListingConditionShowMFDDocumentFiles
    Inherits CMFListingCondition

    Private m_oObjVer As MFilesAPI.ObjVer
    ''' <summary>
    ''' When True, each refresh resolves to the latest version instead of the exact version first
    ''' given.
    ''' </summary>
    Private m_bShowLatest As Boolean = True
    Private m_oDocumentVersionData As MFilesAPI.ObjectVersion

    Public Sub New(ByRef oObjVer As MFilesAPI.ObjVer, ByVal bShowLatest As Boolean)
        MyBase.New(PSEUDO_VIEW_MFD_DOCUMENT_FILES)
        m_oObjVer = oObjVer
        m_bShowLatest = bShowLatest
    End Sub

    Public Overrides Function GetListing(ByRef oVault As MFilesAPI.Vault, ByRef bMoreResultsAvailable As Boolean) As CMFListing
        UpdateDocumentVersionData(oVault)
        Dim oObjectFiles As MFilesAPI.ObjectFiles = oVault.ObjectFileOperations.GetFiles(m_oObjVer)
        bMoreResultsAvailable = False
        ' The document's version data is passed together with its files, and the files enumerator
        ' is selected as the default one.
        Return New CMFObjectListing(Me, m_oDocumentVersionData, oObjectFiles, _
            CMFObjectListing.enumDefaultEnumerator.edeDocumentFilesEnumerator)
    End Function

    Public Overrides Function GetListingComparer( _
        ByRef oObjectProperties As ObjectProperties, _
        ByRef oSession As System.Web.SessionState.HttpSessionState _
        ) As CMFListingComparer
        Dim oVault As MFilesAPI.Vault = CType(oSession("oVault"), MFilesAPI.Vault)
        UpdateDocumentVersionData(oVault)
        ' Sorts files with the condition's own column and direction, using the refreshed version
        ' data.
        Return New CMFObjectFileComparer(SortedColumn, ColumnDescending(SortedColumn), _
            m_oDocumentVersionData, oSession, oObjectProperties, Me)
    End Function

    Public Overrides Function GetListingInfo(ByRef oSession As System.Web.SessionState.HttpSessionState) As String
        Dim oVault As MFilesAPI.Vault = CType(oSession("oVault"), MFilesAPI.Vault)
        UpdateDocumentVersionData(oVault)
        Return m_oDocumentVersionData.Title
    End Function

    Public Overrides ReadOnly Property ExpandMFDs() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ShowBackButton() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Replaces the stored ObjVer with the one just fetched. Once the latest version has been
    ''' resolved, GetFiles and later refreshes use that version.
    ''' </summary>
    Private Sub UpdateDocumentVersionData(ByRef oVault As MFilesAPI.Vault)
        m_oDocumentVersionData = oVault.ObjectOperations.GetObjectInfo(m_oObjVer, m_bShowLatest, False)
        m_oObjVer = m_oDocumentVersionData.ObjVer
    End Sub

End Class

''' <summary>
''' Lists the objects owned by one owner object, found by searching on the owner property of the
''' owner's object type.
''' </summary>
Public Class CMFListingConditionSubObjects
    Inherits CMFListingCondition

    Private m_oObjVerOwner As MFilesAPI.ObjVer
    Private m_iOwnerPropertyDef As Integer = -1

    ''' <summary>
    ''' The owner property is looked up once here, so the vault is queried at construction time. The
    ''' default of -1 is always overwritten when construction succeeds.
    ''' </summary>
    Public Sub New(ByVal oObjVer As MFilesAPI.ObjVer, ByVal oVault As MFilesAPI.Vault)
        MyBase.New(PSEUDO_VIEW_SUBOBJECTS)
        m_oObjVerOwner = oObjVer
        Dim oObjType As MFilesAPI.ObjType = oVault.ObjectTypeOperations.GetObjectType(m_oObjVerOwner.Type)
        m_iOwnerPropertyDef = oObjType.OwnerPropertyDef
    End Sub

    Public Overrides Function GetListing(ByRef oVault As MFilesAPI.Vault, ByRef bMoreResultsAvailable As Boolean) As CMFListing
        Dim oResults As MFilesAPI.ObjectSearchResults
        Dim oCondition As New MFilesAPI.SearchCondition
        ' Matches objects whose owner property equals the owner's ID as a lookup value. The search
        ' passes False where other searches here pass True.
        oCondition.Expression.SetPropertyValueExpression(m_iOwnerPropertyDef, _
            MFilesAPI.MFParentChildBehavior.MFParentChildBehaviorNone, Nothing)
        oCondition.ConditionType = MFilesAPI.MFConditionType.MFConditionTypeEqual
        oCondition.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeLookup, m_oObjVerOwner.ID)
        oResults = oVault.ObjectSearchOperations.SearchForObjectsByCondition(oCondition, False)
        bMoreResultsAvailable = oResults.MoreResults
        Dim oObjectVersions As MFilesAPI.ObjectVersions = oResults.ObjectVersions
        Return New CMFObjectListing(Me, oObjectVersions)
    End Function

    Public Overrides Function GetListingInfo(ByRef oSession As System.Web.SessionState.HttpSessionState) As String
        Return LoadResourceString(0, IDS_WEB_OBJECT_SUBOBJECTS, False)
    End Function

    Public Overrides ReadOnly Property ShowBackButton() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

Public Class CMFListingConditionTraditionalFolder
    Inherits CMFListingCondition

    Private m_iTraditionalFolderID As Integer

    Public Sub New(ByVal iTraditionalFolderID As Integer)
        MyBase.New(PSEUDO_VIEW_TRADITIONAL_FOLDER)
        m_iTraditionalFolderID = iTraditionalFolderID
    End Sub

    ''' <summary>
    ''' Folder contents are read directly, so no further results are reported.
    ''' </summary>
    Public Overrides Function GetListing(ByRef oVault As MFilesAPI.Vault, ByRef bMoreResultsAvailable As Boolean) As CMFListing
        Dim oContents As MFilesAPI.TraditionalFolderContents = Nothing
        oContents = oVault.TraditionalFolderOperations.GetTraditionalFolderContents(m_iTraditionalFolderID)
        bMoreResultsAvailable = False
        Dim oObjectVersions As MFilesAPI.ObjectVersions = oContents.ObjectVersions
        Return New CMFObjectListing(Me, oObjectVersions)
    End Function

End Class

''' <summary>
''' Runs a stored view's search conditions with its search flags. GetSearchConditions hands out the
''' result of Clone() so follow-up searches start from this view's conditions.
''' </summary>
Public Class CMFListingConditionView
    Inherits CMFListingCondition

    Private m_oSearchConds As MFilesAPI.SearchConditions
    Private m_eSearchFlags As MFilesAPI.MFSearchFlags
    Private m_iView As Integer

    Public Sub New(ByRef oSearchConds As MFilesAPI.SearchConditions, ByVal eSearchFlags As MFilesAPI.MFSearchFlags, ByVal iView As Integer)
        ' The view ID is passed to the base, so View returns it. The local m_iView holds the same
        ' number.
        MyBase.New(iView)
        m_oSearchConds = oSearchConds
        m_eSearchFlags = eSearchFlags
        m_iView = iView
    End Sub

    Public Overrides Function GetListing(ByRef oVault As MFilesAPI.Vault, ByRef bMoreResultsAvailable As Boolean) As CMFListing
        Dim oResults As MFilesAPI.ObjectSearchResults = _
            oVault.ObjectSearchOperations.SearchForObjectsByConditions(m_oSearchConds, m_eSearchFlags, True)
        bMoreResultsAvailable = oResults.MoreResults
        Dim oObjectVersions As MFilesAPI.ObjectVersions = oResults.ObjectVersions
        Return New CMFObjectListing(Me, oObjectVersions)
    End Function

    Public Overrides Function GetSearchConditions() As MFilesAPI.SearchConditions
        Return m_oSearchConds.Clone()
    End Function

End Class
