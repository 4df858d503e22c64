''' <summary>
''' Dialog page that shows an object version's current workflow and state in two drop-down lists
''' with a comment box, and writes the chosen values back to the vault. Page_Load decodes the object
''' version from the query string on every request, fills the lists only on the first request and
''' decides whether the page is read-only; Page_PreRender then applies that mode to the controls.
''' Changing the workflow refills the state list through PopulateStates. btnSubmit_Click builds a
''' new workflow state from the selections, saves it, notifies the current listing condition and
''' sets m_bCloseWindow. A current workflow that is missing from the vault's workflow list is kept
''' in session so that PopulateStates can add its hidden or deleted state back.
''' </summary>
Public Class objectworkflow
    Inherits System.Web.UI.Page

    Public Const PROPERTY_WORKFLOW As Integer = 38
    Public Const PROPERTY_STATE As Integer = 39
    Public Const PROPERTY_COMMENT As Integer = 33

    ''' <summary>
    ''' Set to True only after btnSubmit_Click has saved the workflow state.
    ''' </summary>
    Public m_bCloseWindow As Boolean = False

    ''' <summary>
    ''' Decoded again from the objver query string on each request, so the postback handlers act on
    ''' the version the dialog was opened for.
    ''' </summary>
    Private m_oObjVer As New MFilesAPI.ObjVer

    ''' <summary>
    ''' Localised texts filled in Page_Load; the dialog title later gets the object's title
    ''' appended.
    ''' </summary>
    Public resDialogTitle As String
    Public resWorkflow As String
    Public resState As String
    Public resComment As String
    Public resCancel As String

    ''' <summary>
    ''' Set in Page_Load when the shown version is not the latest one for this user or the vault
    ''' allows only read access; Page_PreRender reads it.
    ''' </summary>
    Private m_bReadOnly As Boolean = False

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
        ' Add any methods required in accordance with the specific page needs to the code below.
        Response.Expires = -200000

        Helper.VerifyLoggedOn(Response, Session)

        Me.resDialogTitle = Helper.LoadResourceString(0, 27031, False)
        Me.resWorkflow = Helper.LoadResourceString(0, 27032, False)
        Me.resState = Helper.LoadResourceString(0, 27033, False)
        Me.resComment = Helper.LoadResourceString(0, 27029, False)
        Me.resCancel = Helper.LoadResourceString(0, IDS_WEB_BTNTITLE_CANCEL, False)

        btnSubmit.Text = Helper.LoadResourceString(0, IDS_WEB_BTNTITLE_OK, False)

        Dim oVault As MFilesAPI.Vault = Session("oVault")
        m_oObjVer.Unserialize(Helper.UnserializeByteArray((Request.QueryString("objver"))))

        Dim oObjectVersion As MFilesAPI.ObjectVersion = oVault.ObjectOperations.GetObjectInfo(m_oObjVer, False, False)
        Me.resDialogTitle = Me.resDialogTitle & " - " & oObjectVersion.Title

        ' The lists are filled only on the first request; on postbacks the drop-downs keep their
        ' items through view state, and only the event handlers change them.
        If IsPostBack = False Then
            ' A hidden or deleted workflow kept for an object opened earlier does not belong to this one.
            Me.HiddenOrDeletedWorkflowState = Nothing
            Dim oWorkflowState As MFilesAPI.ObjectVersionWorkflowState = oVault.ObjectPropertyOperations.GetWorkflowState(m_oObjVer, False)

            ' -1 means no workflow or no state throughout the page and matches the value of the
            ' empty first item in each list.
            Dim iCurrWorkflow As Long = -1
            Dim iCurrState As Long = -1

            ' Column 0 of the lookup's first row holds the item ID; a null or empty lookup leaves
            ' -1.
            If Not oWorkflowState.Workflow.TypedValue.IsNULL And Not IsNothing(oWorkflowState.Workflow.TypedValue.Value) Then
                iCurrWorkflow = oWorkflowState.Workflow.TypedValue.Value(0, 0)
            End If
            If Not oWorkflowState.State.TypedValue.IsNULL And Not IsNothing(oWorkflowState.State.TypedValue.Value) Then
                iCurrState = oWorkflowState.State.TypedValue.Value(0, 0)
            End If

            Dim oWorkflows As MFilesAPI.ValueListItems
            oWorkflows = oVault.WorkflowOperations.GetWorkflowsAsValueListItems(False)
            Dim oWorkflow As MFilesAPI.ValueListItem
            ' The empty first item with value -1 stands for no workflow; if it is chosen,
            ' btnSubmit_Click leaves the workflow unset in what it saves.
            ddWorkflow.Items.Add(New System.Web.UI.WebControls.ListItem("", -1))
            Dim iSelectedWorkflow As Long = -1
            For Each oWorkflow In oWorkflows
                Dim sName As String
                sName = Helper.ResizeString(oWorkflow.Name, 45)
                ddWorkflow.Items.Add(New System.Web.UI.WebControls.ListItem(sName, oWorkflow.ID))
                If iCurrWorkflow = oWorkflow.ID Then
                    ddWorkflow.SelectedValue = iCurrWorkflow
                    iSelectedWorkflow = iCurrWorkflow
                End If
            Next


            ' the current workflow may have been deleted, create a valuelistiteam for it
            If iSelectedWorkflow = -1 And iCurrWorkflow <> -1 Then
                ' Column 3 is read as the deleted flag and column 1 as the name. Example: a
                ' deleted workflow named Review is listed as Review followed by the deleted text,
                ' while one with an empty name gets the hidden text instead, even when it is
                ' deleted.
                Dim bDeleted As Boolean = oWorkflowState.Workflow.TypedValue.Value(0, 3)
                Dim sWorkflowName As String = oWorkflowState.Workflow.TypedValue.Value(0, 1)
                ' the name of the workflow can be empty.. (arrggghhh)
                If String.IsNullOrEmpty(sWorkflowName) Then
                    sWorkflowName = Helper.LoadResourceString(0, IDS_WEB_VALUE_LIST_ITEM_HIDDEN, False)
                ElseIf bDeleted Then
                    sWorkflowName = sWorkflowName & " " & Helper.LoadResourceString(0, IDS_DELETED, False)
                End If

                ' Kept in session because PopulateStates runs again on later postbacks and needs
                ' this state to list the hidden or deleted state of this workflow.
                Me.HiddenOrDeletedWorkflowState = oWorkflowState

                iCurrWorkflow = oWorkflowState.Workflow.TypedValue.Value(0, 0)
                ddWorkflow.Items.Add(New System.Web.UI.WebControls.ListItem(sWorkflowName, iCurrWorkflow))
                ddWorkflow.SelectedValue = iCurrWorkflow
                iSelectedWorkflow = iCurrWorkflow
            End If

            ' When iSelectedWorkflow is -1, only the empty state item is listed.
            PopulateStates(iSelectedWorkflow, iCurrState, oVault)

            ' current comment
            If oObjectVersion.ObjectCheckedOutToThisUser Then
                If Not oWorkflowState.VersionComment.TypedValue.IsNULL() And Not IsNothing(oWorkflowState.VersionComment.TypedValue.Value) Then
                    txtComment.Text = oWorkflowState.VersionComment.TypedValue.DisplayValue
                End If
            End If
        End If

        ' Evaluated on every request, including postbacks, so Page_PreRender always sees the
        ' current read-only decision.
        If oObjectVersion.ThisVersionLatestToThisUser = False Or oVault.ReadOnlyAccess Then
            m_bReadOnly = True
        End If

    End Sub

    ''' <summary>
    ''' Runs after every event handler, so the read-only mode is applied last and cannot be undone
    ''' by a handler.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

        btnCancel.Text = resCancel

        If m_bReadOnly = False Then
            ' Pressing Enter submits the change; in read-only mode Enter triggers Cancel instead.
            formi.DefaultButton = "btnSubmit"
            formi.DefaultFocus = "btnSubmit"
        Else
            btnSubmit.Visible = False
            ddWorkflow.Enabled = False
            ddState.Enabled = False
            txtComment.Enabled = False
            formi.DefaultButton = "btnCancel"
            formi.DefaultFocus = "btnCancel"
        End If
    End Sub

    ''' <summary>
    ''' Sends a fresh ObjectVersionWorkflowState that holds only the selected values: a list left at
    ''' -1 or an empty comment leaves that part unset.
    ''' </summary>
    Private Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        Dim oVault As MFilesAPI.Vault = Session("oVault")

        Dim oWorkflowState As New MFilesAPI.ObjectVersionWorkflowState

        ' CDbl compares the item's text value as a number, so the value -1 of the empty item
        ' matches.
        If Not CDbl(ddWorkflow.SelectedItem.Value) = -1 Then
            oWorkflowState.Workflow.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeLookup, CInt(ddWorkflow.SelectedItem.Value))
        End If

        If Not CDbl(ddState.SelectedItem.Value) = -1 Then
            oWorkflowState.State.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeLookup, CInt(ddState.SelectedItem.Value))
        End If

        If Not txtComment.Text = "" Then
            oWorkflowState.VersionComment.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeMultiLineText, txtComment.Text)
        End If

        Dim oObjVersAndProps As MFilesAPI.ObjectVersionAndProperties
        ' Saves against the version decoded in Page_Load, and the returned version data goes to
        ' the current listing condition together with the workflow operation code.
        oObjVersAndProps = oVault.ObjectPropertyOperations.SetWorkflowState(m_oObjVer, oWorkflowState)

        GetCurrentListingCondition.OnAfterObjectOperation(CMFListingCondition.enumObjectOperation.eooWorkflow, oObjVersAndProps.VersionData)

        ' Tells the page that the save has finished and the dialog may close.
        m_bCloseWindow = True

    End Sub


    ''' <summary>
    ''' Rebuilds the state list for lWorkflow from scratch, always starting with the empty -1 item,
    ''' and lists only selectable states. Example: on loading with workflow 5 and current state 12,
    ''' state 12 is selected if it is listed. Otherwise a stored hidden or deleted state of workflow
    ''' 5 is appended and selected.
    ''' </summary>
    Private Sub PopulateStates(ByVal lWorkflow As Long, ByVal lSelectedState As Long, ByVal oVault As MFilesAPI.Vault)
        ddState.Items.Clear()

        ddState.Items.Add(New System.Web.UI.WebControls.ListItem("", -1))

        If lWorkflow <> -1 Then
            Dim oValue As New MFilesAPI.TypedValue
            ' A null lookup is passed when no state is selected; otherwise it is replaced by a
            ' lookup holding the state ID.
            oValue.SetValue(MFilesAPI.MFDataType.MFDatatypeLookup, Nothing)
            If Not lSelectedState = -1 Then
                oValue = New MFilesAPI.TypedValue
                oValue.SetValue(MFilesAPI.MFDataType.MFDatatypeLookup, CInt(lSelectedState))
            End If
            Dim oStates As MFilesAPI.States
            oStates = oVault.WorkflowOperations.GetWorkflowStates(lWorkflow, oValue)

            Dim oState As MFilesAPI.State = Nothing
            Dim bSelectedStateFound As Boolean = False
            For Each oState In oStates
                If oState.Selectable = True Then
                    Dim sName As String
                    sName = Helper.ResizeString(oState.Name, 45)
                    ddState.Items.Add(New System.Web.UI.WebControls.ListItem(sName, oState.ID))
                    If lSelectedState = oState.ID Then
                        ddState.SelectedValue = lSelectedState
                        bSelectedStateFound = True
                    End If
                End If
            Next

            ' state hidden or deleted
            If Not IsNothing(Me.HiddenOrDeletedWorkflowState) And bSelectedStateFound = False Then
                Dim oDeletedState As MFilesAPI.ObjectVersionWorkflowState = Me.HiddenOrDeletedWorkflowState
                ' Only when the stored state belongs to the workflow being listed and is set; after
                ' the user switches to another workflow nothing is added.
                If oDeletedState.Workflow.TypedValue.Value(0, 0) = lWorkflow And Not oDeletedState.State.TypedValue.IsNULL Then
                    ' Same naming rule as for the workflow: an empty name gets the hidden text,
                    ' and a deleted state gets the deleted text appended.
                    Dim bDeleted As Boolean = oDeletedState.State.TypedValue.Value(0, 3)
                    Dim sStateName As String = oDeletedState.State.TypedValue.Value(0, 1)
                    If String.IsNullOrEmpty(sStateName) Then
                        sStateName = Helper.LoadResourceString(0, IDS_WEB_VALUE_LIST_ITEM_HIDDEN, False)
                    ElseIf bDeleted Then
                        sStateName = sStateName & " " & Helper.LoadResourceString(0, IDS_DELETED, False)
                    End If
                    Dim iSelectedState As Integer = oDeletedState.State.TypedValue.Value(0, 0)

                    ddState.Items.Add(New System.Web.UI.WebControls.ListItem(sStateName, iSelectedState))
                    ' When called from ddWorkflow_SelectedIndexChanged, lSelectedState is -1, so
                    ' the stored state is listed but the empty item stays selected.
                    ddState.SelectedValue = lSelectedState
                End If
            End If
        End If
    End Sub

    Private Sub ddWorkflow_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddWorkflow.SelectedIndexChanged
        Dim oVault As MFilesAPI.Vault = Session("oVault")

        Dim iWorkflow As Long
        ' The empty item's -1 passes through unchanged, which leaves only the empty state item in
        ' the list.
        iWorkflow = ddWorkflow.SelectedItem.Value

        ' No state is preselected after the user switches workflows.
        PopulateStates(iWorkflow, -1, oVault)
    End Sub

    ''' <summary>
    ''' Backed by session, so it lasts across postbacks of this dialog; Page_Load clears it on each
    ''' first request.
    ''' </summary>
    Private Property HiddenOrDeletedWorkflowState() As MFilesAPI.ObjectVersionWorkflowState
        Get
            Return Session("ObjectWorkflowHiddenOrDeletedWorkflowState")
        End Get
        Set(ByVal value As MFilesAPI.ObjectVersionWorkflowState)
            Session("ObjectWorkflowHiddenOrDeletedWorkflowState") = value
        End Set
    End Property

    Private Function GetCurrentListingCondition() As CMFListingCondition
        Return Helper.GetCurrentListingCondition(Session)
    End Function

End Class
