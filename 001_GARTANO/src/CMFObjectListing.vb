''' -----------------------------------------------------------------------------
''' <summary>
'''     Represent the listing of document versions (one assuming all files of each
'''     document version), document version with an own file (one assuming its own
'''     file) or object files (one "file" means one file in the listing of files).
'''     Supports listing of files.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public Class CMFObjectListing
    Inherits CMFListing
    Public resConfirmUndoCheckOut, resConfirmDeletion, resPromptAddFile, resColumnName, resColumnSize, resColumnStatus As String
    Public resColumnVersion, resCheckedOut, resDocumentHistory, resDocumentRelationships, resCollectionMembers, resNoResultsToDisplay, resOpenLink, resMoreResultsAvailable As String

    Private m_oDocumentVersions As MFilesAPI.ObjectVersions
    Private m_oDocumentFiles As MFilesAPI.ObjectFiles
    ''' <summary>
    ''' Holds the title (name) and other properties of one document version.
    ''' </summary>
    ''' <remarks>defined if single document version is expected, otherwise NULL (Nothing)</remarks>
    Private m_oDocumentVersionData As MFilesAPI.ObjectVersion
    Private m_bSingleDocument As Boolean
    Private m_bEmpty As Boolean = False

    Private m_eDefaultEnumerator As enumDefaultEnumerator = enumDefaultEnumerator.edeDocumentVersionsEnumerator

    Private m_oObjectProperties As New ObjectProperties
    Private m_iSelectedRow As Integer = -1              ' See: SelectedItem
    Private m_szSelectedItem As String                  ' See: SelectedItem

    Private Const NULL_CONSTANT As String = "null"

    Public Enum enumDefaultEnumerator As Integer
        edeDocumentVersionsEnumerator = 1
        edeDocumentFilesEnumerator = 2
    End Enum

#Region " Public constructors "
    ''' ----------------------------------------------------------------------------
    ''' <example><para>Constructs the listing</para>
    '''  <code>Obj Listing = new CMFObjectListing( listing_condition, versions );</code>
    '''</example>
    ''' <summary>
    ''' Creates the listing of all versions of documents returned by the <paramref name="oDocumentVersions">document versions</paramref>.
    ''' The Image (action buttons), Icon (icon with representing the document type or file type) and Name columns are the only default columns.
    ''' Number of other columns depends on the <paramref name="oListingCondition">listing condition</paramref>.
    ''' </summary>
    ''' <param name="oListingCondition">
    ''' Shows additional data about the listing.
    ''' Affects visible columns.
    ''' </param>
    ''' <param name="oDocumentVersions">
    ''' Versions of documents, which form the listing.
    ''' </param>
    ''' <seealso cref="CMFDocEnumerator">Holds the input data structure</seealso>
    ''' <seealso cref="CMFListingCondition">Holds the listing condition</seealso>
    ''' <remarks>
    '''     The object is not ownered by the created object. The object can be
    '''     removed (unloaded) or used elsewhere while the created object uses the
    '''     data. Therefore the <paramref name="oDocumentVersions">oDocumentVersions</paramref> can not be a local
    '''     object.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal oListingCondition As CMFListingCondition, ByRef oDocumentVersions As MFilesAPI.ObjectVersions)
        MyBase.New(oListingCondition)

        If IsNothing(oDocumentVersions) Then
            Throw New NullReferenceException
        End If

        ' Remember the collection of document versions for the listing
        m_oDocumentVersions = oDocumentVersions

        ' This is listing of more document versions than one
        m_bSingleDocument = False

        m_eDefaultEnumerator = enumDefaultEnumerator.edeDocumentVersionsEnumerator
    End Sub

    ''' ----------------------------------------------------------------------------
    ''' <example><para>Constructs the listing of the one document version. </para>
    '''  <code>listing = new CMFObjectNames( listing_condition, one_document_versions, object_files, Documents_Enumerator )</code>
    '''</example>
    ''' <summary>
    ''' Creates the listing of the <paramref name="oDocumentVersionsData">document version</paramref> with
    ''' its <paramref name="oDocumentFiles">files</paramref>. The one <paramref name="oDocumentVersionsData">document version</paramref>
    ''' call be represented as one file (<paramref name="eDefaultEnumerator">eDefaultEnumerator</paramref> is 
    ''' <see cref="enumDefaultEnumerator.edeDocumentFilesEnumerator">Files' enumerator</see>), or one document version, which contains more files 
    ''' (<paramref name="eDefaultEnumerator">eDefaultEnumerator</paramref> is 
    ''' <see cref="enumDefaultEnumerator.edeDocumentVersionsEnumerator">Document Versions' enumerator</see>).
    ''' The columns listing bahavoiur is the same as for more than one document version listing.
    ''' </summary>
    ''' <param name="oListingCondition">
    ''' Shows additional data about the listing.
    ''' Affects visible columns.
    ''' </param>
    ''' <param name="oDocumentVersionsData">
    ''' Data (such as title, properties...) about the document version to list for.
    ''' </param>
    ''' <param name="oDocumentFiles">
    ''' Files of the given document version.
    ''' </param>
    ''' <param name="eDefaultEnumerator">
    ''' Defines how many items within the listing should be represented:
    ''' <list type="bullet"><item>One document version or one file</item></list>
    ''' </param>
    ''' <seealso cref="CMFDocEnumerator">Holds the input data structure</seealso>
    ''' <seealso cref="CMFListingCondition">Holds the listing condition</seealso>
    ''' <seealso cref="enumDefaultEnumerator.edeDocumentVersionsEnumerator">Default enumerator for the listing is set to represent all files</seealso>
    ''' <seealso cref="enumDefaultEnumerator.edeDocumentFilesEnumerator">Default enumerator for the listing is set to represent the one file</seealso>
    ''' <remarks>
    '''     The <Underline>object is not ownered</Underline> by the created object. The object can be
    '''     removed (unloaded) or used elsewhere while the created object uses the
    '''     data. Therefore the <paramref name="oDocumentVersionsData">oDocumentVersionsData</paramref> and
    '''     <paramref name="oDocumentFiles">oDocumentFiles</paramref> can not be a local
    '''     object.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal oListingCondition As CMFListingCondition, ByRef oDocumentVersionsData As MFilesAPI.ObjectVersion, ByRef oDocumentFiles As MFilesAPI.ObjectFiles, ByVal eDefaultEnumerator As enumDefaultEnumerator)
        MyBase.New(oListingCondition)

        If IsNothing(oDocumentVersionsData) Then
            Throw New NullReferenceException
        End If

        If IsNothing(oDocumentFiles) Then
            Throw New NullReferenceException
        End If

        ' Remember the collection of document versions for the listing - in case of set, it is file
        m_oDocumentVersionData = oDocumentVersionsData
        m_oDocumentFiles = oDocumentFiles
        ' This is listing of the one document version
        m_bSingleDocument = True

        m_eDefaultEnumerator = eDefaultEnumerator
    End Sub

    Public Sub New(ByVal oListingCondition As CMFListingCondition)
        MyBase.New(oListingCondition)

        m_bEmpty = True
    End Sub
#End Region

