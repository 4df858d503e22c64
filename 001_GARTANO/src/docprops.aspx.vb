Public Class docprops
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Property definition IDs compared with PropertyDef in Page_Load; class and title go into the
    ''' header once, so the row loop skips them.
    ''' </summary>
    Public Const PROPERTY_CLASS As Integer = 100
    Public Const PROPERTY_TITLE As Integer = 0

    Public szPropPaneBackgroundImage As String
    ''' <summary>
    ''' Stays an empty string when no objver is given.
    ''' </summary>
    Public m_szPropsTable As String = ""

    Public resPropertyNameID As String
    Public resPropertyNameVersion As String


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' make sure we are not cached - sometimes it seems necessary to do this in both the asp:table AND here
        Response.Expires = -200000

        ' make sure session is still valid
        Helper.VerifyLoggedOn(Response, Session)

        ' Load Icons and TableArts
        Me.szPropPaneBackgroundImage = Session("dicIcons")("proppanebackground")

        ' load individual resources here - for some weird reason, LoadAllResources doesn't find these two strings below
        Me.resPropertyNameID = Helper.LoadResourceString(0, 26126, False)
        Me.resPropertyNameVersion = Helper.LoadResourceString(0, 26127, False)

        Dim version As MFilesAPI.ObjVer = Nothing

        ' Appending "" turns a missing query value into an empty string, so a request without
        ' objver skips all vault access and leaves version Nothing.
        If (Request.QueryString("objver") & "" <> "") Then
            ' Take vault from session
            Dim vault As MFilesAPI.Vault
            ' This branch needs Session("oVault") to hold a vault object.
            vault = Session("oVault")

            Dim oObjVer As MFilesAPI.ObjVer

            Dim objectPropertyOperations As MFilesAPI.IVaultObjectPropertyOperations
            objectPropertyOperations = vault.ObjectPropertyOperations

            Dim objectOperations As MFilesAPI.IVaultObjectOperations
            objectOperations = vault.ObjectOperations


            oObjVer = New MFilesAPI.ObjVer
            ' Helper turns the query text into a byte array that restores a fresh ObjVer, which
            ' names the exact version read below.
            oObjVer.Unserialize(Helper.UnserializeByteArray((Request.QueryString("objver"))))

            version = oObjVer

            ' Get all other displayable properties
            Dim oProperties As MFilesAPI.PropertyValues
            Dim oPropertiesForDisplay As MFilesAPI.PropertyValuesForDisplay
            Dim objectVersion As MFilesAPI.ObjectVersion

            ' The raw PropertyValues supply title and class text for the header, while the display
            ' list drives the table rows.
            oPropertiesForDisplay = objectPropertyOperations.GetPropertiesForDisplay(oObjVer, False)
            oProperties = objectPropertyOperations.GetProperties(oObjVer, False)
            objectVersion = objectOperations.GetObjectInfo(oObjVer, False, False)

            Dim strClass As String
            Dim strTitle As String

            strTitle = ""
            strClass = ""

            ' If title or class is absent, its string stays empty and the header shows it blank.
            For Each oPropertyValue As MFilesAPI.PropertyValue In oProperties

                If (oPropertyValue.PropertyDef = PROPERTY_CLASS) Then
                    strClass = oPropertyValue.TypedValue.DisplayValue
                ElseIf (oPropertyValue.PropertyDef = PROPERTY_TITLE) Then
                    strTitle = oPropertyValue.TypedValue.DisplayValue
                End If
            Next

            ' First add name property?
            m_szPropsTable = "<table width='500px' border='0' cellspacing='1' cellpadding='1'>"
            m_szPropsTable += "<tr><td colspan='2' class='MFPropPaneTextBlack'>"
            m_szPropsTable += "<b>" & Server.HtmlEncode(strTitle) & "</b><br>"
            ' Example: class Invoice, display ID 42, version 3 gives "Invoice", four spaces, the
            ' ID label with 42, then the version label with 3, followed by two line breaks.
            Me.m_szPropsTable = m_szPropsTable & Server.HtmlEncode(strClass) & "&nbsp;&nbsp;&nbsp;&nbsp;" & resPropertyNameID & " " & objectVersion.DisplayID & ", " & resPropertyNameVersion & " " & oObjVer.Version & "<br><br>"
            m_szPropsTable += "</td></tr>"

            Dim szWorkflowName As String
            Dim szWorkflowState As String
            szWorkflowName = ""
            szWorkflowState = ""

            Dim arrWorkflowProperties As New List(Of MFilesAPI.PropertyValueForDisplay)
            Dim arrCreationProperties As New List(Of MFilesAPI.PropertyValueForDisplay)
            Dim arrOtherProperties As New List(Of MFilesAPI.PropertyValueForDisplay)

            For Each oPropertyForDisplay As MFilesAPI.PropertyValueForDisplay In oPropertiesForDisplay
                Dim bAppendThisProperty As Boolean

                bAppendThisProperty = AppendThisProperty(oPropertyForDisplay.PropertyDef)

                ' A property goes into the main rows only when it is neither class nor title nor
                ' held back; held-back ones are sorted into the lists below.
                If (oPropertyForDisplay.PropertyDef <> PROPERTY_CLASS) And (oPropertyForDisplay.PropertyDef <> PROPERTY_TITLE) And bAppendThisProperty = False Then
                    ' title and class have already been added manually above this table
                    ' if this property ist one that needs to be appended, skip the append right now and do it below the table to make the table quicker
                    m_szPropsTable = AddPropertyValueForDisplay(oPropertyForDisplay, m_szPropsTable)
                End If

                If (bAppendThisProperty = True) Then
                    ' If property is workflow name or state, handle it differently
                    If (Helper.IsWorkflowRelatedProperty(oPropertyForDisplay.PropertyDef) = True) Then
                        arrWorkflowProperties.Add(oPropertyForDisplay)
                    ElseIf (IsCreationPropertyDef(oPropertyForDisplay.PropertyDef) = True) Then
                        arrCreationProperties.Add(oPropertyForDisplay)
                    Else
                        arrOtherProperties.Add(oPropertyForDisplay)
                    End If
                End If
            Next

            ' Held-back rows follow the main rows in a fixed order: workflow, then creation, then
            ' the remaining held-back properties.
            For Each oPropertyForDisplay As MFilesAPI.PropertyValueForDisplay In arrWorkflowProperties
                m_szPropsTable = AddPropertyValueForDisplay(oPropertyForDisplay, m_szPropsTable)
            Next

            For Each oPropertyForDisplay As MFilesAPI.PropertyValueForDisplay In arrCreationProperties
                m_szPropsTable = AddPropertyValueForDisplay(oPropertyForDisplay, m_szPropsTable)
            Next

            For Each oPropertyForDisplay As MFilesAPI.PropertyValueForDisplay In arrOtherProperties
                m_szPropsTable = AddPropertyValueForDisplay(oPropertyForDisplay, m_szPropsTable)
            Next


            m_szPropsTable += "</table>"

        End If

        ' Runs on every request, so a request without objver sets the selected object to Nothing.
        Session("SelectedObject") = version
    End Sub

    Private Function AppendThisProperty(ByVal iPropertyDefID As Integer) As Boolean
        Dim bAdd As Boolean
        bAdd = False

        ' Or evaluates every operand, including the Helper call, for each ID; True means the row
        ' is held back to the end of the table.
        If (iPropertyDefID = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefLastModified Or _
            iPropertyDefID = 23 Or _
            iPropertyDefID = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefCreated Or _
            iPropertyDefID = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefCreatedBy Or _
        Helper.IsWorkflowRelatedProperty(iPropertyDefID) = True) Then
            bAdd = True
        End If

        Return bAdd
    End Function

    ''' <summary>
    ''' Splits created and created-by off from the other held-back properties so they form their own
    ''' group between workflow and the rest.
    ''' </summary>
    Private Function IsCreationPropertyDef(ByVal iPropertyDefID As Integer) As Boolean
        Dim bAdd As Boolean
        bAdd = False

        If (iPropertyDefID = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefCreated Or iPropertyDefID = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefCreatedBy) Then
            bAdd = True
        End If

        Return bAdd
    End Function

    Private Function AddPropertyValueForDisplay(ByVal oPropForDisplay As MFilesAPI.PropertyValueForDisplay, ByVal szTable As String) As String
        Dim strPropertyName As String = Server.HtmlEncode(oPropForDisplay.PropertyDefName)
        ' The value is HTML-encoded and single quotes become &#39; because it is placed inside the
        ' single-quoted href attributes built below.
        Dim strPropertyValue As String = Server.HtmlEncode(oPropForDisplay.DisplayValue).Replace("'", "&#39;")

        If (oPropForDisplay.DataType = MFilesAPI.MFDataType.MFDatatypeText And oPropForDisplay.ContentType = MFilesAPI.MFContentType.MFContentTypeHyperlink) Then

            ' Create hyperlink and target _new
            Dim value As String = strPropertyValue
            If value <> "" Then
                ' We need a absolute URL

                ' Is it?
                If Not HasLinkScheme(value) Then
                    ' make it one
                    value = "http://" & value
                End If

                strPropertyValue = "<a href='" & value & "' target='_blank'>" & strPropertyValue & "</a>"

            End If

        End If

        If (oPropForDisplay.DataType = MFilesAPI.MFDataType.MFDatatypeText And oPropForDisplay.ContentType = MFilesAPI.MFContentType.MFContentTypeEMail) AndAlso strPropertyValue <> "" Then
            ' Email values become mailto links; the empty-string check leaves blank properties as
            ' empty cells.
            strPropertyValue = "<a href='mailto:" & strPropertyValue & "' target='_blank'>" & strPropertyValue & "</a>"
        End If

        If (oPropForDisplay.DataType = MFilesAPI.MFDataType.MFDatatypeMultiLineText) AndAlso (strPropertyValue <> "") Then
            ' Each CRLF becomes an HTML break; encoding ran first, so the inserted tags are not
            ' escaped.
            strPropertyValue = Replace(strPropertyValue, vbCrLf, "<br>")
        End If

        szTable += "<tr>"
        ' nobr keeps the name on one line; the three non-breaking spaces pad it from the value
        ' column.
        szTable += "<td class='MFPropPaneTextGray' align='right' valign='top'><nobr>" & strPropertyName & ":&nbsp;&nbsp;&nbsp;</nobr></td>"
        szTable += "<td class='MFPropPaneTextBlack' align='left'>" & strPropertyValue & "</td>"
        szTable += "</tr>"

        Return szTable
    End Function

    Private Function HasLinkScheme(ByVal szUrl As String) As Boolean
        ' iSep <= 0 covers both no separator (-1) and an empty scheme such as "://x" (0).
        Dim iSep As Integer = szUrl.IndexOf("://")
        If iSep <= 0 Then
            Return False
        End If

        Dim szScheme As String = szUrl.Substring(0, iSep)
        ' The scheme must start with a letter and hold only letters, digits, +, - or ., so "ftp"
        ' passes while "1ab" or "a b" fail.
        If Not Char.IsLetter(szScheme(0)) Then
            Return False
        End If

        For Each c As Char In szScheme
            If Not (Char.IsLetterOrDigit(c) OrElse c = "+"c OrElse c = "-"c OrElse c = "."c) Then
                Return False
            End If
        Next

        Select Case szScheme.ToLowerInvariant()
            Case "javascript", "vbscript", "data"
                Return False
        End Select

        Return True
    End Function

End Class
