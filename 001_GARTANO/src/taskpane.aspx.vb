Public Class taskpane
    Inherits System.Web.UI.Page

    Public szTaskPaneBackgroundImage As String
    Public szTaskPaneBackgroundImageTop As String
    Public szLogoImage As String

    Public m_szNewObjectRows As String

    Public resMenuExplore As String
    Public resMenuOpen As String
    Public resMenuCheckOut As String
    Public resMenuCheckIn As String
    Public resMenuUndoCheckout As String
    Public resMenuDeleteDocument As String
    Public resMenuShowHistory As String
    Public resMenuShowMembers As String
    Public resMenuShowSubObjects As String
    Public resMenuReplaceWithFile As String
    Public resMenuConvertToSFD As String
    Public resMenuConvertToMFD As String
    Public resMenuAddFile As String
    Public resMenuModifyFiles As String
    Public resMenuDeleteFile As String
    Public resMenuEditProperties As String
    Public resMenuGetHyperLink As String
    Public resMenuWorkflow As String
    Public resMenuAssignment As String
    Public resMenuComment As String
    Public resMenuLogOut As String
    Public resMenuChangePassword As String
    Public resMenuTitleNew As String
    Public resMenuTitleViewAndModify As String
    Public resMenuTitleOperations As String

    Public resMenuRenameFile As String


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
        VerifyLoggedOn(Response, Session)

        Dim oVault As MFilesAPI.Vault
        Dim oObjTypes As MFilesAPI.ObjTypes
        Dim oObjType As MFilesAPI.ObjType
        Dim bShow As Boolean
        Dim bHasRightToCreate As Boolean

        'take background image for taskpane:
        oVault = Session("oVault")
        szTaskPaneBackgroundImage = Session("dicIcons")("taskpanebackground")
        szTaskPaneBackgroundImageTop = Session("dicIcons")("taskpanebackgroundtop")
        szLogoImage = Session("dicIcons")("logo")

        '26104; Open document
        resMenuOpen = LoadResourceString(0, 26104, False)
        '26105; Check out file
        resMenuCheckOut = LoadResourceString(0, 26105, False)
        '26106; Check in file
        resMenuCheckIn = LoadResourceString(0, 26106, False)
        '26107; Undo check out of file
        resMenuUndoCheckout = LoadResourceString(0, 26107, False)
        '26108; Delete document
        resMenuDeleteDocument = LoadResourceString(0, 26108, False)
        '26109; Show history
        resMenuShowHistory = LoadResourceString(0, 26109, False)
        '26990; Show members
        resMenuShowMembers = LoadResourceString(0, 26990, False)

        '26397; Show sub-objects
        resMenuShowSubObjects = LoadResourceString(0, IDS_WEB_MENU_SHOW_SUBOBJECTS, False)
        '26110; Replace content with a file from disk
        resMenuReplaceWithFile = LoadResourceString(0, 26110, False)
        '26112; Convert document to Single File Document
        resMenuConvertToSFD = LoadResourceString(0, 26112, False)
        '26111; Convert document to Multi File Document
        resMenuConvertToMFD = LoadResourceString(0, 26111, False)
        '26113; Add file
        resMenuAddFile = LoadResourceString(0, 26113, False)
        '26389; Modify files
        resMenuModifyFiles = LoadResourceString(0, IDS_WEB_MENU_MODIFY_FILES, False)
        '26114; Delete file
        resMenuDeleteFile = LoadResourceString(0, 26114, False)
        '26146; Edit properties
        resMenuEditProperties = LoadResourceString(0, 26146, False)
        '30003; Get hyperlink for the object
        resMenuGetHyperLink = LoadResourceString(0, 30003, False)
        '30006; Open object in explorer:
        resMenuExplore = LoadResourceString(0, 30006, False)

        '27021; New
        resMenuTitleNew = LoadResourceString(0, 27021, False)
        '27022; View and modify
        resMenuTitleViewAndModify = LoadResourceString(0, 27022, False)
        '27023; Operations
        resMenuTitleOperations = LoadResourceString(0, 27023, False)
        '27025; Workflow
        resMenuWorkflow = LoadResourceString(0, 27025, False)
        '27026; Assignment
        resMenuAssignment = LoadResourceString(0, 27026, False)
        '27027; Comment
        resMenuComment = LoadResourceString(0, 27027, False)
        '27057; Log out of vault
        resMenuLogOut = LoadResourceString(0, 27057, False)
        '27056; Change password
        resMenuChangePassword = LoadResourceString(0, 27056, False)

        '26387; Rename file
        resMenuRenameFile = LoadResourceString(0, IDS_WEB_MENU_RENAME_FILE, False)


        oObjTypes = oVault.ObjectTypeOperations.GetObjectTypes()

        m_szNewObjectRows = ""
        If oVault.ReadOnlyAccess = False Then 'no read only access
            For Each oObjType In oObjTypes

                bShow = False
                bHasRightToCreate = oVault.SessionInfo.CheckObjectTypeAccess(oObjType.AccessControlList, MFilesAPI.MFObjectTypeAccess.MFObjectTypeAccessAdd)
                If bHasRightToCreate = True And oObjType.AllowAdding = True And oObjType.ID <> MFilesAPI.MFBuiltInObjectType.MFBuiltInObjectTypeDocumentCollection And oObjType.RealObjectType = True Then
                    bShow = True
                End If

                If bShow = True Then
                    Dim szCanHaveFiles As String
                    Dim szICONURL As String

                    szICONURL = "objecttypeicon.aspx?objtype=" & oObjType.ID

                    szCanHaveFiles = "0"
                    If oObjType.CanHaveFiles = True Then
                        szCanHaveFiles = "1"
                    End If

                    m_szNewObjectRows += "<tr>"
                    m_szNewObjectRows += "<td width='16px' height='16px'><img src='" & szICONURL & "' width='16' height='16' border='0'></td>"
                    m_szNewObjectRows += "<td height='16px' class='MFTaskPaneMenuItem'>" & _
                                                         "<a href='javascript:MFNewObject(" & oObjType.ID & ", " & szCanHaveFiles & " )'>" & _
                                                         oObjType.NameSingular & "</a></td>"
                    m_szNewObjectRows += "</tr>"

                End If

            Next
        End If

    End Sub
End Class