#Region " Listing "
#Region " Public functions "
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Return the Javascript enclosed by the &lt;script&gt; tag. The javascript
    ''' contains all the variables which are needed on the client side, when the
    ''' javascript functions are performed.
    ''' </summary>
    ''' <returns>Javascript variables.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PrintListing(ByVal eViewMode As Helper.enumViewMode) As String
        Dim szOutput As String = ""
        Dim szJavas As String = GetJavaScriptVariables()

        ' rozliseni typu vypisu objektu
        Select Case eViewMode
            Case Helper.enumViewMode.evmNormalView
                szOutput = szOutput & PrintNormalViewListing(szJavas)
            Case Helper.enumViewMode.evmThumbnailsView
                szOutput = szOutput & PrintThumbnailsView(szJavas)
        End Select

        szOutput = szOutput & PrintButtons()

        PrintListing = szJavas & szOutput
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns row ID (= index in all the javascript arrays) of row which was listed if the
    ''' listing was made same way (same listing condition and same referred set of documents
    ''' or files). 
    ''' </summary>
    ''' <returns>Row in the listing which was selected previously</returns>
    ''' <see cref="SelectedItemId">Returns object ID of selected item. Use it if you search between all listings, else use this item.</see>
    ''' <remarks>See <see cref="SelectedItemId">SelectedItemId</see> for detail information.</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property SelectedRow() As Integer

        Get
            Return m_iSelectedRow
        End Get

    End Property

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Searches all listed objects (may be documents with more files and document versions or object files)
    ''' and returns the object by that object ID. If the object is in the HTML listing, returns object ID for 
    ''' selecting the searched object in current HTML listing.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property SelectedItemId() As String

        Get
            Return m_szSelectedItem
        End Get

    End Property
#End Region

#Region " Private functions "
#Region " Thumbnails view "
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Print the listing in the thumbnails view.
    ''' </summary>
    ''' <returns>HTML code of this listing</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function PrintThumbnailsView(ByRef szJavas As String) As String
        Dim iDocsPerRow As Integer

        Dim oDocEnumerator As CMFDocEnumerator

        Dim szOut As String = ""

        ' Print table header
        szOut = szOut & "<table width='100%' cellspacing='0' cellpadding='0' border='0'>"
        szOut = szOut & PrintListingTitles(ListingCondition.GetListingInfo(Session))
        szOut = szOut & "</table>"

        Dim iIndex As Integer = 0
        ' Choose enumerator
        oDocEnumerator = GetDefaultEnumerator()

        Dim iDocPosition As Integer = 1

        szOut = szOut & "<table cellspacing='2' cellpadding='2' border='0'>"

        iDocsPerRow = CInt(Session("iThumbnailViewColumns"))

        Dim bLatestVersion As Boolean
        Dim bPrintDocumentStatus As Boolean

        While oDocEnumerator.MoveNext()
            If (iDocPosition - 1) Mod iDocsPerRow = 0 Then
                szOut = szOut & "<tr>"
            End If
            szOut = szOut & "<td>"

            bPrintDocumentStatus = True
            If (IsCurrentListingShowHistory() And (oDocEnumerator.CheckedOutVersion <> oDocEnumerator.ObjVersion.Version)) Then
                bPrintDocumentStatus = False
            ElseIf Not IsObjectStatusVisible() Then
                bPrintDocumentStatus = False
            End If

            szOut = szOut & PrintOneThumbnail(oDocEnumerator, iDocPosition, bPrintDocumentStatus)
            szOut = szOut & "</td>"

            bLatestVersion = oDocEnumerator.IsCurrentLatestVersion
            If oDocEnumerator.IsDocument Then
                Dim oDocVer As MFilesAPI.ObjectVersion = CType(oDocEnumerator.Current, MFilesAPI.ObjectVersion)
                If oDocVer.SingleFile Then
                    ' Add document data into IDs
                    szJavas = szJavas & GetJavas(oDocVer, oDocVer.Files.Item(1), bLatestVersion, iDocPosition)
                Else
                    ' Add document data into IDs
                    szJavas = szJavas & GetJavas(oDocVer, Nothing, bLatestVersion, iDocPosition)
                End If
            Else
                ' Add document data into IDs
                Dim oDocFile As MFilesAPI.ObjectFile = CType(oDocEnumerator.Current, MFilesAPI.ObjectFile)
                szJavas = szJavas & GetJavas(oDocEnumerator.Document, oDocFile, bLatestVersion, iDocPosition)
            End If

            If iDocPosition Mod iDocsPerRow = 0 Then
                szOut = szOut & "</tr>"
            End If

            iDocPosition = iDocPosition + 1
        End While

        szOut = szOut & "</table>"

        ' Print ending </script> tag
        szJavas = szJavas & "</script>"

        PrintThumbnailsView = szOut
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Print one thumbnail image with document or file name and options menu.
    ''' </summary>
    ''' <returns>HTML code of one thumbnail</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function PrintOneThumbnail(ByVal oDocEnumerator As CMFDocEnumerator, _
                                        ByVal iRowID As Integer, _
                                        ByVal bPrintStatus As Boolean) As String
        Dim szHTML As String
        Dim szStyleID As String
        Dim szTitle As String
        Dim szAttr As String
        Dim szIDsOfDocument As String
        Dim iFileID As Integer = -1 ' not referencing only to one file ob all files

        ' Document title
        Dim szDocTitle As String = GetObjectNameAndOpenLink( _
        oDocEnumerator.Document, 20, iRowID, False)
        Dim szDocTitleFull As String = GetObjectNameAndOpenLink( _
        oDocEnumerator.Document, 0, iRowID, True)

        ' Change document title to file if relevant
        If Not oDocEnumerator.IsDocument Then
            With CType(oDocEnumerator.Current, MFilesAPI.ObjectFile)
                iFileID = .ID
            End With
            With CType(oDocEnumerator.Current, MFilesAPI.ObjectFile)
                szDocTitle = GetObjectFileNameAndOpenLink(CType(oDocEnumerator.Current, MFilesAPI.ObjectFile), 20, iRowID, True)
                szDocTitleFull = GetObjectFileNameAndOpenLink(CType(oDocEnumerator.Current, MFilesAPI.ObjectFile), 0, iRowID, False)
            End With
        End If

        ' Id atribute of the thumbnail image
        szStyleID = "'title_" & iRowID & "'"

        ' Conect this thumbnail to onClick=JS function and onDblClick native Javascript handler
        szAttr = "onClick=""javascript:MFItemClicked( document.getElementById( " & szStyleID & " ), " _
        & iRowID & " );"""
        szTitle = "OnDblClick='javascript:MFItemDoubleClicked(" & iRowID & ");'"

        ' Combine the HTML atributes for the <img ... />
        szAttr = szAttr & " " & szTitle

        ' Names of all sent attributes to the thumbnail
        szIDsOfDocument = Helper.GenerateObjectIdentificationParameters(oDocEnumerator.Document, iFileID)

        ' Document title for <img> tag
        Dim szIMGTitle As String = szDocTitleFull

        ' HTML of entire thumbnail with one image and document name below it
        ' and the document status under it
        szHTML = "<table cellspacing='0' cellpadding='1' border='0'>"

        szHTML = szHTML & "<tr>"
        szHTML = szHTML & "<td>"
        szHTML = szHTML & "<img width='128px' height='128px' src='thumbnail.aspx?" & szIDsOfDocument & "' " _
        & szAttr & " title='" & szIMGTitle & "'>"
        szHTML = szHTML & "</td>"
        szHTML = szHTML & "</tr>"

        szHTML = szHTML & "<tr>"
        szHTML = szHTML & "<td align='center'>"
        szHTML = szHTML & szDocTitle
        szHTML = szHTML & "</td>"
        szHTML = szHTML & "</tr>"

        szHTML = szHTML & "<tr>"
        szHTML = szHTML & "<td class='MFListCols' align='center'>"
        szHTML = szHTML & GetDocumentStatusString(oDocEnumerator.Document, 22, bPrintStatus)
        szHTML = szHTML & "</td>"
        szHTML = szHTML & "</tr>"

        szHTML = szHTML & "</table>"

        PrintOneThumbnail = szHTML
    End Function
