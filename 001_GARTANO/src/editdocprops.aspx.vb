' Creates a new vault object, or edits the properties of an existing one, through the MFilesAPI
' vault kept in Session("oVault"). On the first request it builds a CMFProperties from the query
' string and stores it in the session dictionary "dicDocProps" under a fresh integer key. It then
' fills the class, workflow, single/multi-file and permission selectors. The key goes back and
' forth in a hidden properties_id field, so each postback finds the same CMFProperties. Each
' postback copies the form values back, applies a class change and any posted task, and rebuilds
' the dynamic property rows. The OK handler writes everything to the vault and sets g_iCloseWindow
' or g_iRefreshListingAndCloseWindow, while named ACLs, the custom ACL and uploaded files are
' shared through session.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.IO
Public Class editdocprops
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    ''' <summary>
    ''' Message set by button_ok_Click when a check fails, with any %s already replaced by the field
    ''' name; it stays empty when nothing failed.
    ''' </summary>
    Public g_szErr As String = ""


    ''' <summary>
    ''' Property definition IDs, compared with GetPropDefID and used in "prop_&lt;id&gt;" form field
    ''' names. PROPERTY_CLASS (100) matches the control prop_100, and PROPERTY_SINGLE_FILE (22)
    ''' matches prop_22.
    ''' </summary>
    Public Const PROPERTY_TITLE As Integer = 0
    Public Const PROPERTY_CLASS As Integer = 100
    Public Const PROPERTY_CREATED As Integer = 20
    Public Const PROPERTY_MODIFIED As Integer = 21
    Public Const PROPERTY_ADDED As Integer = 25

    ''' <summary>
    ''' PROPERTY_SINGLE_FILE, PROPERTY_WORKFLOW and PROPERTY_WORKFLOW_STATE are written into the
    ''' property values when the current version is saved. The assignment and workflow IDs here are
    ''' also left out of the dynamic rows in MFAddDynamicControls.
    ''' </summary>
    Public Const PROPERTY_SINGLE_FILE As Integer = 22
    Public Const PROPERTY_ASSIGNMENT_DESCRIPTION As Integer = 41
    Public Const PROPERTY_DEADLINE As Integer = 42
    Public Const PROPERTY_MONITORED_BY As Integer = 43
    Public Const PROPERTY_ASSIGNED_TO As Integer = 44
    Public Const PROPERTY_MARKED_AS_COMPLETED_BY As Integer = 45
    Public Const PROPERTY_WORKFLOW As Integer = 38
    Public Const PROPERTY_WORKFLOW_STATE As Integer = 39

    Public Const PROPERTY_COLLECTION_MEMBERS_DOCUMENTS As Integer = 46
    Public Const PROPERTY_COLLECTION_MEMBERS_COLLECTIONS As Integer = 47

    Public Const VALUE_LIST_CLASSES As Integer = 0

    ''' <summary>
    ''' Set to 1 after a successful create or a cancel. MFLoadPermissions, which runs in PreRender
    ''' after the click handlers, skips filling the permission list when either flag is non-zero.
    ''' </summary>
    Public g_iCloseWindow As Integer = 0
    Public g_iRefreshListingAndCloseWindow As Integer = 0

    ''' <summary>
    ''' Key of this page's entry in Session("dicDocProps"). It stays -1 until SetDocProps runs on a
    ''' first load, or until Page_Load reads the hidden properties_id field on a postback.
    ''' </summary>
    Public g_iPropsID As Integer = -1

    Protected WithEvents formi As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents literal_doc_class As System.Web.UI.WebControls.Literal
    ''' <summary>
    ''' The ID follows the "prop_" &amp; PROPERTY_CLASS pattern, so its posted value is parsed by
    ''' MFStorePropertiesFromForm and read directly in Page_Load.
    ''' </summary>
    Protected WithEvents prop_100 As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Single/multi-file selector whose item values are 0 for multi-file and 1 for single-file. For
    ''' objects that are not documents it has no items.
    ''' </summary>
    Protected WithEvents prop_22 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents m_phSourceFiles As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents literal_file_ext As System.Web.UI.WebControls.Literal
    Protected WithEvents txt_file_extension As System.Web.UI.WebControls.TextBox
    Protected WithEvents literal_hidden_properties_id As System.Web.UI.WebControls.Literal
    Protected WithEvents MFPlaceholderForProps As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents literal_permissions As System.Web.UI.WebControls.Literal
    Protected WithEvents dd_named_acl As System.Web.UI.WebControls.DropDownList
    Protected WithEvents literal_workflow As System.Web.UI.WebControls.Literal
    Protected WithEvents dd_workflow As System.Web.UI.WebControls.DropDownList
    Protected WithEvents m_cboxCheckinImmediately As System.Web.UI.WebControls.CheckBox
    Protected WithEvents button_ok As System.Web.UI.WebControls.Button
    Protected WithEvents button_cancel As System.Web.UI.WebControls.Button

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents literal_title As System.Web.UI.WebControls.Literal
    Protected WithEvents button_more_properties As System.Web.UI.WebControls.Button
    Protected WithEvents Table1 As System.Web.UI.WebControls.Table

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Public resTitle As String


    Public resSfd As String
    Public resMfd As String
    Public resChooseClass As String
    Public resMoreProperties As String
    Public resClassNotSet As String
    Public resFieldRequired As String
    Public resFieldValueInvalid As String
    Public resIllegalWorkflow As String
    Public resNewValue As String


    Public resCustom As String
    Public resCheckinImmediately As String

    ''' <summary>
    ''' Holds "disabled" when an old version is shown and is empty otherwise. It is set late in
    ''' Page_Load.
    ''' </summary>
    Public disabledMoreProperties As String = ""
    ''' <summary>
    ''' Set for old versions or read-only vault access; PreRender uses it to choose the default
    ''' button.
    ''' </summary>
    Private m_bReadOnly As Boolean = False

    ''' <summary>
    ''' ViewState flag, so the extra hidden-class item is added to prop_100 only once. The items of
    ''' prop_100 survive postbacks in its own view state, and adding the item again would duplicate
    ''' it. It is reset to False on each first load.
    ''' </summary>
    Private Property HiddenClassAvailable() As Boolean
        Get
            Return Me.ViewState("HiddenClassAvailable")
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("HiddenClassAvailable") = Value
        End Set
    End Property

    ''' <summary>
    ''' Records the ID of the hidden class item added to prop_100; it is reset to -1 on each first
    ''' load.
    ''' </summary>
    Private Property HiddenClassID() As Integer
        Get
            Return Me.ViewState("HiddenClassID")
        End Get
        Set(ByVal Value As Integer)
            Me.ViewState("HiddenClassID") = Value
        End Set
    End Property

    ''' <summary>
    ''' Same once-only guard as HiddenClassAvailable, used for the item that marks a deleted class.
    ''' </summary>
    Private Property DeletedClassAvailable() As Boolean
        Get
            Return Me.ViewState("DeletedClassAvailable")
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("DeletedClassAvailable") = Value
        End Set
    End Property

    Private Property DeletedClassID() As Integer
        Get
            Return Me.ViewState("DeletedClassID")
        End Get
        Set(ByVal Value As Integer)
            Me.ViewState("DeletedClassID") = Value
        End Set
    End Property

    ''' <summary>
    ''' Takes the next number from the session counter and stores oProps under its string form. A
    ''' missing counter converts to 0, so the first key is "1"; for example, a counter of 4 gives
    ''' key "5". Each first load gets its own key, so separate windows keep separate property sets.
    ''' Session("dicDocProps") must already hold a dictionary.
    ''' </summary>
    Private Sub SetDocProps(ByRef oProps As CMFProperties)
        ' Lisätty dictionarystä dictionaryyn siirsessä.
        Dim iNewIndex As Integer = CInt(Session("iDocPropsNum")) + 1
        Session("iDocPropsNum") = iNewIndex
        CType(Session("dicDocProps"), Helper.MFDictionary).Add(CStr(iNewIndex), oProps)
        g_iPropsID = iNewIndex
    End Sub

    ''' <summary>
    ''' Looks the property set up by CStr(g_iPropsID). Every method below depends on it, so
    ''' g_iPropsID must be set before any of them run; Page_Load sets it first in both branches.
    ''' </summary>
    Private Function GetDocProps() As CMFProperties
        ' Uusi lisätty
        Return CType(CType(Session("dicDocProps"), Helper.MFDictionary)(CStr(g_iPropsID)), CMFProperties)
    End Function

    ''' <summary>
    ''' First load: build the property set and fill the selectors. Postback: recover the key, copy
    ''' the form values in and apply a class change. Then, in both cases: title, extension, class
    ''' list, tasks, source files and the dynamic rows, in that order.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Expires = -200000    ' Disable page caching

        ' Runs before anything reads the session vault or the property dictionary.
        VerifyLoggedOn(Response, Session)

        ' Runs on every request because the res* fields are plain instance fields and start empty
        ' each time; MFCreateMfdSfdSelector needs resSfd and resMfd.
        MFLoadResources()

        If Not IsPostBack Then
            ' The value goes through CBool, so "True", "False" or a number are accepted, and other
            ' text throws.
            Dim szKeepUploadedFiles As String = Request.QueryString("keepuploadedfiles")
            Dim bKeepUploadedFiles As Boolean = False
            If Not IsNothing(szKeepUploadedFiles) Then
                bKeepUploadedFiles = CBool(szKeepUploadedFiles)
            End If

            If Not bKeepUploadedFiles Then
                ' Cleanup old uploadedfiles if not needed.
                ' Used when coming back from FT-Upload window
                UploadedFiles.Clear()
            End If
            ' Clears the once-only class item flags, since a first load starts with fresh dropdown
            ' items.
            HiddenClassAvailable = False
            HiddenClassID = -1
            DeletedClassAvailable = False
            DeletedClassID = -1

            ' The call order matters. The property set must exist before the others call
            ' GetDocProps, and dd_workflow is filled before MFLoadAllClasses, which may call
            ' ChangeClass with it.
            MFLoadInitialProperties(Request, Session("oVault"))
            MFLoadNamedACLs()
            MFLoadWorkflow(dd_workflow)
            MFLoadAllClasses(prop_100)
            MFCreateMfdSfdSelector(prop_22, Session("oVault"))
            ' Check-in defaults to on when files were uploaded or when the object is not a
            ' document.
            If UploadedFiles.Count > 0 Or Not GetDocProps().IsObjectTypeDocument() Then
                m_cboxCheckinImmediately.Checked = True
            End If
        Else
            ' The hidden field written by MFCreateHiddenControlForPropertiesID is converted
            ' implicitly to Integer. This has to happen before any GetDocProps call.
            g_iPropsID = Request.Form("properties_id")
            ' The comparison is made before MFStorePropertiesFromForm copies this postback's
            ' values in, so it compares the posted class with the class held from the previous
            ' request.
            Dim bClassChanged As Boolean = MFCheckIfClassChanged(Request.Form("prop_" & PROPERTY_CLASS))

            MFStorePropertiesFromForm(Request, Session("oVault"))
            If bClassChanged Then
                Dim iClassID As Integer = CInt(Request.Form(("prop_" & PROPERTY_CLASS)))
                ' ChangeClass runs after the other posted values are stored and receives
                ' dd_workflow along with the vault.
                GetDocProps().ChangeClass(iClassID, Session("oVault"), dd_workflow)
            End If
        End If

        Dim oClass As CMFClass
        ' The title comes from a resource string: the new-document title for documents, or a
        ' generic string plus the singular object type name otherwise. For an existing object, a
        ' different prefix plus the object's title replaces it and the check-in option is hidden.
        If GetDocProps().IsObjectTypeDocument Then
            resTitle = LoadResourceString(0, IDS_WEB_BTNTITLE_NEW_DOCUMENT, False)
        Else
            Dim szSingularObjectType As String = GetDocProps().GetSingularObjectTypeName()
            resTitle = LoadResourceString(0, 27042, False) & " - " & szSingularObjectType
        End If
        If Not GetDocProps().IsNewDocument Then
            resTitle = LoadResourceString(0, 26148, False) & " - " & GetDocProps().GetTitle()
            m_cboxCheckinImmediately.Visible = False
        End If

        ' The extension box is shown only for single-file documents and is filled from the stored
        ' extension.
        If Not GetDocProps().IsSingleFile Then
            txt_file_extension.Visible = False
            literal_file_ext.Visible = False
        Else
            txt_file_extension.Visible = True
            txt_file_extension.Text = GetDocProps().GetSfdExtension()
            literal_file_ext.Visible = True
        End If

        ' When uploads are present, the extension comes from the uploaded file (see
        ' MFCreateMfdSfdSelector) and stays locked.
        If UploadedFiles.Count > 0 Then
            ' Disable file extension change when file is uploading.
            txt_file_extension.Enabled = False
        End If

        ' Rewritten on every request so that the key survives the next postback as well.
        MFCreateHiddenControlForPropertiesID()

        oClass = GetDocProps().GetClass()
        If (oClass.Hidden And Not oClass.ID = -1) Then
            If Not HiddenClassAvailable Then
                prop_100.Items.Add(New ListItem(LoadResourceString(0, IDS_WEB_VALUE_LIST_ITEM_HIDDEN, False), oClass.ID))
                HiddenClassAvailable = True
                HiddenClassID = oClass.ID
            End If
        Else
            If (oClass.Deleted And Not oClass.ID = -1) Then
                ' Deleted but not hidden. At this stage we already no for certain that this class is set for this property.
                ' When we load all the available classes, we do not fetch any deleted classes. This allows us to change
                ' the class for a property on-line while we can still inform the user that this class has been deleted.
                If Not DeletedClassAvailable Then
                    Dim szSuffix As String = LoadResourceString(0, IDS_DELETED, False)
                    Dim szName As String = oClass.Name & " " & szSuffix
                    prop_100.Items.Add(New ListItem(szName, oClass.ID))
                    DeletedClassAvailable = True
                    DeletedClassID = oClass.ID
                End If
            End If
        End If
        ' Selects the object's current class, including an extra hidden or deleted item added just
        ' above.
        prop_100.SelectedValue = oClass.ID

        ' Tasks posted by the page (add or remove a property or field, refresh, filter, new
        ' value-list item) are applied before MFAddDynamicControls renders the rows, so the rows
        ' reflect the change. A missing or unknown task matches no case.
        MFCheckTask(Request.Form("task"), Request.Form("taskparam"), Request.Form("taskparam2"), Request.Form("taskparam3"), Session("oVault"))
        MFLoadSourceFiles()
        MFAddDynamicControls(MFPlaceholderForProps, Session("oVault"))

        If GetDocProps().OldVersion Then
            disabledMoreProperties = "disabled"
        End If

        If (GetDocProps().OldVersion Or GetDocProps().GetVault().ReadOnlyAccess) Then
            m_bReadOnly = True
        End If
    End Sub

    ''' <summary>
    ''' Permissions are filled here, not in Page_Load, so the list reflects the click handlers and
    ''' SelectedPermissionChanged, which run after Load. Read-only pages make Cancel the default
    ''' button instead of OK.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        MFLoadPermissions(dd_named_acl)

        If Me.m_bReadOnly = False Then
            formi.DefaultButton = "button_ok"
            formi.DefaultFocus = "button_ok"
        Else
            formi.DefaultButton = "button_cancel"
            formi.DefaultFocus = "button_cancel"

        End If
    End Sub

    ''' <summary>
    ''' Fills control captions and the res* message fields from resource strings on every request.
    ''' </summary>
    Public Sub MFLoadResources()
        literal_doc_class.Text = LoadResourceString(0, 26149, False)
        literal_file_ext.Text = LoadResourceString(0, 26153, False)
        literal_permissions.Text = LoadResourceString(0, 26170, False)
        literal_workflow.Text = LoadResourceString(0, 27043, False)

        button_cancel.Text = LoadResourceString(0, IDS_WEB_BTNTITLE_CANCEL, False)
        button_ok.Text = LoadResourceString(0, IDS_WEB_BTNTITLE_OK, False)

        resSfd = LoadResourceString(0, 26152, False)
        resMfd = LoadResourceString(0, 26151, False)
        resChooseClass = LoadResourceString(0, 26150, False)
        resMoreProperties = LoadResourceString(0, 26155, False)
        resClassNotSet = LoadResourceString(0, 26156, False)
        resFieldRequired = LoadResourceString(0, 26157, False)
        resFieldValueInvalid = LoadResourceString(0, 26158, False)
        resIllegalWorkflow = LoadResourceString(0, 27048, False)
        resNewValue = LoadResourceString(0, 26161, False)
        resCustom = LoadResourceString(0, IDS_WEB_LISITEM_CUSTOM, False)
        m_cboxCheckinImmediately.Text = LoadResourceString(0, IDS_WEB_BTNTITLE_CHECKIN_IMMEDIATELY, False)
    End Sub

    Private Sub MFCreateHiddenControlForPropertiesID()
        Dim szOutput As String
        szOutput = "<input type='hidden' name='properties_id' value='" & g_iPropsID & "'>"
        literal_hidden_properties_id.Text = szOutput
    End Sub

    ''' <summary>
    ''' Returns True only when a non-empty posted class differs from the stored one. A missing field
    ''' compares equal to "" in VB, so it returns False. For example, posted "5" with a stored class
    ''' of 3 gives True.
    ''' </summary>
    Public Function MFCheckIfClassChanged(ByVal szClassFromRequest As String) As Boolean
        Dim bClassChanged As Boolean = False
        If szClassFromRequest <> "" Then
            Dim iClassID As Integer = CInt(szClassFromRequest)
            If iClassID <> GetDocProps().GetClassID() Then
                bClassChanged = True
            End If
        End If
        Return bClassChanged
    End Function

    ''' <summary>
    ''' szTaskParam is a property definition ID, except for "addvaluetovaluelist", where it is a
    ''' value list ID and szTaskParam2 is the new item's name. "removefield" passes szTaskParam2 as
    ''' the field index, and "setfilterstring" passes szTaskParam3 as the filter text.
    ''' </summary>
    Private Sub MFCheckTask(ByVal szTask As String, ByVal szTaskParam As String, ByVal szTaskParam2 As String, ByVal szTaskParam3 As String, ByRef oVault As MFilesAPI.Vault)
        Select Case szTask
            Case "addproperty"
                GetDocProps().AddNewProperty(CInt(szTaskParam), oVault)
            Case "morefields"
                Dim oPropMSLookup As CMFPropertyMultiSelectLookup
                ' The cast assumes the property is a multi-select lookup; any other type throws
                ' InvalidCastException.
                oPropMSLookup = CType(GetDocProps().GetProperty(CInt(szTaskParam)), CMFPropertyMultiSelectLookup)
                oPropMSLookup.AddMoreFields()
            Case "removeproperty"
                GetDocProps().RemoveProperty(CInt(szTaskParam))
            Case "removefield"
                Dim oPropMSLookup As CMFPropertyMultiSelectLookup
                oPropMSLookup = CType(GetDocProps().GetProperty(CInt(szTaskParam)), CMFPropertyMultiSelectLookup)
                oPropMSLookup.RemoveField(CInt(szTaskParam2))
            Case "refreshlist"
                Dim oProp As CMFProperty
                oProp = GetDocProps().GetProperty(CInt(szTaskParam))
                If TypeOf oProp Is CMFPropertyLookup Then
                    Dim oPropL As CMFPropertyLookup
                    oPropL = CType(oProp, CMFPropertyLookup)
                    oPropL.SetRefreshFlag()
                ElseIf TypeOf oProp Is CMFPropertyMultiSelectLookup Then
                    Dim oPropL As CMFPropertyMultiSelectLookup
                    oPropL = CType(oProp, CMFPropertyMultiSelectLookup)
                    oPropL.SetRefreshFlag()
                End If
            Case "addvaluetovaluelist"
                ' The new item has no owner and no parent, and is added straight to the vault
                ' under the value list given by szTaskParam.
                Dim oValueListItem As New MFilesAPI.ValueListItem
                oValueListItem.HasOwner = False
                oValueListItem.HasParent = False
                oValueListItem.Name = szTaskParam2
                oValueListItem.ValueListID = CInt(szTaskParam)
                oVault.ValueListItemOperations.AddValueListItem(CInt(szTaskParam), oValueListItem, False)
            Case "setfilterstring"
                Dim oProp As CMFProperty
                oProp = GetDocProps().GetProperty(CInt(szTaskParam))
                If TypeOf oProp Is CMFPropertyLookup Then
                    Dim oPropL As CMFPropertyLookup
                    oPropL = CType(oProp, CMFPropertyLookup)
                    oPropL.SetFilterString(szTaskParam3)
                ElseIf TypeOf oProp Is CMFPropertyMultiSelectLookup Then
                    Dim oPropL As CMFPropertyMultiSelectLookup
                    oPropL = CType(oProp, CMFPropertyMultiSelectLookup)
                    ' For multi-select lookups, the filter goes through the class's default
                    ' indexed property, with szTaskParam2 as its key.
                    oPropL(szTaskParam2) = szTaskParam3
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Builds a fresh table of rows on every request. Dynamically added controls must be recreated
    ''' each time, and the table has view state off, so nothing is restored from the previous
    ''' request.
    ''' </summary>
    Private Sub MFAddDynamicControls(ByRef oPlaceholder As PlaceHolder, ByRef oVault As MFilesAPI.Vault)
        Dim bIsCustomClassWithNameDefined As Boolean = False
        Dim i As Integer
        Dim oClass As CMFClass

        oClass = GetDocProps().GetClass()
        If oClass.Valid Then
            If oClass.NamePropertyDef <> MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefNameOrTitle Then
                bIsCustomClassWithNameDefined = True
            End If
        End If


        Dim oTable As New Table
        oTable.EnableViewState = False
        oTable.CellPadding = 1
        oTable.CellSpacing = 1
        Dim oRowCollection As TableRowCollection = oTable.Rows

        Dim oProps() As CMFProperty = GetDocProps().GetProperties

        Dim bEditAccess As Boolean

        For i = 0 To UBound(oProps)
            Dim oProp As CMFProperty = oProps(i)

            ' Create Dynamic elements
            ' Need to ignore all display only properties
            ' e.g. added, modified, created, deadline date field that is updated when assignment is closed etc...
            ' All display only properties have a null property update type
            If oProp.GetUpdateType() = MFilesAPI.MFUpdateType.MFUpdateTypeNone And Not oProp.GetPropDefID() = PROPERTY_CLASS And Not oProp.GetPropDefID() = PROPERTY_ASSIGNMENT_DESCRIPTION And Not oProp.GetPropDefID() = PROPERTY_DEADLINE And Not oProp.GetPropDefID() = PROPERTY_MONITORED_BY And Not oProp.GetPropDefID() = PROPERTY_ASSIGNED_TO And Not oProp.GetPropDefID() = PROPERTY_WORKFLOW And Not oProp.GetPropDefID() = PROPERTY_WORKFLOW_STATE And Not oProp.GetPropDefID() = PROPERTY_MARKED_AS_COMPLETED_BY And (Not bIsCustomClassWithNameDefined Or Not oProp.GetPropDefID() = PROPERTY_TITLE) Then

                Dim newTr As New TableRow

                ' Rows are read-only when the property has no edit access or when an old version
                ' is shown.
                bEditAccess = True
                If (oProp.EditAccess = False) Or GetDocProps().OldVersion Then
                    bEditAccess = False
                End If

                oProp.RenderControl(newTr, bEditAccess, Session("oVault"))
                oRowCollection.Add(newTr)
            End If
        Next
        MFPlaceholderForProps.Controls.Add(oTable)
    End Sub

    ''' <summary>
    ''' Both inserts go to index 0, so the multi-file item (value 0) ends up first and the
    ''' single-file item (value 1) second.
    ''' </summary>
    Private Sub MFCreateMfdSfdSelector(ByRef oRadioButtonList As System.Web.UI.WebControls.RadioButtonList, ByRef oVault As MFilesAPI.Vault)

        If GetDocProps().IsObjectTypeDocument() Then
            oRadioButtonList.Items.Insert(0, resSfd)
            oRadioButtonList.Items(0).Value = 1
            oRadioButtonList.Items.Insert(0, resMfd)
            oRadioButtonList.Items(0).Value = 0
        End If

        Dim bUploadOngoing As Boolean = False
        Dim bSelectorEnabled As Boolean = True
        ' While uploaded files are pending, the choice is made from the file count below and the
        ' selector is locked.
        If UploadedFiles.Count > 0 Then
            bUploadOngoing = True
            bSelectorEnabled = False
        End If

        ' For an existing object, the selector stays enabled only with exactly one file. With 0
        ' files it cannot become single-file, and with 3 files it is multi-file already.
        If Not GetDocProps().IsNewDocument() Then
            ' Disable selection of SFD if the doc has 0 or more than 1 files attached

            Dim oExistingDoc As MFilesAPI.ObjectVersion = oVault.ObjectOperations.GetObjectInfo(GetDocProps().GetObjVer())

            If oExistingDoc.FilesCount <> 1 Then
                ' MFD -> we cant change it.
                ' otherwise 0 files -> cant set as SFD
                bSelectorEnabled = False
            End If
        End If

        If GetDocProps().OldVersion Then
            bSelectorEnabled = False
        End If

        ' For a new document with uploads, one file makes it single-file and takes over the file's
        ' extension and title; two or more files make it multi-file.
        If bUploadOngoing And GetDocProps().IsNewDocument() And GetDocProps().IsObjectTypeDocument Then
            Select Case UploadedFiles.Count
                Case 1 ' Only 1 file, use it as the default for the sfd
                    ' Might want to do some intelligent file name detection later
                    GetDocProps().SetSingleFile(True)
                    Dim oUploadedFile As CMFUploadedFile = UploadedFiles.Item(0)
                    GetDocProps().SetSfdExtension(oUploadedFile.Extension)
                    GetDocProps().SetTitle(oUploadedFile.Title)
                Case Else ' The rest of the cases are dealt with as MFD
                    GetDocProps().SetSingleFile(False)
            End Select
        End If

        Dim iSelectedValue As Integer = 0
        If GetDocProps().IsSingleFile Then
            iSelectedValue = 1
        End If
        oRadioButtonList.SelectedValue = iSelectedValue
        oRadioButtonList.Enabled = bSelectorEnabled

        ' The extension is editable only for a checked-out current version; otherwise it is
        ' read-only with the read-only CSS class.
        If GetDocProps().CheckedOut And Not GetDocProps().OldVersion Then
            txt_file_extension.ReadOnly = False
            txt_file_extension.CssClass = "MFEditText"
        Else
            txt_file_extension.ReadOnly = True
            txt_file_extension.CssClass = "MFEditTextReadOnly"
        End If
    End Sub

    ''' <summary>
    ''' Walks every posted field by index; AllKeys(i) and Form(i) refer to the same field. Fields
    ''' containing "prop_" are routed to the matching property; txt_file_extension and dd_workflow
    ''' are stored directly; other fields are ignored.
    ''' </summary>
    Private Sub MFStorePropertiesFromForm(ByRef oRequest As System.Web.HttpRequest, ByRef oVault As MFilesAPI.Vault)
        Dim i As Integer
        For i = 0 To oRequest.Form.Count - 1
            Dim szName As String = oRequest.Form.AllKeys(i)

            Dim iStart As Integer = InStr(szName, "prop_")
            ' InStr is 1-based and returns 0 when the text is not found, so any non-zero position
            ' counts as True.
            If iStart Then ' if iStart = 0, nothing was found
                Dim iMFDValListItemID As Integer = -1
                Dim iPropDefID As Integer = -1
                Dim iPos As Integer = InStrRev(szName, "_")
                ' "prop_1020" gives iStart 1 and iPos 5, and since 5 is not greater than 5, the ID
                ' is Mid(name, 6) = 1020 with no item. "prop_1020_3" gives iPos 10, so the ID is
                ' Mid(name, 6, 4) = 1020 and the item is 3. Non-numeric parts make CInt throw.
                If iPos > (iStart + 4) Then ' "prop_" on pituus
                    iPropDefID = CInt(Mid(szName, (iStart + 5), iPos - (iStart + 5)))
                    iMFDValListItemID = CInt(Mid(szName, iPos + 1))
                Else
                    iPropDefID = CInt(Mid(szName, 5 + iStart))
                End If
                Dim szValue As String = oRequest.Form(i)

                ' Alter the value if needed, so that this change is called when the object is not a document
                If iPropDefID = PROPERTY_CLASS And szValue = "" Then
                    szValue = GetDocProps().GetClassID()
                End If
                GetDocProps().GetProperty(iPropDefID).SetValueFromForm(szValue, iMFDValListItemID)

            Else
                If szName = "txt_file_extension" Then
                    GetDocProps().SetSfdExtension(txt_file_extension.Text)
                ElseIf szName = "dd_workflow" Then
                    ' A non-numeric selection falls back to -1, the same value as the blank item.
                    Dim iWorkflowID As Integer = -1
                    If IsNumeric(dd_workflow.SelectedValue) Then
                        iWorkflowID = dd_workflow.SelectedValue
                    End If
                    GetDocProps().SetWorkflowID(iWorkflowID)
                End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' A non-empty "objver" in the query string means an existing object, deserialized from its
    ''' serialized byte form. Otherwise a new object of type "objecttypeid" is created, defaulting
    ''' to 0 when the parameter is absent. Either way the result is stored through SetDocProps.
    ''' </summary>
    Private Sub MFLoadInitialProperties(ByRef oRequest As System.Web.HttpRequest, ByRef oVault As MFilesAPI.Vault)
        Dim oProps As CMFProperties

        oProps = New CMFProperties(Session)

        If oRequest.QueryString("objver") <> "" Then
            ' Editing existing document
            Dim oObjVer As New MFilesAPI.ObjVer
            oObjVer.Unserialize(UnserializeByteArray((Request.QueryString("objver"))))
            oProps.InitExistingDoc(oObjVer, oVault)
        Else
            Dim iObjectTypeID As Integer = 0
            If Not IsNothing(oRequest.QueryString("objecttypeid")) Then
                iObjectTypeID = CInt(oRequest.QueryString("objecttypeid"))
            End If
            oProps.InitNewDoc(iObjectTypeID, oVault)
        End If
        SetDocProps(oProps)
    End Sub


    ''' <summary>
    ''' Keeps an ID-to-NamedACL dictionary in session so SelectedPermissionChanged can resolve a
    ''' chosen ID on later postbacks. Add throws if two ACLs share an ID.
    ''' </summary>
    Private Sub MFLoadNamedACLs()
        Dim oVault As MFilesAPI.Vault = Session("oVault")

        Dim oNamedAcls As MFilesAPI.NamedACLs
        oNamedAcls = oVault.NamedACLOperations.GetNamedACLs()

        Dim oDicNamedAcls As New Dictionary(Of Integer, MFilesAPI.NamedACL)

        Dim oNamedAcl As MFilesAPI.NamedACL
        For Each oNamedAcl In oNamedAcls
            oDicNamedAcls.Add(oNamedAcl.ID, oNamedAcl) ' AccessControlList not accessible here! 
        Next

        NamedACLs = oDicNamedAcls

        ' also set into documentproperties
        GetDocProps().NamedACLs = oNamedAcls
    End Sub

    ''' <summary>
    ''' Rebuilt from scratch on each request, with a blank item (value "") first. A "custom" item is
    ''' added and selected only when the permissions are custom on a named ACL base, and that custom
    ''' ACL goes to session. Then every named ACL is added, and a named ACL base that is not custom
    ''' is selected. Once a close flag is set, only the blank item remains.
    ''' </summary>
    Private Sub MFLoadPermissions(ByRef ctrlDropDown As DropDownList)
        ctrlDropDown.Items.Clear()
        ctrlDropDown.Items.Add(New ListItem("", ""))

        Dim bBasedOnNamedACLFound As Boolean = False
        Dim bBasedOnCustomPermissions As Boolean = False
        Dim iBasedOnNamedACLId As Integer = -1

        Dim oCustomAcl As MFilesAPI.AccessControlList = Nothing

        If Me.g_iCloseWindow = 0 And Me.g_iRefreshListingAndCloseWindow = 0 Then
            oCustomAcl = GetDocProps().GetPermission(bBasedOnNamedACLFound, bBasedOnCustomPermissions, iBasedOnNamedACLId)

            If bBasedOnNamedACLFound And bBasedOnCustomPermissions Then
                ' Custom permissions based on custom template. The current user does not have
                ' rights to see the custom template, but the custom template has been applied
                ' to the document.

                Dim szItemName As String = LoadResourceString(0, IDS_WEB_LISITEM_CUSTOM, False)

                ctrlDropDown.Items.Add(New ListItem(szItemName, "custom"))
                ctrlDropDown.SelectedValue = "custom"

                If IsNothing(oCustomAcl) Then
                    Err.Raise(514, Me, "The custom acl is not available.")
                End If
                Me.CustomACL = oCustomAcl
            End If


            For Each oKVP As KeyValuePair(Of Integer, MFilesAPI.NamedACL) In NamedACLs
                Dim oNamedAcl As MFilesAPI.NamedACL
                Dim szName As String
                Dim iNamedAclID As Integer

                oNamedAcl = oKVP.Value
                szName = oNamedAcl.Name
                iNamedAclID = oNamedAcl.ID

                ctrlDropDown.Items.Add(New ListItem(szName, iNamedAclID))
            Next

            If bBasedOnNamedACLFound And Not bBasedOnCustomPermissions Then
                ' Now the executing user has rights to see the template used to set permissions.
                ' Choose the template as default.
                ctrlDropDown.SelectedValue = iBasedOnNamedACLId
            End If
        End If ' Closewindow

    End Sub

    ''' <summary>
    ''' The list is filled even for existing objects, where it is only hidden. A blank item with
    ''' value -1 comes first, and the current workflow ID is selected.
    ''' </summary>
    Private Sub MFLoadWorkflow(ByRef ctrlDropDown As DropDownList)
        If Not GetDocProps().IsNewDocument() Then
            ctrlDropDown.Visible = False
            literal_workflow.Visible = False
        End If

        Dim oVault As MFilesAPI.Vault = Session("oVault")
        Dim oValueList As MFilesAPI.ValueListItems = oVault.WorkflowOperations.GetWorkflowsAsValueListItems(False)

        ctrlDropDown.Items.Add(New ListItem("", -1))

        For Each oValueListItem As MFilesAPI.ValueListItem In oValueList
            Dim szName As String = oValueListItem.Name
            Dim iID As Integer = oValueListItem.ID

            ctrlDropDown.Items.Add(New ListItem(szName, iID))
        Next
        ctrlDropDown.SelectedValue = GetDocProps().GetWorkflowID()

    End Sub


    ''' <summary>
    ''' Documents and collections get class groups as well as classes; other object types get a flat
    ''' class list. For a new object with several classes, "choose class" (-1) and a blank item come
    ''' first. Each sorted group header (value "") is followed by its member classes indented with a
    ''' space, with separators between groups. Classes in no group follow after one separator.
    ''' </summary>
    Private Sub MFLoadAllClasses(ByRef ctrlDropDown As DropDownList)
        Dim oVault As MFilesAPI.Vault = Session("oVault")

        Dim oClasses As MFilesAPI.ObjectClasses = Nothing
        Const cszClassGroupPrefix As String = " "
        Const cSeparator As String = ""
        Dim oClassGroups As MFilesAPI.ClassGroups = Nothing

        If GetDocProps().GetObjVer().Type = MFilesAPI.MFBuiltInObjectType.MFBuiltInObjectTypeDocument Or GetDocProps().GetObjVer().Type = MFilesAPI.MFBuiltInObjectType.MFBuiltInObjectTypeDocumentCollection Then
            oClasses = oVault.ClassOperations.GetObjectClasses(GetDocProps().GetObjVer().Type)
            oClassGroups = oVault.ClassGroupOperations.GetClassGroups(GetDocProps().GetObjVer().Type)
        Else
            oClasses = oVault.ClassOperations.GetObjectClasses(GetDocProps().GetObjVer().Type)
        End If

        Dim aryClassGroups() As Object = Nothing ' Java needs weak typing for proper casting:
        If Not IsNothing(oClassGroups) Then
            ' Create an array object for sortibility. { MFDocClassGroupComparer }
            Dim aryTypedClassGroups(oClassGroups.Count - 1) As MFilesAPI.ClassGroup
            Dim i As Integer = 0
            For Each oClassGroup As MFilesAPI.ClassGroup In oClassGroups
                aryTypedClassGroups(i) = oClassGroup
                i += 1
            Next
            aryClassGroups = aryTypedClassGroups
        End If

        If Not IsNothing(aryClassGroups) Then
            Dim oComparer As New MFDocClassGroupComparer
            Array.Sort(aryClassGroups, 0, UBound(aryClassGroups) + 1, oComparer)
        End If

        ' <option value="-1">Choose class...</option>
        If GetDocProps().IsNewDocument And oClasses.Count > 1 Then
            ctrlDropDown.Items.Add(New ListItem(resChooseClass, -1))
            ctrlDropDown.Items.Add(New ListItem("", ""))
        End If

        Dim iGroup As Integer
        ' Add to dictionary, delete from dictionary
        Dim dicTempClasses As New Helper.MFDictionary
        Dim iClassID As Integer
        ' Fill dictionary
        iGroup = 0
        For Each oClass As MFilesAPI.ObjectClass In oClasses
            dicTempClasses.Add(CStr(oClass.ID), oClass.ID)
        Next

        Dim bObjectAdded As Boolean = False
        ' Fill list
        If Not IsNothing(aryClassGroups) Then
            For iGroup = 0 To UBound(aryClassGroups)
                Dim szGroupName As String = aryClassGroups(iGroup).Name

                ctrlDropDown.Items.Add(New ListItem(szGroupName, ""))
                bObjectAdded = True

                Dim oClassGroupMemberIDs As MFilesAPI.IDs = aryClassGroups(iGroup).Members
                Dim oClassGroupMemberID As Integer
                ' Group member IDs that are not in oClasses add nothing.
                For Each oClassGroupMemberID In oClassGroupMemberIDs
                    ' Löydää
                    For Each oClass As MFilesAPI.ObjectClass In oClasses
                        If oClass.ID = oClassGroupMemberID Then
                            Dim szClassName As String = cszClassGroupPrefix & oClass.Name
                            ctrlDropDown.Items.Add(New ListItem(szClassName, oClassGroupMemberID))
                            dicTempClasses.Remove(CStr(oClassGroupMemberID))
                            ' Leaves the class search after the first match and moves on to the
                            ' next member ID.
                            GoTo FoundClass
                        End If
                    Next
