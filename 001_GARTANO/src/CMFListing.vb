''' <summary>
''' Builds the HTML for a document listing page from a required CMFListingCondition. The constructor
''' also caches the prompt and button captions. Init must then be called with the current request
''' and session; it stores them and runs the Initialized hook, and the helpers that read Session,
''' Request or Vault depend on it. Subclasses supply PrintListing and the selection properties. The
''' shared helpers emit sortable column headers that link back to doclisting.aspx, the back and
''' refresh buttons, and the opening of a JavaScript block holding per-row arrays and page settings.
''' Sort highlighting comes from the session value "iSortColumn", while sort direction comes from
''' the listing condition.
''' </summary>
Public MustInherit Class CMFListing

#Region "constructor"
    ''' <summary>
    ''' A Nothing condition throws before any field is set. Otherwise the condition is stored and
    ''' four resource strings are loaded once, for later use by PrintButtons and
    ''' GetJavaScriptVariables.
    ''' </summary>
    Public Sub New(ByVal oListingCondition As CMFListingCondition)
        If IsNothing(oListingCondition) Then
            Throw (New NullReferenceException)
        Else
            m_oListingCondition = oListingCondition
            resPromptLink = LoadResourceString(0, 26017, False)
            resResumePreviousListing = LoadResourceString(0, 26135, False)
            resPromptFileName = LoadResourceString(0, IDS_WEB_PROMPT_FILE_NAME, False)
            resRefresh = LoadResourceString(0, 26139, False)
        End If
    End Sub
#End Region

#Region "Private Member Variables"
    Private m_oListingCondition As CMFListingCondition
#End Region

#Region "Virtual Methods"

    Public MustOverride Function PrintListing(ByVal eViewMode As enumViewMode) As String
    ''' <summary>
    ''' Called by Init right after the request and session are stored, so an override can safely
    ''' read Request, Session and Vault. The base does nothing.
    ''' </summary>
    Protected Overridable Sub Initialized()

    End Sub

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Must run before PrintListing or any helper that reads Session, Request or Vault, because
    ''' those properties only return the references stored here and stay Nothing until then.
    ''' </summary>
    Public Sub Init( _
                 ByVal request As System.Web.HttpRequest, _
                 ByVal session As System.Web.SessionState.HttpSessionState _
        )
        m_request = request
        m_session = session
        Initialized()
    End Sub

#End Region

#Region "Public Properties"

    Public MustOverride ReadOnly Property SelectedRow() As Integer
    Public MustOverride ReadOnly Property SelectedItemId() As String

#End Region

#Region "Protected Methods"
    ''' <summary>
    ''' Returns one header cell wrapping the sort link for the column. A colspan attribute is
    ''' written only when the span is not 1. For example, span 3 with style "hdr" gives "&lt;td
    ''' class='hdr' colspan='3'&gt;" followed by the link and "&lt;/td&gt;", while span 1 omits
    ''' colspan.
    ''' </summary>
    Protected Function CreateColumnTitleTag( _
        ByVal szStyle As String, _
        ByVal iColumnSpan As Integer, _
        ByVal szName As String, _
        ByVal iColumn As Integer _
        ) As String

        Dim szData As String = ""

        If iColumnSpan <> 1 Then
            szData &= "<td class='" & szStyle & "' " _
                & "colspan='" & CStr(iColumnSpan) & "'>"
        Else
            szData &= "<td class='" & szStyle & "'>"
        End If

        szData &= GetSortLinkForTitle(szName, iColumn)
        szData &= "</td>"

        Return szData

    End Function

    ''' <summary>
    ''' Returns the column title as a link that re-sorts the listing through doclisting.aspx,
    ''' followed by an icon image. The icon shows an active arrow only for the column stored in the
    ''' session, and the arrow's direction follows the condition's current direction for that
    ''' column.
    ''' </summary>
    Protected Function GetSortLinkForTitle(ByVal szTitle As String, ByVal iColumn As Integer) As String

        Dim szData As String = ""
        Dim bIsSortedColumn As Boolean = False
        Dim bSortedDescending As Boolean

        'get sort column
        If Not Session("iSortColumn") Is Nothing Then
            ' When the session has no "iSortColumn", every column keeps the NoSorting icon.
            Dim iSortColumn As Integer = CInt(Session("iSortColumn"))
            If iSortColumn = iColumn Then
                bIsSortedColumn = True
            End If
        End If

        'get sort direction
        If Not ListingCondition Is Nothing Then
            ' ColumnDescending returns the stored direction only when iColumn is the condition's
            ' sorted column and False for any other column. If ListingCondition were Nothing, the
            ' flag keeps the Boolean default, False.
            bSortedDescending = ListingCondition.ColumnDescending(iColumn)
        End If

        Dim szImgSrc As String
        Dim szImgSrcAscending As String = "Res/NoSorting.bmp"
        Dim szImgSrcDescending As String = "Res/NoSorting.bmp"

        'if this column is sorted
        'display which direction
        If bIsSortedColumn Then
            szImgSrcAscending = "Res/AscendingActive.bmp"
            szImgSrcDescending = "Res/DescendingActive.bmp"
        End If

        'print links for sorting
        Dim szLink As String = ""
        ' The link requests the opposite of the current direction. For example, if column 2 is
        ' sorted ascending and the session holds 2, the link is "sortcolumn=2&sort=descending" and
        ' the icon is AscendingActive.bmp. Any column that is not sorted also gets a descending
        ' link.
        If Not bSortedDescending Then
            szLink &= "<a href='doclisting.aspx?sortcolumn=" & iColumn.ToString _
                            & "&sort=descending" & "'>"
            szLink &= szTitle
            szLink &= "</a>"
            szImgSrc = szImgSrcAscending
        Else
            szLink &= "<a href='doclisting.aspx?sortcolumn=" & iColumn.ToString _
                            & "&sort=ascending" & "'>"
            szLink &= szTitle
            szLink &= "</a>"
            szImgSrc = szImgSrcDescending
        End If 'not descending

        szData = szLink & "<IMG alt='' src='" & szImgSrc & "' border='0'>"

        Return szData

    End Function

    ''' <summary>
    ''' The back button appears only when the condition asks for it, and the refresh button only
    ''' when the session flag is set. The back button comes first and is followed by a non-breaking
    ''' space, so an empty string means neither button is shown.
    ''' </summary>
    Protected Function PrintButtons() As String
        Dim szData As String = ""

        If ListingCondition.ShowBackButton Then
            szData &= "<input type='button' value='" & resResumePreviousListing & "'" _
                & " class='MFBtn'" _
                & " onClick='javascript:MFResumeToPreviousListing();'>&nbsp;"
        End If

        If IsRefreshButtonVisible() Then
            szData &= "<input type='button' value='" & resRefresh & "'" _
                & " class='MFBtn'" _
                & " onClick='javascript:MFRefresh();'>"
        End If

        Return szData

    End Function