#End Region ' Print in thumbnails view

#Region " Normal view "
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Print the listing.
    ''' </summary>
    ''' <returns>HTML code of this listing</returns>
    ''' <remarks>
    ''' Sets selected item properties (selected row, selected object) if the distinguished selected object is passed before.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function PrintNormalViewListing(ByRef szJavas As String) As String
        Dim szOutput As String = "<table width='100%' cellspacing='0' cellpadding='0' border='0'>"

        szOutput = szOutput & PrintListingTitles(ListingCondition.GetListingInfo(Session))

        ' jmeno objektu ve stromove strukture
        Dim oDocumentEnumerator As CMFDocEnumerator
        Dim oSelectedObject As MFilesAPI.ObjVer = CType(Session("SelectedObject"), MFilesAPI.ObjVer)

        oDocumentEnumerator = New CMFDocumentVersionDataEnumerator
        oDocumentEnumerator = GetDocumentVersionsEnumerator()

        Dim lNumRows As Integer = 0
        Dim bPrintDocumentStatus As Boolean = True
        Dim oDoc As MFilesAPI.ObjectVersion
        Dim oObjVer As MFilesAPI.ObjVer
        Dim szSelected As String = NULL_CONSTANT
        Dim iSelected As Integer = -1

        While oDocumentEnumerator.MoveNext()
            bPrintDocumentStatus = True
            oDoc = oDocumentEnumerator.Document
            If (IsCurrentListingShowHistory() And (oDoc.CheckedOutVersion <> oDoc.ObjVer.Version)) Then
                bPrintDocumentStatus = False
            ElseIf Not IsObjectStatusVisible() Then
                bPrintDocumentStatus = False
            End If

            If Not IsNothing(oSelectedObject) Then
                ' Check if this is the selected object
                oObjVer = oDocumentEnumerator.ObjVersion
                If oSelectedObject.Type = oObjVer.Type _
                And oSelectedObject.ID = oObjVer.ID _
                And (Not IsCurrentListingShowHistory() Or oSelectedObject.Version = oObjVer.Version) Then
                    szSelected = "'title_" & lNumRows & "'"
                    iSelected = lNumRows
                End If
            End If

            ' PrintOneDoc moves lNumRows past the rows it prints.
            szOutput = szOutput & PrintOneDoc(oDocumentEnumerator, lNumRows, szJavas, bPrintDocumentStatus)
        End While

        ' Selected item
        m_szSelectedItem = szSelected
        m_iSelectedRow = iSelected

        ' print the ending tag of the script
        szJavas = szJavas & "</script>" & vbNewLine

        szOutput = szOutput & "<tr>"
        szOutput = szOutput & "<td class='MFListingIcons'>&nbsp;</td>"
        szOutput = szOutput & "<td class='MFListingIcons'>&nbsp;</td>"
        szOutput = szOutput & "<td class='MFObjectIcon'>&nbsp;</td>"
        szOutput = szOutput & "<td class='MFObjectIcon'>&nbsp;</td>"
        szOutput = szOutput & "<td class='MFObj'>&nbsp;</td>"
        szOutput = szOutput & "<td class='MFListCols'>&nbsp;</td>"
        szOutput = szOutput & PrintEmptyColumnForEachDynamicColumn()
        If IsObjectSizeVisible() Then
            szOutput = szOutput & "<td class='MFListCols' style='text-align:right;'>&nbsp;</td>"
        End If

        szOutput = szOutput & "<td class='MFListCols' style='width:100%;'>&nbsp;</td>"
        szOutput = szOutput & "</tr>"

        szOutput = szOutput & "</table>"

        PrintNormalViewListing = szOutput

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Print one document or more. Return the javascript. Increments the row ID.
    ''' If the enumerator enumerates more than one document, it prints all.
    ''' </summary>
    ''' <returns>HTML code of this listing</returns>
    ''' <param name="oObjEnumerator">enumerator</param>
    ''' <param name="iRowID">row id - may be increment</param>
    ''' <param name="bPrintStatus">Document status - it true, the status of the document 
    ''' is printed.</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function PrintOneDoc(ByRef oObjEnumerator As CMFDocEnumerator, _
                                 ByRef iRowID As Integer, _
                                 ByRef szJavas As String, _
                                 ByVal bPrintStatus As Boolean) As String


        ' jmeno souboru / connecteru / dokumentu
        Dim bLatestVersion As Boolean

        Dim szTitleOut As String = ""

        Dim oDocVer As MFilesAPI.ObjectVersion
        oDocVer = oObjEnumerator.Document

        Dim szTitle As String = System.Web.HttpUtility.HtmlEncode(oDocVer.Title)

        Dim szVerNum As String = "&nbsp;"

        ' Column with number of version
        If IsCurrentListingShowHistory() Then   ' Show the number of version only if showing version history (so more versions may be visible).
            szVerNum = oDocVer.ObjVer.Version
        End If

        Dim szDocStatus As String = "&nbsp;"

        ' Column with document status
        szDocStatus = GetDocumentStatusString(oDocVer, 0, bPrintStatus)

        Dim szSrcIcon As String = ""
        If oDocVer.HasRelationshipsFromThis Then
            szSrcIcon = "Res/RelationshipsFrom.png"
        End If

        If oDocVer.HasRelationshipsToThis Then
            szSrcIcon = "Res/RelationshipsTo.png"
        End If

        If oDocVer.HasRelationshipsToThis And oDocVer.HasRelationshipsFromThis Then
            szSrcIcon = "Res/RelationshipsFromAndTo.png"
        End If

        Dim szIMGTitle As String = "&nbsp;"

        If oDocVer.HasRelationshipsFromThis Or oDocVer.HasRelationshipsToThis Then
            szIMGTitle = "<a href='javascript:MFShowRelationships(" & iRowID & ");'><img width='16' height='16' src='" & szSrcIcon & "' border='0'></a>"
        End If

        bLatestVersion = oObjEnumerator.IsCurrentLatestVersion

        ' Print only one file
        If oDocVer.SingleFile Then
            Dim szObjVerType As String
            Dim szSize As String
            Dim szJpg As String

            szObjVerType = System.Web.HttpUtility.HtmlEncode(oDocVer.Files.Item(1).Extension)
            ' Size can be printed only if the document (file) is singlye and only one listed
            szSize = "&nbsp;"
            If IsObjectSizeVisible() Then
                szSize = GetFormattedFileSize(oDocVer.Files.Item(1))
            End If

            szTitle = GetObjectNameAndOpenLink(oObjEnumerator.Document, ObjectListingNameLength, iRowID, False)

            szJavas = szJavas & GetJavas(oDocVer, oDocVer.Files.Item(1), bLatestVersion, iRowID)

            szJpg = GetIconByName(szObjVerType)

            ' Name of the object with appropriate icon
            szTitleOut = szTitleOut & "<tr id='tr_" & iRowID & "'>"
            szTitleOut = szTitleOut & "<td class='MFListingIcons'>" & szIMGTitle & "</td>"
            szTitleOut = szTitleOut & "<td class='MFListingIcons'>&nbsp;</td>"
            szTitleOut = szTitleOut & "<td class='MFObjectIcon'><img width='16' height='16' src='" & szJpg & "' border='0' alt=''></td>"
            szTitleOut = szTitleOut & "<td colspan='2' valign='middle'>" & szTitle & "</td>"
            szTitleOut = szTitleOut & "<td class='MFListCols' style='text-align:center;'>" & szVerNum & "</td>"

            ' Print dynamic colums according to visible columns for this listing
            szTitleOut = szTitleOut & PrintDynamicColumnsOfRowForSFD(oDocVer)

            If IsObjectSizeVisible() Then
                szTitleOut = szTitleOut & "<td class='MFListCols' style='text-align:right;'>" & szSize & "</td>"
            End If

            szTitleOut = szTitleOut & "<td class='MFListCols' style='width:100%;'>" & szDocStatus & "</td>"
            szTitleOut = szTitleOut & "</tr>"

            iRowID = iRowID + 1

        Else ' Print all files of the document version
            Dim bHidden As Boolean
            Dim oFileEnumerator As CMFDocumentFileEnumerator
            Dim oFile As MFilesAPI.ObjectFile
            Dim szJpg As String
            Dim szExpandRows As String
            Dim szPlusFiles As String

            szTitle = GetObjectNameAndOpenLink(oObjEnumerator.Document, ObjectListingNameLength, iRowID, False)

            szJavas = szJavas & GetJavas(oDocVer, Nothing, bLatestVersion, iRowID)

            bHidden = False
            If oDocVer.Files.Count = 0 Then
                bHidden = True
            End If

            szExpandRows = "Javascript:MFShowHideRows(this, " & iRowID & "," & oDocVer.Files.Count & ")"
            ' Use icon of document type
            szJpg = "objecttypeicon.aspx?objtype=" & oDocVer.ObjVer.Type

            szPlusFiles = "&nbsp;"
            If Not bHidden And Not ListingCondition.ExpandMFDs Then
                szPlusFiles = "<img width='19' height='16' src='Res/plusik.gif' border='0' onClick='" & szExpandRows & "'>"
            End If

            szTitleOut = szTitleOut & "<tr id='tr_" & iRowID & "'>"
            szTitleOut = szTitleOut & "<td class='MFListingIcons'>" & szIMGTitle & "</td>"
            szTitleOut = szTitleOut & "<td class='MFListingIcons'>" & szPlusFiles & "</td>"
            szTitleOut = szTitleOut & "<td class='MFObjectIcon'><img width='16' height='16' src='" & szJpg & "' border='0'></td>"
            szTitleOut = szTitleOut & "<td colspan='2' valign='middle'>" & szTitle & "</td>"
            szTitleOut = szTitleOut & "<td class='MFListCols' style='text-align:center;'>" & szVerNum & "</td>"

            ' Print dynamic colums according to visible columns for this listing
            szTitleOut = szTitleOut & PrintDynamicColumnsOfRowForSFD(oDocVer)

            If IsObjectSizeVisible() Then
                szTitleOut = szTitleOut & "<td class='MFListCols' style='text-align:right;'>&nbsp;</td>"
            End If

            szTitleOut = szTitleOut & "<td class='MFListCols' style='width:100%;'>" & szDocStatus & "</td>"
            szTitleOut = szTitleOut & "</tr>"

            iRowID = iRowID + 1

            oFileEnumerator = oObjEnumerator.GetDocumentFilesEnumerator()
            While oFileEnumerator.MoveNext()
                oFile = CType(oFileEnumerator.Current, MFilesAPI.ObjectFile)
                ' Jmena souboru v odkaslych radcich

                szTitle = GetObjectFileNameAndOpenLink(oFile, 0, iRowID, True)


                ' Icon of the file
                szJpg = GetIconByName(oFile.Extension)

                ' Create Javascript data
                szJavas = szJavas & GetJavas(oDocVer, oFile, bLatestVersion, iRowID)

                ' Option whether to show or hide files of a documents.
                If ListingCondition.ExpandMFDs Then
                    szTitleOut = szTitleOut & "<tr id='tr_" & iRowID & "'>"
                Else
                    szTitleOut = szTitleOut & "<tr style='display:none;' id='tr_" & iRowID & "'>"
                End If

                ' Print resized title of the object
                szTitleOut = szTitleOut & "<td class='MFListingIcons'>&nbsp;</td>"
                szTitleOut = szTitleOut & "<td class='MFListingIcons'>&nbsp;</td>"
                szTitleOut = szTitleOut & "<td class='MFObjectIcon'>&nbsp;</td>"

                szTitleOut = szTitleOut & "<td class='MFObjectIcon'><img width='16' height='16' src='" & szJpg & "' border='0'></td>"
                szTitleOut = szTitleOut & "<td valign='middle'>" & szTitle & "</td>"
                szTitleOut = szTitleOut & "<td class='MFListCols'>&nbsp;</td>"

                ' Print dynamic colums according to visible columns for this listing
                szTitleOut = szTitleOut & PrintDynamicColumnsOfRowForSFD(oDocVer)

                ' Print resized size of the file
                Dim szSize As String = GetFormattedFileSize(oFile)

                If IsObjectSizeVisible() Then
                    szTitleOut = szTitleOut & "<td class='MFListCols' style='text-align:right;'>" & szSize & "</td>"
                End If

                szTitleOut = szTitleOut & "<td class='MFListCols' style='width:100%;'>&nbsp;</td>"
                szTitleOut = szTitleOut & "</tr>"
                iRowID = iRowID + 1
            End While
        End If

        ' Document or file
        PrintOneDoc = szTitleOut & vbNewLine

    End Function

    ''' <summary>
    ''' Print the values of all visible collumns for entity given by its <paramref name="oDoc">document version data</paramref> as
    ''' cells of a table row.
    ''' </summary>
    ''' <param name="oDoc">Document version data, or file (using its document), to list</param>
    ''' <returns>Table row with cells (as string)</returns>
    ''' <remarks></remarks>
    Private Function PrintDynamicColumnsOfRowForSFD(ByRef oDoc As MFilesAPI.ObjectVersion) As String
        Dim szOut As String = ""
        Dim szCell As String = ""
        Dim lPropID As Long
        Dim aColumns As Long()

        aColumns = VisibleColumns
        For Each lPropID In aColumns

            ' Get the value of the property
            With m_oObjectProperties
                szCell = .GetValueOfPropertyAsString(oDoc.ObjVer, CInt(lPropID))
            End With

            If szCell & "" = "" Then
                szCell = "&nbsp;"
            End If

            szOut = szOut & "<td class='MFListCols'>" _
            & "<nobr>" & szCell & "</nobr>" _
            & "</td>"
        Next
        Return szOut
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Get javascript for one or all files of a document version.
    ''' </summary>
    ''' <returns>HTML code of this listing</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function GetJavas(ByRef oDoc As MFilesAPI.ObjectVersion, ByRef oFile As MFilesAPI.ObjectFile, ByVal bLatestVersion As Boolean, ByVal iRowID As Integer) As String
        Dim szJavas As String = ""

        Dim bys() As Byte ' byte array
        bys = oDoc.ObjVer.Serialize()

        ' Script sends the serialized object ID to the server which returns the serialized object during loading the object details
        Dim szObjIDSerialized As String
        szObjIDSerialized = Helper.SerializeByteArray(bys)

        Dim szFileID As String = NULL_CONSTANT
        Dim szFileVer As String = NULL_CONSTANT
        Dim szIsFile As String = "0"
        Dim szIsCheckedOutToMe As String = "0"
        Dim szIsSFD As String = "0"
        Dim szIsCheckedOutToOther As String = "0"
        Dim szObjType As String
        Dim szIsLatestVersion As String = "0"

        If IsCheckedOutToMe(oDoc) Then
            szIsCheckedOutToMe = "1"
        End If

        If oDoc.SingleFile Then
            szIsSFD = "1"
        End If

        ' Je titul odemcen a nejsem na novejsi verzi dokumentu / zamek je drzen na zcela jine verzi dokumentu ?
        ' Zde se testuje jen objekt bez quaziobjektu (dokumentu)
        If Not IsCheckedOutToMe(oDoc) And Not oDoc.CheckedOutTo = 0 Then
            szIsCheckedOutToOther = "1"
        End If

        ' Typ objektu
        szObjType = oDoc.ObjVer.Type

        If bLatestVersion Then
            szIsLatestVersion = "1"
        End If

        Dim szFileName As String = NULL_CONSTANT
        Dim szCanHaveFiles As String = "0"
        Dim szHasSubtypes As String = "0"
        If Not IsNothing(oFile) Then
            szFileID = oFile.ID
            szFileVer = oFile.Version

            szIsFile = "1"

            If Not String.IsNullOrEmpty(oFile.Extension) Then
                szFileName = oFile.Title & "." & oFile.Extension
            Else
                szFileName = oFile.Title
            End If
            ' Escape the filename for a script string literal - need for function receiving filename as string
            ' (e.g. disabled() )
            szFileName = EncodeScriptString(szFileName)
        End If
        ' Typ objektu
        Dim oType As MFilesAPI.ObjType
        oType = GetObjType(oDoc.ObjVer.Type)

        If oType.CanHaveFiles Then
            szCanHaveFiles = "1"
        End If

        If HasSubtypes(oType.ID) Then
            szHasSubtypes = "1"
        End If

        szJavas = szJavas & "arrObjVers[" & iRowID & "]=""" & szObjIDSerialized & """;"
        szJavas = szJavas & "arrObjIDs[" & iRowID & "]=""" & oDoc.ObjVer.ID & """;"
        szJavas = szJavas & "arrFileIDs[" & iRowID & "]=" & szFileID & ";"
        szJavas = szJavas & "arrFileVers[" & iRowID & "]=" & szFileVer & ";"
        szJavas = szJavas & "arrIsFile[" & iRowID & "]=" & szIsFile & ";"
        szJavas = szJavas & "arrIsSFD[" & iRowID & "]=" & szIsSFD & ";"
        szJavas = szJavas & "arrIsLatest[" & iRowID & "]=" & szIsLatestVersion & ";"
        szJavas = szJavas & "arrIsCheckedOutToMe[" & iRowID & "]=" & szIsCheckedOutToMe & ";"
        szJavas = szJavas & "arrIsCheckedOutToOther[" & iRowID & "]=" & szIsCheckedOutToOther & ";"
        szJavas = szJavas & "arrObjTypes[" & iRowID & "]=" & szObjType & ";"
        szJavas = szJavas & "arrFileNames[" & iRowID & "]=""" & szFileName & """;"
        szJavas = szJavas & "arrCanHaveFiles[" & iRowID & "]=" & szCanHaveFiles & ";"
        szJavas = szJavas & "arrHasSubtypes[" & iRowID & "]=" & szHasSubtypes & ";"

        GetJavas = szJavas & vbNewLine

    End Function

    Private Shared Function EncodeScriptString(ByVal szValue As String) As String
        Dim oBuilder As New System.Text.StringBuilder(szValue.Length)
        For Each c As Char In szValue
            Dim iCode As Integer = AscW(c)
            If iCode < 32 OrElse iCode = &H2028 OrElse iCode = &H2029 _
            OrElse c = "\"c OrElse c = """"c OrElse c = "'"c _
            OrElse c = "<"c OrElse c = ">"c OrElse c = "&"c Then
                oBuilder.Append("\u").Append(iCode.ToString("x4"))
            Else
                oBuilder.Append(c)
            End If
        Next
        Return oBuilder.ToString()
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Decides if the document version is checked out to the current user.
    ''' </summary>
    ''' <returns>true if document version is checked out to current user,
    ''' else false</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function IsCheckedOutToMe(ByVal oDoc As MFilesAPI.ObjectVersion) As Boolean

        ' Je-li verze totozna s verzi, ktera je zamknuta, je dokument zamknut momentalnim uzivatelem
        ' Je-li zamceno na ID 0, pak neni zamknuto
        Dim bCheckedOutToMe As Boolean = False

        If oDoc.ObjVer.Version = oDoc.CheckedOutVersion And Not oDoc.CheckedOutTo = 0 Then
            bCheckedOutToMe = True
        End If

        IsCheckedOutToMe = bCheckedOutToMe
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Decides if the listing title shows the version (is in history mode).
    ''' </summary>
    ''' <returns>true the version is visible, false if the version is invisible.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function IsVersionColumnVisible() As Boolean
        Dim bVisible As Boolean = False
        If IsCurrentListingShowHistory() Then
            bVisible = True
        End If
        Return bVisible
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Shows, if current document version listing is the version history
    ''' for the document. In this case will be listed more versions as rows.
    ''' </summary>
    ''' <returns>True if current documents listing is document history, 
    ''' false if each row of the listing equals one documento to system</returns>
    ''' <remarks>OK</remarks>
    ''' -----------------------------------------------------------------------------
    Private Function IsCurrentListingShowHistory() As Boolean
        IsCurrentListingShowHistory = False
        If IsArray(Session("arrListingConditions")) Then
            If TypeOf Me.ListingCondition Is CMFListingConditionShowHistory Then
                IsCurrentListingShowHistory = True
            End If
        End If
    End Function

    Private Function IsObjectStatusVisible() As Boolean
        Return Helper.GetShowState(Session, ListingCondition.View)
    End Function

    Private Function IsObjectSizeVisible() As Boolean
        Return Helper.GetShowSize(Session, ListingCondition.View)
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns count of columns in the listing. Changes number of visible columns
    ''' in the table.
    ''' </summary>
    ''' <returns>Returns the count of visible columns.</returns>
    ''' -----------------------------------------------------------------------------
    Public Function GetColumnCount() As Integer
        Dim iColumnCount As Integer = 0
        iColumnCount = iColumnCount + 3             ' Columns: Image (inside it Relationships icon), Icon, Name
        iColumnCount = iColumnCount + 1             ' Column: Version (note: it is always displayed, but its content may be invisible (empty))
        iColumnCount = iColumnCount + VisibleColumns.Length
        If IsObjectSizeVisible() Then
            iColumnCount = iColumnCount + 1         ' Column: Size
        End If
        iColumnCount = iColumnCount + 1             ' Status column
        Return iColumnCount
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns object type by its ID.
    ''' </summary>
    ''' <param name="iID">ID of the object type</param>
    ''' <returns>finded object type</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function GetObjType(ByVal iID As Integer) As MFilesAPI.ObjType
        Return ObjectTypeCache.GetObjectType(iID)
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns if the object type has subtypes.
    ''' </summary>
    ''' <param name="iID">ID of the object type</param>
    ''' <returns>True if the object type has subtypes.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function HasSubtypes(ByVal iID As Integer) As Boolean
        Return ObjectTypeCache.HasSubtypes(iID)
    End Function

    Private ReadOnly Property ObjectTypeCache() As CMFObjectTypeCache
        Get
            Return CType(Session("oObjTypeCache"), CMFObjectTypeCache)
        End Get
    End Property

    Private Sub CreateObjectProperties()
        ' enumerator for default properties
        Dim oDefaultPropEnum As CMFDocumentVersionDataEnumerator = GetDocumentVersionsEnumerator()
        Dim arrProps As System.Array

        arrProps = oDefaultPropEnum.GetProperties(Vault)
        Dim objProps As MFilesAPI.PropertyValues
        For Each objProps In arrProps
            oDefaultPropEnum.MoveNext()
            With m_oObjectProperties
                .AddProperties(CType(oDefaultPropEnum.Current, MFilesAPI.ObjectVersion), objProps)
            End With
        Next
        oDefaultPropEnum.Reset()
    End Sub

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns document status string.
    ''' </summary>
    ''' <param name="oDoc">Document object version</param>
    ''' <param name="bPrintDocumentStatus">True, if the document status is printed.</param>
    ''' <returns>
    ''' HTML code with document status. If the <paramref name="bPrintDocumentStatus"/>
    ''' is false, return "&nbsp;" without any Checked Out information.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function GetDocumentStatusString(ByRef oDoc As MFilesAPI.ObjectVersion, ByVal iMaxStringLength As Integer, ByVal bPrintDocumentStatus As Boolean) As String
        Dim szDocStatus As String = "&nbsp;"
        If bPrintDocumentStatus Then
            Dim szStatus As String = resCheckedOut & ", " & ListingCondition.GetDocumentVersionStatus(oDoc)
            szStatus = Helper.ResizeString(szStatus, iMaxStringLength)
            If IsCheckedOutToMe(oDoc) Then
                ' Green: the document version is checked out to the current user
                szDocStatus = "<nobr><font color='green'>" & szStatus & "</font></nobr>"
            ElseIf oDoc.CheckedOutTo <> 0 Then
                ' Red: the document version is checked out to the other user
                szDocStatus = "<nobr><font color='red'>" & szStatus & "</font></nobr>"
            End If
        End If
        GetDocumentStatusString = szDocStatus
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Inserts a space after two characters (used for size of obj listing).
    ''' </summary>
    ''' <param name="oFile">the file, which resized size is to return</param>
    ''' <returns>the formatted size of the file</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function GetFormattedFileSize(ByVal oFile As MFilesAPI.ObjectFile) As String
        ' Size of the file in KB
        ' Round to the whole KBs
        Dim szSize As String = CStr(CLng(oFile.LogicalSize / 1024))

        Dim iDigit, iCnter As Integer
        iCnter = 0

        Dim szDigits As String = szSize
        szSize = ""
        For iDigit = Len(szDigits) - 1 To 0 Step -1
            szSize = szDigits(iDigit) & szSize
            If (Len(szDigits) - iDigit) Mod 3 = 0 And Not iDigit = 0 Then
                ' Put a space before each group of three digits, counted from the right
                szSize = " " & szSize
            End If
        Next
        ' Add unit
        szSize = "<nobr>" & szSize & " KB</nobr>"
        ' Size of a file in its section in the left column
        Return szSize
    End Function