FoundClass:
                Next
                ' A separator goes after every group except the last.
                If iGroup <> UBound(aryClassGroups) Then ' jos ei ole viimeinen
                    ctrlDropDown.Items.Add(New ListItem(cSeparator, ""))
                End If
            Next iGroup
        End If

        Dim bEmptyOptionCreated As Boolean = False
        ' Loop every class. if it is in dictionary list, add it to list and remove from dictionary.
        For Each oClass As MFilesAPI.ObjectClass In oClasses
            iClassID = oClass.ID
            If dicTempClasses.Contains(CStr(iClassID)) Then
                ' Adds the single separator before the first ungrouped class only when at least
                ' one group header was written.
                If bEmptyOptionCreated = False And bObjectAdded = True Then
                    ' Luodaan "tyhjä" rivi
                    ctrlDropDown.Items.Add(New ListItem(cSeparator, ""))
                    bEmptyOptionCreated = True
                End If
                ctrlDropDown.Items.Add(New ListItem(cszClassGroupPrefix & oClass.Name, iClassID))
                dicTempClasses.Remove(CStr(iClassID))
            End If
        Next

        ctrlDropDown.SelectedValue = GetDocProps().GetClassID()

        ' A new object whose type has exactly one class gets it selected and applied
        ' automatically. The vault collection is 1-based, so Item(1) is that single class.
        If oClasses.Count = 1 And GetDocProps().GetClassID = -1 And GetDocProps().IsNewDocument() Then
            ctrlDropDown.SelectedValue = oClasses.Item(1).ID()
            GetDocProps().ChangeClass(oClasses.Item(1).ID(), oVault, dd_workflow)
        End If

        If GetDocProps().OldVersion Then
            ctrlDropDown.Enabled = False
        End If


    End Sub

    ''' <summary>
    ''' Only for a new object with uploads: the file-type controls are hidden and replaced by a
    ''' label plus one div per uploaded file name. The placeholder is cleared first so repeated
    ''' postbacks do not duplicate entries.
    ''' </summary>
    Private Sub MFLoadSourceFiles()
        If UploadedFiles.Count > 0 And GetDocProps().IsNewDocument Then

            m_phSourceFiles.Visible = True
            prop_22.Visible = False
            literal_file_ext.Visible = False
            txt_file_extension.Visible = False
            m_phSourceFiles.Controls.Clear()

            Dim oLabel As New Label
            oLabel.Text = LoadResourceString(0, IDS_WEB_TITLE_SOURCE_FILES, False)
            oLabel.CssClass = "MFText"
            m_phSourceFiles.Controls.Add(oLabel)

            ' Add the controls
            For i As Integer = 0 To UploadedFiles.Count - 1
                Dim oUploadedFile As CMFUploadedFile = UploadedFiles.Item(i)
                Dim oLabelFile As New Label
                oLabelFile.Text = oUploadedFile.FileName
                oLabelFile.CssClass = "MFText"

                Dim oPlaceholder As New System.Web.UI.HtmlControls.HtmlGenericControl
                oPlaceholder.TagName = "div"
                oPlaceholder.Attributes.Add("class", "MFEditSourceFile")
                oPlaceholder.EnableViewState = False
                oPlaceholder.Controls.Add(oLabelFile)

                m_phSourceFiles.Controls.Add(oPlaceholder)
            Next

        End If
    End Sub

    ''' <summary>
    ''' The checks run in order: class set, required fields, valid values, permissions. The first
    ''' failure sets g_szErr and returns, leaving the session entry in place for another try. For
    ''' example, a required-field text containing %s gets the failing field's name in its place.
    ''' </summary>
    Private Sub button_ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button_ok.Click
        Dim oVault As MFilesAPI.Vault = Session("oVault")
        If GetDocProps().GetClassID() = -1 Then
            g_szErr = resClassNotSet
            Return
        End If

        Dim bIsNew As Boolean
        Dim szNotValidName As String = ""

        If Not GetDocProps().ValidateRequired(szNotValidName) Then
            g_szErr = resFieldRequired
            g_szErr = Replace(g_szErr, "%s", szNotValidName)
            Return
        End If

        If Not GetDocProps().ValidateValues(szNotValidName) Then
            g_szErr = resFieldValueInvalid
            g_szErr = Replace(g_szErr, "%s", szNotValidName)
            Return
        End If

        Dim bBasedOnNamedACLFound As Boolean = False
        Dim bBasedOnCustomPermissions As Boolean = False
        Dim iBasedOnNamedACLId As Integer = -1

        Dim oAcl As MFilesAPI.AccessControlList
        oAcl = GetDocProps().GetPermission(bBasedOnNamedACLFound, bBasedOnCustomPermissions, iBasedOnNamedACLId)

        ' The same resource string as the permissions label names the missing field.
        If bBasedOnNamedACLFound = False Then
            g_szErr = resFieldRequired
            g_szErr = Replace(g_szErr, "%s", LoadResourceString(0, 26170, False))
            Return
        End If

        Dim oVaultClientProperties As MFilesAPI.PropertyValues = GetDocProps().GetClientPropertyValues()
        bIsNew = GetDocProps().IsNewDocument()

        Dim oObjectVersionAndProperties As MFilesAPI.ObjectVersionAndProperties = Nothing

        If bIsNew Then
            Dim bIsSingleFile As Boolean = GetDocProps().IsSingleFile()
            Dim oSourceObjectFiles As New MFilesAPI.SourceObjectFiles
            Dim iObjectType As Integer = GetDocProps().GetObjVer().Type
            ' The object is created with no source files and the chosen ACL; the files are added
            ' to the returned version afterwards.
            oObjectVersionAndProperties = oVault.ObjectOperations.CreateNewObjectEx(iObjectType, oVaultClientProperties, oSourceObjectFiles, False, False, oAcl)
            If bIsSingleFile = True Then
                Dim szSourcePath As String = ""
                ' The source path is filled only when exactly one file was uploaded; otherwise the
                ' file is added with an empty source path.
                If UploadedFiles.Count = 1 Then
                    szSourcePath = UploadedFiles.Item(0).SourcePath
                End If
                Dim oFileVer As MFilesAPI.FileVer = oVault.ObjectFileOperations.AddFile(oObjectVersionAndProperties.ObjVer, GetDocProps().GetTitle, GetDocProps().GetSfdExtension, szSourcePath)
                oVault.ObjectOperations.SetSingleFileObject(oObjectVersionAndProperties.ObjVer, True)
            Else
                Dim i As Integer
                For i = 0 To UploadedFiles.Count - 1
                    Dim oUploadedFile As CMFUploadedFile
                    Dim oFileVer As MFilesAPI.FileVer
                    oUploadedFile = UploadedFiles.Item(i)
                    oFileVer = oVault.ObjectFileOperations.AddFile(oObjectVersionAndProperties.ObjVer, oUploadedFile.Title, oUploadedFile.Extension, oUploadedFile.SourcePath)
                Next
            End If
            ' A named ACL that is not custom is applied after creation as well, by ID, through
            ' ChangePermissionsToNamedACL.
            If bBasedOnNamedACLFound = True And bBasedOnCustomPermissions = False Then
                oVault.ObjectOperations.ChangePermissionsToNamedACL(oObjectVersionAndProperties.ObjVer, iBasedOnNamedACLId, True)
            End If

            Dim oWorkflowState As MFilesAPI.ObjectVersionWorkflowState = Nothing
            oWorkflowState = GetDocProps().GetWorkflow()

            ' The workflow call returns a newer version, so later calls use its ObjVer.
            oObjectVersionAndProperties = oVault.ObjectPropertyOperations.SetWorkflowState(oObjectVersionAndProperties.ObjVer, oWorkflowState)

            ' The check-in box is hidden for existing objects in Page_Load, so only new objects
            ' can be checked in here.
            If m_cboxCheckinImmediately.Visible = True Then
                If m_cboxCheckinImmediately.Checked = True Then
                    Dim oObjectVersion As MFilesAPI.ObjectVersion
                    oObjectVersion = oVault.ObjectOperations.CheckIn(oObjectVersionAndProperties.ObjVer)
                End If
            End If
            g_iCloseWindow = 1
        Else
            If Not GetDocProps().OldVersion Then
                ' Add SFD state.. it may have been changed.
                ' Check old version
                Dim oPropertyValueSFDInfo As New MFilesAPI.PropertyValue
                ' The single-file flag is put first in the property values, since it may have
                ' changed on this page.
                oPropertyValueSFDInfo.PropertyDef = PROPERTY_SINGLE_FILE
                oPropertyValueSFDInfo.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeBoolean, GetDocProps().IsSingleFile)
                oVaultClientProperties.Add(0, oPropertyValueSFDInfo)

                ' Lisätään worfklow, State ja deadline

                Dim oWorkflowState As MFilesAPI.ObjectVersionWorkflowState = Nothing
                oWorkflowState = GetDocProps().GetWorkflow()

                Dim oPropertyValueWorkflow As MFilesAPI.PropertyValue = Nothing
                Dim bWorkflowDefined As Boolean

                ' A failed search is treated as "not present".
                Try
                    oPropertyValueWorkflow = oVaultClientProperties.SearchForProperty(PROPERTY_WORKFLOW)
                Catch oEx As Exception
                    ' NOP
                End Try

                ' When the workflow is NULL, an existing workflow property value is left
                ' unchanged. When it is set, the value is added if missing and then overwritten.
                bWorkflowDefined = Not oWorkflowState.Workflow.TypedValue.IsNULL
                If IsNothing(oPropertyValueWorkflow) = True And bWorkflowDefined = True Then
                    oPropertyValueWorkflow = New MFilesAPI.PropertyValue
                    oVaultClientProperties.Add(0, oPropertyValueWorkflow)
                End If
                If Not IsNothing(oPropertyValueWorkflow) = True And bWorkflowDefined = True Then
                    oPropertyValueWorkflow.PropertyDef = PROPERTY_WORKFLOW
                    oPropertyValueWorkflow.TypedValue = oWorkflowState.Workflow.TypedValue
                End If

                Dim oPropertyValueWorkflowState As MFilesAPI.PropertyValue = Nothing
                Dim bWorkflowStateDefined As Boolean
                Try
                    oPropertyValueWorkflowState = oVaultClientProperties.SearchForProperty(PROPERTY_WORKFLOW_STATE)
                Catch oEx As Exception
                    ' NOP
                End Try

                bWorkflowStateDefined = Not oWorkflowState.State.TypedValue.IsNULL
                If IsNothing(oPropertyValueWorkflowState) = True And bWorkflowStateDefined = True Then
                    oPropertyValueWorkflowState = New MFilesAPI.PropertyValue
                    oVaultClientProperties.Add(0, oPropertyValueWorkflowState)
                End If
                If Not IsNothing(oPropertyValueWorkflowState) = True And bWorkflowStateDefined Then
                    oPropertyValueWorkflowState.PropertyDef = PROPERTY_WORKFLOW_STATE
                    oPropertyValueWorkflowState.TypedValue = oWorkflowState.State.TypedValue
                End If

                oObjectVersionAndProperties = Nothing

                Dim oTargetObjVer As MFilesAPI.ObjVer = GetDocProps().GetObjVer()
                ' Properties are written only when something changed. The new version returned
                ' replaces oTargetObjVer, so the permission change below targets the latest
                ' version.
                If GetDocProps().PropertyValuesChanged = True Then
                    oObjectVersionAndProperties = oVault.ObjectPropertyOperations.SetAllProperties(oTargetObjVer, True, oVaultClientProperties)
                    oTargetObjVer = oObjectVersionAndProperties.ObjVer
                End If

                ' The rename happens only after SetAllProperties ran, for a checked-out
                ' single-file object. It renames the version's first file (the file collection is
                ' 1-based) to the current title and extension.
                If GetDocProps().IsSingleFile() And GetDocProps().CheckedOut And Not IsNothing(oObjectVersionAndProperties) Then
                    Dim oFileVerSFD As New MFilesAPI.FileVer
                    oFileVerSFD.ID = oObjectVersionAndProperties.VersionData.Files.Item(1).ID
                    oFileVerSFD.Version = oObjectVersionAndProperties.VersionData.Files.Item(1).Version
                    Dim szFileTitle As String = GetDocProps().GetTitle()
                    Dim szFileExtension As String = GetDocProps().GetSfdExtension()

                    oVault.ObjectFileOperations.RenameFile(oObjectVersionAndProperties.ObjVer, oFileVerSFD, szFileTitle, szFileExtension)
                End If
                If bBasedOnNamedACLFound = True And bBasedOnCustomPermissions = False Then
                    oVault.ObjectOperations.ChangePermissionsToNamedACL(oTargetObjVer, iBasedOnNamedACLId, True)
                End If

            Else
                ' An old version gets only the permission change, called with False as its last
                ' argument instead of True.
                If bBasedOnNamedACLFound = True And bBasedOnCustomPermissions = False Then
                    oVault.ObjectOperations.ChangePermissionsToNamedACL(GetDocProps().GetObjVer(), iBasedOnNamedACLId, False)
                End If
            End If
        End If

        ' New objects set only the close flag. Edits set the refresh-and-close flag and, when the
        ' edited object's info can be fetched, notify the current listing condition. A
        ' COMException while fetching skips the notification.
        If bIsNew Then
            g_iCloseWindow = 1
        Else
            g_iRefreshListingAndCloseWindow = 1

            ' Fetch the object info to find out if it was edited

            Dim oCurrentVer As MFilesAPI.ObjVer = GetDocProps().GetObjVer()
            Dim oObjectVersion As MFilesAPI.ObjectVersion = Nothing
            Try
                oObjectVersion = oVault.ObjectOperations.GetObjectInfo(oCurrentVer, True)
            Catch ex As System.Runtime.InteropServices.COMException

            End Try
            If Not IsNothing(oObjectVersion) Then
                GetCurrentListingCondition().OnAfterObjectOperation(CMFListingCondition.enumObjectOperation.eooEditProperties, oObjectVersion)
            End If

        End If


        ' Property editing ready. Clear the session variables.
        CType(Session("dicDocProps"), Helper.MFDictionary).Remove(CStr(g_iPropsID))
        UploadedFiles.Clear()
    End Sub

    ''' <summary>
    ''' Clears pending uploads and sets the close flag; nothing is written to the vault.
    ''' </summary>
    Private Sub button_cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button_cancel.Click
        ' Property editing canceleded. Clear the possible upload files.
        ' Clear session variable.
        UploadedFiles.Clear()
        g_iCloseWindow = 1
    End Sub

    ''' <summary>
    ''' Change events are raised before button click events, so the permission set here is what
    ''' button_ok_Click reads with GetPermission. "custom" uses the session CustomACL, a number
    ''' looks up the named ACL in the session dictionary, and the blank item clears the permission.
    ''' </summary>
    Private Sub SelectedPermissionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dd_named_acl.SelectedIndexChanged
        If dd_named_acl.SelectedValue = "custom" Then
            If IsNothing(CustomACL) Then
                Err.Raise(514, Me, "Custom ACL not available.")
            End If
            GetDocProps().SetPermission(True, True, -1, CustomACL)
        ElseIf IsNumeric(dd_named_acl.SelectedValue) Then
            Dim iNamedAclId As Integer = CInt(dd_named_acl.SelectedValue)

            Dim oNamedAcl As MFilesAPI.NamedACL = NamedACLs.Item(iNamedAclId)
            If IsNothing(oNamedAcl) Then
                ' Should not happen (tm)
                Err.Raise(514, Me, "The selected Named ACL was not found from the internal storage.")
            End If

            GetDocProps().SetPermission(True, False, iNamedAclId, oNamedAcl.AccessControlList)
        Else
            GetDocProps().SetPermission(False, False, -1, Nothing)
        End If
    End Sub

#Region "Property page's own collection of uploaded files"

    ''' <summary>
    ''' Session-backed list of uploaded files shared with the upload window; it is created and
    ''' stored on first access if missing.
    ''' </summary>
    Private ReadOnly Property UploadedFiles() As CMFUploadedFiles
        Get
            Dim oCol As CMFUploadedFiles = HttpContext.Current.Session("CMFUploadedFiles")
            If IsNothing(oCol) Then
                ' This should not happen any more.
                oCol = New CMFUploadedFiles
                HttpContext.Current.Session("CMFUploadedFiles") = oCol
                oCol = HttpContext.Current.Session("CMFUploadedFiles")
            End If
            Return oCol
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Filled by MFLoadNamedACLs on first load and read by MFLoadPermissions and
    ''' SelectedPermissionChanged. Its session key does not include g_iPropsID.
    ''' </summary>
    Private Property NamedACLs() As Dictionary(Of Integer, MFilesAPI.NamedACL)
        Get
            Return Session("MFEditDocPropsNamedACLs")
        End Get

        Set(ByVal Value As Dictionary(Of Integer, MFilesAPI.NamedACL))
            Session("MFEditDocPropsNamedACLs") = Value
        End Set
    End Property

    ''' <summary>
    ''' Set by MFLoadPermissions when the object has custom permissions, and used when "custom" is
    ''' chosen in the dropdown.
    ''' </summary>
    Private Property CustomACL() As MFilesAPI.AccessControlList
        Get
            Return Session("MFEditDocPropsCustomACL")
        End Get

        Set(ByVal Value As MFilesAPI.AccessControlList)
            Session("MFEditDocPropsCustomACL") = Value
        End Set
    End Property

    Private Function GetCurrentListingCondition() As CMFListingCondition
        Return Helper.GetCurrentListingCondition(Session)
    End Function

End Class