#End Region

#Region "Protected Properties"

    Protected ReadOnly Property Request() As System.Web.HttpRequest
        Get
            Return m_request
        End Get
    End Property

    Protected ReadOnly Property Session() As System.Web.SessionState.HttpSessionState
        Get
            Return m_session
        End Get
    End Property

    ''' <summary>
    ''' Reads the vault from the session key "oVault". It returns Nothing if Init has not run or the
    ''' key is absent.
    ''' </summary>
    Protected ReadOnly Property Vault() As MFilesAPI.Vault
        Get
            Return CType(Session("oVault"), MFilesAPI.Vault)
        End Get
    End Property

    Protected ReadOnly Property ListingCondition() As CMFListingCondition
        Get
            Return m_oListingCondition
        End Get
    End Property


#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Emits a script block that declares empty per-row arrays for the page's scripts to fill. It
    ''' also sets the site base URL, the two prompt captions, the vault ID and the current view mode
    ''' as JavaScript variables.
    ''' </summary>
    Protected Function GetJavaScriptVariables() As String

        Dim szHost As String = Request.Url.Host
        Dim szAppPath As String = Request.ApplicationPath
        Dim szData As String = ""

        'create web address for site
        szData = Request.Url.Scheme & "://" & szHost & szAppPath
        ' The URL is built from the request's scheme, host and application path before the path
        ' helper is applied, so the port is not included.
        szData = PathAppendSlash(szData)

        'output javascript-arrays for selections
        Dim szDataJS As String = ""
        szDataJS &= "<script language='javascript'>"
        szDataJS &= "var arrObjVers = Array();"
        szDataJS &= "var arrObjIDs = Array();"
        szDataJS &= "var arrFileIDs = Array();"
        szDataJS &= "var arrFileVers = Array();"
        szDataJS &= "var arrIsFile = Array();"
        szDataJS &= "var arrIsSFD = Array();"
        szDataJS &= "var arrIsLatest = Array();"
        szDataJS &= "var arrIsCheckedOutToMe = Array();"
        szDataJS &= "var arrIsCheckedOutToOther = Array();"
        szDataJS &= "var arrObjTypes = Array();"
        szDataJS &= "var arrFileNames = Array();"
        szDataJS &= "var arrCanHaveFiles = Array();"
        szDataJS &= "var arrHasSubtypes = Array();"

        szDataJS &= "var szSitePath = new String( """ & szData & """ );"

        szDataJS &= "var szResPromptLink = new String( """ & resPromptLink & """ );"
        szDataJS &= "var szResPromptFileName = new String( """ _
            & resPromptFileName & """ );"

        ' When the session has no "iVaultID", CInt of Nothing yields 0, so the script sees
        ' iVaultID = 0.
        szDataJS &= "var iVaultID = " & CInt(Session("iVaultID")) & ";"

        szDataJS &= "var iViewMode = " & CStr(GetCurrentViewMode(Session)) & ";" & vbCrLf

        Return szDataJS

    End Function

    Private Function IsRefreshButtonVisible() As Boolean
        ' CBool of a missing session value is False, so the refresh button stays hidden unless
        ' "bShowRefreshButton" was set.
        Return CBool(Session("bShowRefreshButton"))
    End Function
#End Region

#Region "private variables"
    Private m_request As System.Web.HttpRequest
    Private m_session As System.Web.SessionState.HttpSessionState

    Protected resPromptLink As String
    Protected resPromptFileName As String
    Protected resRefresh As String
    Protected resResumePreviousListing As String

#End Region

End Class