#End Region ' Print in normal view
#End Region ' Private functions
#End Region ' Listing

#Region " Data structures "
    '''------------------------------------------------------------------------------
    ''' <summary>
    ''' Print titles of columns in the listing.
    ''' </summary>
    ''' <param name="szListingInfo">Info about this listing.</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function PrintListingTitles(ByVal szListingInfo As String) As String
        Dim szTitleOut As String = ""

        Dim lColumn As Integer = 0

        ' Vypis nazvu akce
        If szListingInfo.Length <> 0 Then
            szTitleOut = szTitleOut & "<tr>"
            ' Producing 2 MFListingHeader columns - used by one dynamicly generated listing column
            szTitleOut = szTitleOut & "<td class='MFListingHeader'>&nbsp;</td>"
            szTitleOut = szTitleOut & "<td class='MFListingHeader'>&nbsp;</td>"
            szTitleOut = szTitleOut & "<td class='MFListingHeader' colspan='" _
            & GetColumnCount() & "'><b>" & szListingInfo & "</b></td>"

            szTitleOut = szTitleOut & "</tr>"
            ' extra column - addition in the first row in order to be consistent with
            ' the size, which may be caused or in data columns as name, value, ...
            lColumn = lColumn + 1
        End If

        ' Vypis titulkoveho radku
        szTitleOut = szTitleOut & "<tr>" ' novy obtaria v zahlavi

        ' sloupec image
        szTitleOut = szTitleOut & "<td class='MFListingHeader' colspan='3'>&nbsp;</td>" ' 3 columns - icons and favorites and name of object

        szTitleOut = szTitleOut & "<td class='MFListingHeader' width='1%'>&nbsp;</td>"

        ' jmeno objektu
        szTitleOut = szTitleOut & CreateColumnTitleTag("MFListingHeader", 1, resColumnName, CMFListingComparer.COLUMN_TITLE)
        lColumn = lColumn + 1
        lColumn = lColumn + 1

        ' verze
        If IsVersionColumnVisible() Then
            szTitleOut = szTitleOut & CreateColumnTitleTag("MFListingHeader", 1, resColumnVersion, CMFListingComparer.COLUMN_VERSION)
            lColumn = lColumn + 1
        Else
            szTitleOut = szTitleOut & "<td class='MFListingHeader'>&nbsp;</td>"
            lColumn = lColumn + 1
        End If

        ' items in dynamic columns here
        lColumn = CMFListingComparer.COLUMN_FIRST_DYNAMIC
        szTitleOut = szTitleOut & PrintDynamicColumnTitles("MFListingHeader", lColumn)

        ' size
        If IsObjectSizeVisible() Then
            szTitleOut = szTitleOut & CreateColumnTitleTag("MFListingHeader", 1, resColumnSize, lColumn)
            lColumn = lColumn + 1
        End If

        ' document status column
        If IsObjectStatusVisible() Then
            szTitleOut = szTitleOut & CreateColumnTitleTag("MFListingHeader", 1, resColumnStatus, lColumn)
            lColumn = lColumn + 1
        Else
            szTitleOut = szTitleOut & "<td class='MFListingHeader'>&nbsp;</td>"
        End If

        szTitleOut = szTitleOut & "</tr>"

        PrintListingTitles = szTitleOut
    End Function

    '''------------------------------------------------------------------------------
    ''' <summary>
    ''' Print titles of dynamic columns in the listing. See <see cref="PrintListingTitles"/>
    ''' to get info about listing titles which are exactly defined.
    ''' </summary>
    ''' <param name="szStyle">Style name for the classes</param>
    ''' <param name="iColumn">column number (it will increase)</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function PrintDynamicColumnTitles(ByRef szStyle As String, ByRef iColumn As Integer) As String
        Dim szOut As String = ""
        Dim lPropID As Long
        Dim aColumns As Long()
        Dim oPropertyListing As PropertyListing

        oPropertyListing = PropertyListing
        aColumns = VisibleColumns
        For Each lPropID In aColumns
            Dim szTitle As String = ""
            szTitle = oPropertyListing.GetPropertyName(lPropID)
            szOut = szOut & CreateColumnTitleTag(szStyle, 1, szTitle, iColumn)
            iColumn = iColumn + 1
        Next
        Return szOut
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns enumerator for this listing.
    ''' </summary>
    ''' <returns>
    ''' The enumerator.
    ''' </returns>
    ''' <remarks></remarks>
    Public Function GetDefaultEnumerator() As CMFDocEnumerator
        If m_eDefaultEnumerator = enumDefaultEnumerator.edeDocumentVersionsEnumerator Then
            Return GetDocumentVersionsEnumerator()
        ElseIf m_eDefaultEnumerator = enumDefaultEnumerator.edeDocumentFilesEnumerator Then
            Return GetDocumentFilesEnumerator()
        Else
            Throw New InvalidOperationException
        End If
    End Function

    Private Function GetDocumentFilesEnumerator() As CMFDocumentFileEnumerator
        If m_bEmpty Then
            Return New CMFDocumentFileEnumerator()
        ElseIf Not IsNothing(m_oDocumentFiles) Then
            Return New CMFDocumentFileEnumerator(m_oDocumentFiles, m_oDocumentVersionData)
        Else
            Return New CMFDocumentFileEnumerator()
        End If
    End Function

    Private Function GetDocumentVersionsEnumerator() As CMFDocumentVersionDataEnumerator
        If m_bEmpty Then
            Return New CMFDocumentVersionDataEnumerator()
        ElseIf m_bSingleDocument Then
            Return New CMFDocumentVersionDataEnumerator(m_oDocumentVersionData, m_oDocumentFiles)
        Else
            Return New CMFDocumentVersionDataEnumerator(m_oDocumentVersions)
        End If
    End Function

    Private ReadOnly Property IsEmpty() As Boolean
        Get
            Return m_bEmpty
        End Get
    End Property

    ''' ----------------------------------------------------------------------------
    ''' <example><para>Sorts DocumentVersions or files by the given comparer.</para>
    '''  <code>Obj_Listing.Sort( new CMFDocumentVersions_ByName() );</code>
    ''' </example>
    ''' <param name="oObjComparer">Object comparer which knows how to compare objects
    ''' in this collection. for example, a comparer comparing by the object type
    ''' </param>
    ''' <remarks>
    ''' The sort method sorts the DocumentVersions by the given comparer.
    ''' Refresh Session("iSortColumn") in the calling method, before you call Sort methods!
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub Sort(ByVal oObjComparer As CMFListingComparer)
        If Not IsNothing(m_oDocumentVersions) And TypeOf oObjComparer Is DocumentVersionComparer Then
            ' comparer knows how to sort document version nicely
            m_oDocumentVersions.Sort(DirectCast(oObjComparer, MFilesAPI.IObjectComparer))
        ElseIf Not IsNothing(m_oDocumentFiles) And TypeOf oObjComparer Is CMFObjectFileComparer Then
            ' Comparer knows how to sort files nicely
            If m_oDocumentFiles.Count > 0 Then
                Dim szTitleBefore As String = m_oDocumentFiles.Item(1).Title
                m_oDocumentFiles.Sort(DirectCast(oObjComparer, MFilesAPI.IObjectFileComparer))
                Dim szTitleAfter As String = m_oDocumentFiles.Item(1).Title
            End If
        End If
    End Sub

    ''' ----------------------------------------------------------------------------
    ''' <example><para>Adds new document to this collection of documents.</para>
    '''  <code>Obj_Listing.Add( document_to_add );</code>
    ''' </example>
    ''' <param name="oObject">New document to add</param>
    ''' <remarks>
    ''' Adds the new document to this collection of <paramref name="oObject">document</paramref>.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub AddNewItem(ByRef oObject As MFilesAPI.ObjectVersion)
        m_oDocumentVersions.Add(0, oObject)
    End Sub
