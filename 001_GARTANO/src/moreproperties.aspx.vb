#Region " Imports "

Imports GARTANO.Helper
#End Region ' Imports

''' <summary>
''' It provides the infrastructure to change or get new properties for an object.
''' </summary>
''' <remarks></remarks>
Partial Public Class moreproperties
    Inherits System.Web.UI.Page

    'language resources
    Public resTitle As String
    Public resAdd As String
    Public resClose As String
    Public resAvailableProps As String

#Region " Web Form Designer Generated Code "

    'This declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Fills the list box with the properties the user may still add to the property set named by
    ''' the propsid query value.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Expires = -200000
        'check wether user still logged on
        VerifyLoggedOn(Response, Session)

        'load the language resources
        MFLoadResources()

        'initialize the added properties
        Dim oVault As MFilesAPI.Vault = Session("oVault")
        Dim oPropertyDefs As MFilesAPI.PropertyDefs
        oPropertyDefs = oVault.PropertyDefOperations.GetPropertyDefs

        'provide the list of the available properties
        'first get the list of the available property defs
        'gather the list of propertydefs which
        'are either the property list (createdoc.aspx or the property templade (complex view)
        'exist yet but are not required ones

        Dim oProps As CMFProperties
        Dim dicDocProps As MFDictionary = Session("dicDocProps")
        ' The property set must already be in the session dictionary under the propsid key.
        oProps = dicDocProps(Request.QueryString("propsid"))

        Dim oAvailablePropertyList As New System.Collections.Generic.List(Of System.Web.UI.WebControls.ListItem)
        'iterate through the properties and if it generally makes since to list it as a possible property then
        'check that it has not already been added, and then finally add it to our listing array

        Dim iPropertyIndex As Integer = 0
        ' The property definition collection is indexed from 1 to Count.
        For iPropertyIndex = 1 To oPropertyDefs.Count
            Dim oPropertyDef As MFilesAPI.PropertyDef = oPropertyDefs(iPropertyIndex)

            Dim iPropertyDefId As Integer
            Dim szPropertyDefName As String
            Dim eUpdateType As MFilesAPI.MFUpdateType

            iPropertyDefId = oPropertyDef.Id
            szPropertyDefName = oPropertyDef.Name
            eUpdateType = oPropertyDef.UpdateType

            'if the property was added already then don't add it to the list.
            If oProps.ExistProperty(iPropertyDefId) = False Then
                'determin if it makes since to add the current property
                Dim bWillAddThisProperty As Boolean = False

                ' A property is offered only when its id is none of the listed ones and its update
                ' type is normal. Every condition is evaluated, since And does not short-circuit.
                If iPropertyDefId <> 41 And _
                iPropertyDefId <> 42 And _
                 iPropertyDefId <> 43 And _
                 iPropertyDefId <> 44 And _
                iPropertyDefId <> 45 And _
                iPropertyDefId <> 39 And _
                iPropertyDefId <> 38 And _
                iPropertyDefId <> 47 And _
                iPropertyDefId <> 46 And _
                iPropertyDefId <> 48 And _
                iPropertyDefId <> 75 And _
                 iPropertyDefId <> 77 And _
                  iPropertyDefId <> 78 And _
                 iPropertyDefId <> 76 AndAlso _
                 eUpdateType = MFilesAPI.MFUpdateType.MFUpdateTypeNormal Then

                    bWillAddThisProperty = True
                End If

                ' Edit access is checked as well. A property that passes the filter but lacks edit
                ' rights is left out.
                Dim bSufficientRights As Boolean = oVault.SessionInfo.CheckPropertyDefAccess(oPropertyDef.AccessControlList, MFilesAPI.MFPropertyDefAccess.MFPropertyDefAccessEdit)

                'add the newly selected property into the possible list of propertes
                If bWillAddThisProperty = True And bSufficientRights = True Then
                    ' The item's value is the property definition id and its text is the name.
                    oAvailablePropertyList.Add(New System.Web.UI.WebControls.ListItem(szPropertyDefName, iPropertyDefId))
                End If
            End If

        Next iPropertyIndex

        'now single the list together in this control
        oAvailablePropertyList.Sort(New CMFListItemComparer)
        Dim oListItem As System.Web.UI.WebControls.ListItem
        For Each oListItem In oAvailablePropertyList
            listbox_properties.Items.Add(oListItem)
        Next
    End Sub

    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Set here because the text is loaded only in Page_Load.
        buttonadd.Text = resAdd
    End Sub

    Public Sub MFLoadResources()
        resTitle = LoadResourceString(0, 26162, False)
        resAdd = LoadResourceString(0, 26164, False)
        resClose = LoadResourceString(0, 26165, False)
        resAvailableProps = LoadResourceString(0, 26163, False)
    End Sub

   
End Class
