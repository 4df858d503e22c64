' Builds the HTML table for a listing of property folders: a header row with a single title
' column, then one row per folder with an icon and the folder's display text. PrintListing takes
' the script text from GetJavaScriptVariables, and PrintNormalViewListing closes that script block
' and puts it in front of the table. Rows come from the FolderNameListing and Expression handed to
' the constructor. The order is reversed when column 0 is the sorted column and its flag is set.
' Initialized restores that sorted column from the session.
Imports System.Web.HttpContext
Imports System.Web.HttpUtility
Imports System.Web
Imports MFilesAPI
Imports GARTANO.Helper

Public Class CMFPropertyFolderListing
    Inherits CMFListing
    Private m_oFolderNames As FolderNameListing
    Private m_expression As Expression
    ''' <summary>
    ''' The folder names and expression are only kept here; every row rendered later is built from
    ''' them, so both must be set before PrintListing is called.
    ''' </summary>
    Public Sub New(ByVal oListingCondition As CMFListingCondition, ByVal oFolderNames As FolderNameListing, ByVal expression As Expression)
        MyBase.New(oListingCondition)
        m_oFolderNames = oFolderNames
        m_expression = expression
    End Sub
    Public Overrides Function PrintListing(ByVal eViewMode As enumViewMode) As String
        Dim szRet, szJavas As String
        szJavas = ""
        ' The script text is passed ByRef and gets "</script>" appended before it is prepended to
        ' the table; szJavas in this method stays empty, so nothing extra follows.
        szRet = PrintNormalViewListing(GetJavaScriptVariables())
        PrintListing = szRet & szJavas
    End Function
    Private Function PrintNormalViewListing(ByRef szJavas As String) As String
        szJavas = szJavas & "</script>" & vbCrLf
        Dim szRet As String
        Dim i, iFirst, iLast, iIncrement As Integer
        Dim oListingCondition As CMFListingConditionPropertyFolders

        szRet = "<table width='100%' cellspacing='0' cellpadding='0' border='0'>"

        szRet = szRet & PrintListingTitles()

        Dim bRevert As Boolean = False
        ' Only column 0 can reverse the order; the value the listing condition returns for that
        ' index is taken as the descending flag.
        If ListingCondition.SortedColumn = 0 Then
            bRevert = ListingCondition(ListingCondition.SortedColumn)
        End If

        oListingCondition = ListingCondition

        iFirst = 1
        iLast = m_oFolderNames.Count
        iIncrement = 1
        ' With 3 folders the reversed loop visits 3, 2, 1; with 0 folders neither "1 To 0" nor "0
        ' To 1 Step -1" runs, so only the titles are output.
        If bRevert = True Then
            iFirst = m_oFolderNames.Count
            iLast = 1
            iIncrement = -1
        End If

        For i = iFirst To iLast Step iIncrement
            szRet = szRet & PrintPropertyFolder(m_oFolderNames(i))
        Next

        PrintNormalViewListing = szJavas & szRet & "</table>"
    End Function
    Private Function PrintListingTitles() As String
        Dim szRet As String
        szRet = ""
        szRet = szRet & "<td class='MFListingHeader'>&nbsp;</td>"
        szRet = szRet & CreateColumnTitleTag("MFListingHeader", 1, LoadResourceString(0, 26116, False), 0)
        PrintListingTitles = szRet
    End Function
    Private Function PrintPropertyFolder(ByVal tv As TypedValue) As String
        Dim szRet As String
        Dim szColIcon As String
        Dim szColValue As String
        Dim szColFolderName As String

        szRet = ""

        szRet = szRet & "<tr>"
        'icon
        szColIcon = "<td width='1%'><img width='16' height='16' src=""" & PropertyFolderIcon & """ style=""margin-right : 3px; ""/></td>"
        'value
        szColFolderName = tv.GetValueAsTextWithExpression(m_expression, MFilesAPI.MFExpandValueFlags.MFExpandValueFlagNone)
        ' The folder text is HTML-encoded so characters in a value cannot break the row markup.
        szColValue = "<td width=""100%;""><span class=""MFObj"">" & HtmlEncode(szColFolderName) & "</span></td>"
        szRet = szRet & szColIcon & szColValue
        szRet = szRet & "</tr>" & vbCrLf

        PrintPropertyFolder = szRet
    End Function
    ''' <summary>
    ''' This listing has no selectable item, so it reports an empty id and row -1.
    ''' </summary>
    Public Overrides ReadOnly Property SelectedItemId() As String
        Get
            SelectedItemId = ""
        End Get
    End Property
    Public Overrides ReadOnly Property SelectedRow() As Integer
        Get
            SelectedRow = -1
        End Get
    End Property
    Protected Overrides Sub Initialized()
        Dim iSortColumn As Integer
        ' When the session holds no saved sort column, the listing condition keeps its current
        ' column.
        If Session.Item("iSortColumn") Is Nothing = False Then
            iSortColumn = Session.Item("iSortColumn")
            ListingCondition.SortedColumn = iSortColumn
        End If
    End Sub
    Private ReadOnly Property PropertyFolderIcon() As String
        Get
            Dim dicIcons As MFDictionary
            ' Relies on the session icon dictionary having been filled earlier; the icon path goes
            ' into the src attribute unencoded.
            dicIcons = Session("dicIcons")
            PropertyFolderIcon = dicIcons("propertyfolder")
        End Get
    End Property
End Class