#End Region ' methods of copy of ObjectVersions

#Region " Thumbnails view"
#End Region ' Thumbnails view

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns name of the object (document or file) and creates the copletal open link
    ''' for this object only if the objec name is not our link.
    ''' </summary>
    ''' <param name="oDocumentVersionData">Data of the object version ot print</param>
    ''' <param name="iMaxDocNameLength">Length of maximum document name (affects only document versions which itself cannot be opened)</param>
    ''' <param name="iRowID">Number of the row in this listing</param>
    ''' <returns>String with the HTML code of the object name with link code if the 
    ''' link code belongs to this object</returns>
    ''' -----------------------------------------------------------------------------
    Private Function GetObjectNameAndOpenLink(ByVal oDocumentVersionData As MFilesAPI.ObjectVersion, _
                                              ByVal iMaxDocNameLength As Integer, _
                                              ByVal iRowID As Integer, _
                                              ByVal bReturnObjectNameOnly As Boolean) As String
        Dim szOut As String = ""
        Dim bSingleFileVersion As Boolean = False
        Dim bMultiFileVersion As Boolean = False

        bSingleFileVersion = False
        bMultiFileVersion = False
        If oDocumentVersionData.ObjVer.Type = MFilesAPI.MFBuiltInObjectType.MFBuiltInObjectTypeDocument And oDocumentVersionData.SingleFile Then
            ' A file
            bSingleFileVersion = True
            bMultiFileVersion = False
            ' Title
            szOut = oDocumentVersionData.Title
            Dim szExt As String = oDocumentVersionData.Files.Item(1).Extension
            If szExt <> "" Then
                szOut = szOut & "." & szExt
            End If
        ElseIf oDocumentVersionData.ObjVer.Type = MFilesAPI.MFBuiltInObjectType.MFBuiltInObjectTypeDocument And Not oDocumentVersionData.SingleFile Then
            ' A document
            bSingleFileVersion = False
            bMultiFileVersion = True
            szOut = oDocumentVersionData.Title
        Else
            ' Other type of object (or file but with onlly document version in the listing.
            szOut = oDocumentVersionData.Title
        End If

        ' Resize the name of document version
        szOut = Helper.ResizeString(szOut, iMaxDocNameLength)

        ' Escape unsecure code of the title by HTML coding
        szOut = System.Web.HttpUtility.HtmlEncode(szOut)

        Dim szReturn As String = ""

        If bReturnObjectNameOnly Then
            ' Jen jmeno objektu
            szReturn = szOut
        Else
            Dim szHref As String = ""
            Dim szEncodedOpenLink As String = ""
            If bSingleFileVersion Then
                ' Singlefile document don't have own object open link. Use open link for the file (the firt file in the files collection)
                ' Href is usually used for second mouse click caused by user
                szHref = "javascript:MFItemDoubleClicked(" & iRowID & ");"
                szEncodedOpenLink = "<a href='javascript:MFItemDoubleClicked(" & iRowID & ");' class='MFOpenLink'>" & resOpenLink & "</a>"
            ElseIf bMultiFileVersion Then
                ' Document with more files. For now, no open link exists for these documents.
                szHref = "javascript:MFItemDoubleClicked(" & iRowID & ");"
                szEncodedOpenLink = ""
            ElseIf oDocumentVersionData.ObjVer.Type = MFilesAPI.MFBuiltInObjectType.MFBuiltInObjectTypeDocumentCollection Then
                ' Object with link to proper object URL
                ' Href i usually used for second mouse click caused by user
                szHref = "javascript:MFItemDoubleClicked(" & iRowID & ");"
                szEncodedOpenLink = "<a href='javascript:MFItemDoubleClicked(" & iRowID & ");' class='MFOpenLink'>" & resOpenLink & "</a>"
            Else
                szHref = "javascript:;"
                szEncodedOpenLink = ""
            End If
            szReturn = szReturn & "<nobr><span OnDblClick='" & szHref & "' onClick='javascript:MFItemClicked(this," & iRowID & ");' id='title_" & iRowID & "' class='MFObj'>"
            szReturn = szReturn & "<a href='javascript:;'>" & szOut & "</a>" & "&nbsp;" & "</span>"
            szReturn = szReturn & szEncodedOpenLink
            szReturn = szReturn & "</nobr>"
        End If
        GetObjectNameAndOpenLink = szReturn
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Create string with file name with Javascript handlers and open link code.
    ''' </summary>
    ''' <param name="oDocFile">File to represent</param>
    ''' <param name="iMaxDocNameLength">Maximum lemgth of the file name to display</param>
    ''' <param name="iRowID">Number of the row in this listing</param>
    ''' <param name="bIncludeJavaScript">If false, the output will be the file name only.</param>
    ''' <returns>String with the HTML code of the object name with link code</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Private Function GetObjectFileNameAndOpenLink(ByVal oDocFile As MFilesAPI.ObjectFile, _
                                              ByVal iMaxDocNameLength As Integer, _
                                              ByVal iRowID As Integer, _
                                              ByVal bIncludeJavaScript As Boolean) As String
        Dim szOut As String = ""
        Dim szReturn As String = ""
        ' Title
        szOut = oDocFile.Title
        If oDocFile.Extension <> "" Then
            szOut = szOut & "." & oDocFile.Extension
        End If
        ' Resize the name of the file (if the title is bigger than the maximal string length)
        szOut = Helper.ResizeString(szOut, iMaxDocNameLength)

        ' Escape unsecure code of the title by HTML coding
        szOut = System.Web.HttpUtility.HtmlEncode(szOut)

        If bIncludeJavaScript Then
            szReturn = szReturn & "<nobr><span OnDblClick='javascript:MFItemDoubleClicked(" & iRowID & ");' onClick='javascript:MFItemClicked(this," & iRowID & ");' id='title_" & iRowID & "' class='MFObj'>"
            szReturn = szReturn & "<a href='javascript:;'>" & szOut & "</a>" & "&nbsp;" & "</span>"
            szReturn = szReturn & "<a href='javascript:MFItemDoubleClicked(" & iRowID & ");' class='MFOpenLink'>" & resOpenLink & "</a></nobr>"
        Else
            ' No javascript (simple name with no action for doubleclick)
            szReturn = szOut
        End If
        GetObjectFileNameAndOpenLink = szReturn
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <example><para>Create a icon name with relative path from the file
    ''' extension.</para>
    '''  <code> GetIconByName( 'doc' )</code>
    '''  <seelaso cref="Helper.Icons">Directory got all icons from Helper.ReadIcons().</seelaso>
    ''' </example>
    ''' <param name="szName">filename or version of the file</param>
    ''' <returns>name of the icon (name + name)</returns>
    ''' <seealso cref="Helper.Icons">Holds all icons.</seealso>
    ''' <remarks>
    ''' If the icon for extension is not on the disk, returns the default icon or
    ''' "IconIsMissing.gif"
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function GetIconByName(ByVal szName As String) As String
        szName = LCase(szName)
        Dim szIcon As String
        szIcon = CStr(Icons.Item(szName))
        If String.IsNullOrEmpty(szIcon) Then
            ' not any extension found - change to unknown.gif
            szIcon = CStr(Icons.Item("default"))
            If String.IsNullOrEmpty(szIcon) Then
                ' not any default extension found
                szIcon = "IconIsMissing.gif"
            End If
        End If
        Return szIcon
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Create &lt;td&gt;&nbsp;&lt;/td&gt; for each column for this listing.
    ''' </summary>
    ''' <returns>
    ''' HTML code of the empty columns
    ''' </returns>
    ''' <remarks></remarks>
    Private Function PrintEmptyColumnForEachDynamicColumn() As String
        Dim szOut As String = ""
        Dim lPropID As Long
        Dim aColumns As Long()
        Dim oPropertyListing As PropertyListing
        Dim szTitle As String = ""

        oPropertyListing = PropertyListing
        aColumns = VisibleColumns
        szTitle = "&nbsp"

        For Each lPropID In aColumns
            szOut = szOut & "<td class='MFListCols'>" & szTitle & "</td>"
        Next
        Return szOut
    End Function

    Protected Overrides Sub Initialized()
        resConfirmUndoCheckOut = Helper.LoadResourceString(0, 26537, False) '"Do you want to undo your check out? Any changes you've made to your file will be lost."
        resConfirmDeletion = Helper.LoadResourceString(0, 26103, False) '"Do you want to delete document or files?", "vbYesNo + vbExclamation")
        resPromptAddFile = Helper.LoadResourceString(0, 26115, False) '"Click or drag the file you want to add to this %1.")
        resColumnName = Helper.LoadResourceString(0, 26116, False) '"Name"
        resColumnSize = Helper.LoadResourceString(0, 26117, False) '"Size"
        resColumnVersion = Helper.LoadResourceString(0, 26119, False) '"Version"
        resCheckedOut = Helper.LoadResourceString(0, 26124, False) '"Checked Out"
        resDocumentHistory = Helper.LoadResourceString(0, 26120, False) '"Document History"
        resDocumentRelationships = Helper.LoadResourceString(0, 26987, False) '"Document Relationships"
        resCollectionMembers = Helper.LoadResourceString(0, 26989, False) '"Collection Members"
        resNoResultsToDisplay = Helper.LoadResourceString(0, 26137, False) '"No results to display."
        resColumnStatus = Helper.LoadResourceString(0, 30007, False) '"Status"
        resOpenLink = Helper.LoadResourceString(0, 27024, False) '"Open"
        resMoreResultsAvailable = Helper.LoadResourceString(0, 27051, False) '"All %1 %2 %3 %4 displayed."
        If VisibleColumns.Length <> 0 Then
            CreateObjectProperties()
        End If

        If Not Session("iSortColumn") Is Nothing Then
            ' Refresh the sorted column of the listing condition before sorting.
            Me.ListingCondition.SortedColumn = SortColumn
            Sort(ListingCondition.GetListingComparer(m_oObjectProperties, Session))
        End If
    End Sub

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' The length of maximal displayed object name in the listing.
    ''' </summary>
    ''' <value>Integer value of the length.</value>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private ReadOnly Property ObjectListingNameLength() As Integer
        Get
            Return CInt(Session("iObjectListingNameLength"))
        End Get
    End Property

    Private ReadOnly Property SortColumn() As Integer
        Get
            Return CInt(Session("iSortColumn"))
        End Get
    End Property

    Private ReadOnly Property VisibleColumns() As Long()
        Get
            Return Helper.GetVisibleColumns(Session, ListingCondition.View)
        End Get
    End Property

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns <c>PropertyListing</c> object
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Private ReadOnly Property PropertyListing() As PropertyListing
        Get
            Return CType(Session("oPropertyListings"), PropertyListing)
        End Get
    End Property

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns dictionary of icons (all icons from path "Res\FileTypes". The file
    ''' <c>extension</c> is the key of the matching icon.
    ''' </summary>
    ''' <value><c>MFDictionary</c> object with Icons. Key is a file
    ''' <c>extension</c> (file type), Values are icons. The extension of
    ''' files is the name of the icon with extension and in the directory with
    ''' icons.</value>
    ''' <remarks>
    ''' </remarks>
    ''' <example>
    ''' <code>
    ''' Iconsname = Icons.item["file_ext"];
    ''' file_with_path_of_the_icon = "res" & iconsname;
    ''' </code>
    ''' <seealso cref="Helper.ReadIcons">
    ''' Function to read icons into MFDictionary.
    ''' </seealso>
    ''' </example>
    ''' -----------------------------------------------------------------------------
    Private ReadOnly Property Icons() As Helper.MFDictionary
        Get
            Return CType(Session("dicIcons"), Helper.MFDictionary)
        End Get
    End Property

#Region " Listing with status "
#End Region

End Class
