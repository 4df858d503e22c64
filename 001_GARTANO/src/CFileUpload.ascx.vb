' Renders a file upload control that lists the files kept in the session and lets the user add,
' replace or remove them, then raises OK or Cancel to the host page once the user leaves the list
' view. Commands reach Page_Load as request parameters on the PostBackUrl of generated buttons and
' links. Each command runs only when its commandcounter matches the session counter, which then
' advances. Page_Load rebuilds the file input and one block per listed file, counting files
' flagged AssociatedWithObjectFile apart from new ones. The Click handlers then move WorkingMode
' between normal, add and replace, and Page_PreRender uses that mode and the counts to set
' captions, the upload target and which panels show.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI.HtmlControls

<System.ComponentModel.DefaultEvent("OK")> _
Partial Public Class FileUpload
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' CSS class given to the file input in every browser whose reported name does not contain
    ''' "firefox"; GetFileUploadCSS picks between the two constants.
    ''' </summary>
    Const FILE_UPLOAD_CSS_CLASS As String = "MFFileUpload"
    Const FILE_UPLOAD_CSS_CLASS_FIREFOX As String = "MFFileUploadFireFox"

    ''' <summary>
    ''' Runs before the postback's Click handlers, so any command carried out here is already
    ''' reflected in the session list when those handlers and Page_PreRender run.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Ajax in Outlook and FireFox breaks
        'file upload if done synchronous
        Response.Expires = -200000

        ' The file input and file blocks are created again on every request, so both panels are
        ' emptied before this method fills them.
        m_panelUploadedNewFiles.Controls.Clear()
        m_panelFileUpload.Controls.Clear()

        ' Drops the error from the previous round trip; PerformFileUpload may set a new one below,
        ' so an error lasts only until the next postback.
        Me.ViewState("FileUploadErrorMessage") = ""
        m_lblMessage.Text = ""
        m_lblMessage.Visible = False

        ' The message is worked out again on every request, so it is not kept in view state.
        m_lblMessage.EnableViewState = False
        m_lblMessage.CssClass = "MFText"

        Me.m_btnAddFile.Text = Helper.LoadResourceString(0, IDS_WEB_BTNTITLE_ADD_FILE, False) ' RES: Add The Files

        ' These counts become AssociatedFileCount and NewUploadedFileCount, which Page_PreRender
        ' uses to decide whether each file panel shows.
        Dim iNewUploadedFileCount As Integer = 0
        Dim iAssociatedFileCount As Integer = 0
        Dim oFile As System.Web.UI.WebControls.FileUpload
        Dim i As Integer
        Dim iMaxIndex As Integer
        ' Set only by a replace command in this request; the replace hint below appears only when
        ' it is not Nothing.
        Dim oUploadedFileEntry As CMFUploadedFile = Nothing


        If Me.IsPostBack Then
            ' Request.Params searches query string, form, cookies and server variables, so these
            ' values normally come from the query string built into the buttons' PostBackUrl.
            Dim strUploadFiles As String = Me.Request.Params.Get("uploadfile")
            Dim strCommandCounter As String = Me.Request.Params.Get("commandcounter")

            ' `And` does not short-circuit, but both operands are only Nothing checks, so nothing
            ' is converted until both values exist; a non-numeric commandcounter makes CInt throw.
            If (Not IsNothing(strUploadFiles) And Not IsNothing(strCommandCounter)) Then
                ' The counter makes each rendered command single-use: with the session counter at
                ' 3, a post carrying commandcounter=3 uploads and raises it to 4, so resubmitting
                ' that same post with 3 does nothing.
                If CInt(strCommandCounter) = Me.CommandCounter And CBool(strUploadFiles) Then
                    Me.PerformFileUpload()
                    Me.CommandCounter += 1
                End If
            End If

            ' All three commands compare the same posted value against a counter that is read
            ' again each time; once an upload has raised it, a delete or replace in the same
            ' request no longer matches and is skipped.
            Dim strDeleteString As String = Me.Request.Params.Get("deletefile")
            If (Not IsNothing(strDeleteString) And Not IsNothing(strCommandCounter)) Then
                If CInt(strCommandCounter) = Me.CommandCounter Then
                    ' The index is passed on as given; how an out-of-range value is handled is up
                    ' to CMFUploadedFiles.Delete.
                    Dim iDeleteIndex As Integer = CInt(strDeleteString)
                    Me.UploadedFiles.Delete(iDeleteIndex)
                    Me.CommandCounter += 1
                End If
            End If

            Dim strReplaceString As String = Me.Request.Params.Get("replacefile")
            If (Not IsNothing(strReplaceString) And Not IsNothing(strCommandCounter)) Then
                If CInt(strCommandCounter) = Me.CommandCounter Then
                    Dim iReplaceIndex As Integer = CInt(strReplaceString)
                    ' The entry is fetched so the replace hint below can name the file;
                    ' ReplaceFileIndex is kept in view state for PerformFileUpload on the
                    ' following upload post.
                    oUploadedFileEntry = Me.UploadedFiles(iReplaceIndex)
                    Me.ReplaceFileIndex = iReplaceIndex
                    Me.WorkingMode = enumWorkingMode.ewmReplace
                    Me.CommandCounter += 1
                End If
            End If
        End If

        ' One file input is created on every request; Page_PreRender shows its panel only in add
        ' and replace modes.
        oFile = New System.Web.UI.WebControls.FileUpload
        oFile.EnableViewState = False
        ' i has not been assigned yet at this point, so the ID is always "upload_0".
        oFile.ID = "upload_" & i
        oFile.CssClass = GetFileUploadCSS()
        Me.m_panelFileUpload.Controls.Add(oFile)

        ' Both conditions are needed: a replace mode restored from view state alone shows no hint,
        ' only the request that issued the replace command does.
        If Me.WorkingMode = enumWorkingMode.ewmReplace And Not IsNothing(oUploadedFileEntry) Then
            Dim szMessage As String = Helper.LoadResourceString(0, IDS_WEB_REPLACE_FILE_X_HELP_TEXT, False)  'RES: The file %s will be replaced.
            ' The resource uses a %s placeholder; turning it into {0} lets String.Format insert
            ' the encoded name, so "a&b.txt" appears as "a&amp;b.txt" in the message.
            szMessage = szMessage.Replace("%s", "{0}")
            Me.m_lblMessage.Text = String.Format(szMessage, HttpUtility.HtmlEncode(oUploadedFileEntry.FileName))
            Me.m_lblMessage.Visible = True
        End If

        ' The list is read after any command above, so a delete or upload from this request is
        ' already visible; the loop index goes into each block's control IDs and its delete and
        ' replace URLs.
        iMaxIndex = Me.UploadedFiles.Count
        For i = 0 To iMaxIndex - 1

            Dim oUploadedFile As CMFUploadedFile
            oUploadedFile = Me.UploadedFiles(i)
            ' Both branches render the same way, because AddFileToPage picks the panel and links
            ' from the same flag; the split only keeps the two counts.
            If oUploadedFile.AssociatedWithObjectFile Then
                Me.AddFileToPage(i, oUploadedFile)
                iAssociatedFileCount += 1
            Else

                Me.AddFileToPage(i, oUploadedFile)
                iNewUploadedFileCount += 1
            End If

        Next

        ' Stored for Page_PreRender of this same request, which runs after the Click handlers may
        ' have changed WorkingMode.
        Me.AssociatedFileCount = iAssociatedFileCount
        Me.NewUploadedFileCount = iNewUploadedFileCount
    End Sub

    ''' <summary>
    ''' Settles captions and visibility after the Click handlers have fixed WorkingMode for this
    ''' request.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        Dim szBaseFilePath As String = Me.Request.FilePath

        If Me.WorkingMode = enumWorkingMode.ewmReplace Then

            m_btnOK.Text = Helper.LoadResourceString(0, IDS_WEB_BTNTITLE_UPLOAD, False) ' RES: Upload File
            m_btnOK.CssClass = "MFFileUploadUploadButton"


            m_btnCancel.Text = Helper.LoadResourceString(0, IDS_WEB_BTNTITLE_CANCEL, False) ' RES: Cancel

            ' OK posts back to this page with uploadfile=1 and the current counter, which is what
            ' makes Page_Load on that request call PerformFileUpload.
            m_btnOK.PostBackUrl = szBaseFilePath & "?uploadfile=1&commandcounter=" & CStr(Me.CommandCounter)
            m_panelFileUpload.Visible = True


            ' In replace and add modes only the file input, the message and the two buttons stay
            ' visible.
            Me.m_panelReplaceableFiles.Visible = False
            Me.m_panelUploadedNewFiles.Visible = False
            Me.m_btnAddFile.Visible = False

        ElseIf Me.WorkingMode = enumWorkingMode.ewmAdd Then

            m_btnOK.Text = Helper.LoadResourceString(0, IDS_WEB_BTNTITLE_UPLOAD, False) ' RES: Upload File
            m_btnOK.CssClass = "MFFileUploadUploadButton"

            m_btnCancel.Text = Helper.LoadResourceString(0, IDS_WEB_BTNTITLE_CANCEL, False) ' RES: Cancel

            m_btnOK.PostBackUrl = szBaseFilePath & "?uploadfile=1&commandcounter=" & CStr(Me.CommandCounter)
            m_panelFileUpload.Visible = True

            Me.m_panelReplaceableFiles.Visible = False
            Me.m_panelUploadedNewFiles.Visible = False
            Me.m_btnAddFile.Visible = False

            Dim szMessage As String = Helper.LoadResourceString(0, IDS_WEB_ADD_FILE_HELP_TEXT, False)  'RES: To add files select the file and press 'Upload File'.
            Me.m_lblMessage.Text = szMessage
            Me.m_lblMessage.Visible = True
        Else

            ' An empty PostBackUrl makes OK an ordinary postback with no uploadfile parameter, so
            ' Page_Load uploads nothing and m_btnOK_Click raises the OK event.
            Me.m_btnOK.PostBackUrl = ""
            m_panelFileUpload.Visible = False

            ' Captions come from the host through view state; unset texts are Nothing, while
            ' OkBtnCssClass falls back to "MFBtn".
            m_btnOK.Text = Me.OkButtonText
            m_btnOK.CssClass = Me.OkBtnCssClass
            m_btnCancel.Text = Me.CancelButtonText

            Me.m_panelReplaceableFiles.Visible = True
            Me.m_panelUploadedNewFiles.Visible = True
            ' The two file panels set just above are decided again below, but this Add button
            ' setting stands.
            Me.m_btnAddFile.Visible = Me.AddFileButtonVisible

            If Me.UploadedFiles.Count = 0 Then
                Me.m_lblMessage.Text = Helper.LoadResourceString(0, IDS_WEB_NO_UPLOADED_FILES, False)  'No files uploaded
                Me.m_lblMessage.Visible = True
            Else
                Me.m_lblMessage.Visible = False
            End If

        End If

        ' This decides panel visibility for good, overriding the branches above: in normal mode
        ' with 2 associated and 0 new files, only m_panelReplaceableFiles shows.
        If Me.AssociatedFileCount > 0 And Me.WorkingMode = enumWorkingMode.ewmNormal Then
            Me.m_panelReplaceableFiles.Visible = True
        Else
            Me.m_panelReplaceableFiles.Visible = False
        End If

        If Me.NewUploadedFileCount > 0 And Me.WorkingMode = enumWorkingMode.ewmNormal Then
            Me.m_panelUploadedNewFiles.Visible = True
        Else
            Me.m_panelUploadedNewFiles.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' An unset entry reads as Nothing, which converts to False, so Remove links for associated
    ''' files appear only after the host turns this on.
    ''' </summary>
    Public Property RemoveExistingFiles() As Boolean
        Get
            Return ViewState("RemoveExistingFiles")
        End Get
        Set(ByVal value As Boolean)
            ViewState("RemoveExistingFiles") = value
        End Set
    End Property

    ''' <summary>
    ''' The list lives in session state under one fixed key, so every instance of this control in a
    ''' session shares it across requests and pages; it is created empty on first access.
    ''' </summary>
    Public ReadOnly Property UploadedFiles() As CMFUploadedFiles
        Get
            Dim oUploadedFiles As CMFUploadedFiles
            oUploadedFiles = CType(System.Web.HttpContext.Current.Session.Item("CMFUploadedFiles"), CMFUploadedFiles)
            If IsNothing(oUploadedFiles) Then
                oUploadedFiles = New CMFUploadedFiles
                System.Web.HttpContext.Current.Session.Item("CMFUploadedFiles") = oUploadedFiles
                ' Reads back the entry just stored, so the caller gets the object that the session
                ' holds.
                oUploadedFiles = CType(System.Web.HttpContext.Current.Session.Item("CMFUploadedFiles"), CMFUploadedFiles)
            End If
            Return oUploadedFiles
        End Get
    End Property

    ''' <summary>
    ''' Cleared at the start of every Page_Load; only PerformFileUpload sets it.
    ''' </summary>
    Public Property ErrorMessage() As String  'Use a viewstate
        Get
            Return CType(ViewState("FileUploadErrorMessage"), String)
        End Get
        Set(ByVal Value As String)
            ViewState("FileUploadErrorMessage") = Value
        End Set
    End Property


    ''' <summary>
    ''' Normal shows the file lists and raises OK or Cancel; Add and Replace show only the file
    ''' input, and their OK or Cancel returns to Normal.
    ''' </summary>
    Public Enum enumWorkingMode
        ewmNormal
        ewmReplace
        ewmAdd
    End Enum

    Public Property WorkingMode() As enumWorkingMode
        Get
            ' With nothing in view state the cast yields 0, which is ewmNormal, so a new control
            ' starts in normal mode.
            Return CType(ViewState("WorkingMode"), FileUpload.enumWorkingMode)  'normal mode
        End Get
        Set(ByVal Value As enumWorkingMode)
            ViewState("WorkingMode") = Value
        End Set
    End Property

    Public Property OkButtonText() As String
        Get
            Return CType(ViewState("OkButtonText"), String)
        End Get
        Set(ByVal Value As String)
            ViewState("OkButtonText") = Value
        End Set
    End Property

    Public Property CancelButtonText() As String
        Get
            Return CType(ViewState("CancelButtonText"), String)
        End Get
        Set(ByVal Value As String)
            ViewState("CancelButtonText") = Value
        End Set
    End Property

    ''' <summary>
    ''' Used only in normal mode; an unset entry reads as False, hiding the button.
    ''' </summary>
    Public Property AddFileButtonVisible() As Boolean
        Get
            Return ViewState("AddFileButtonVisible")
        End Get
        Set(ByVal Value As Boolean)
            ViewState("AddFileButtonVisible") = Value
        End Set
    End Property

    Public Property OkBtnCssClass() As String
        Get
            Dim szResult As String
            szResult = CType(ViewState("OkBtnCssClass"), String)
            If String.IsNullOrEmpty(szResult) Then
                szResult = "MFBtn"
            End If
            Return szResult
        End Get
        Set(ByVal Value As String)
            ViewState("OkBtnCssClass") = Value
        End Set
    End Property

    ''' <summary>
    ''' Index in UploadedFiles of the entry to be replaced; a replace command sets it,
    ''' PerformFileUpload uses it and sets it to -1, and Cancel also sets it to -1.
    ''' </summary>
    Private Property ReplaceFileIndex() As Integer
        Get
            Return CType(ViewState("ReplaceFileIndex"), Integer)
        End Get
        Set(ByVal Value As Integer)
            ViewState("ReplaceFileIndex") = Value
        End Set
    End Property

    Private Function GetFileUploadCSS() As String

        ' Lower-casing the detected browser name makes the "firefox" match case-insensitive.
        Dim strBrowser As String = Me.Request.Browser.Browser.ToLowerInvariant
        Dim strCSS As String = FILE_UPLOAD_CSS_CLASS

        If strBrowser.Contains("firefox") Then
            strCSS = FILE_UPLOAD_CSS_CLASS_FIREFOX
        End If

        Return strCSS
    End Function

    ''' <summary>
    ''' Starts at 0 when unset. Every processed command raises it by one, and links rendered
    ''' afterwards carry the new value. It is kept in the session beside the file list, not in
    ''' view state, which a resubmitted post would bring back with its old value.
    ''' </summary>
    Private Property CommandCounter() As Integer
        Get
            ' A missing session entry converts to 0.
            Return CType(Session("CMFUploadedFilesCommandCounter"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Session("CMFUploadedFilesCommandCounter") = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds one block: a title div with the action links and the encoded name, then a div
    ''' wrapping a two-row table for last modified and size, with iIndex in every ID so IDs stay
    ''' unique. View state is off throughout because Page_Load rebuilds each block from the session
    ''' list.
    ''' </summary>
    Private Sub AddFileToPage(ByVal iIndex As Integer, ByRef oUploadedFile As CMFUploadedFile)
        Dim strFilename As String = oUploadedFile.FileName
        Dim oLabel As Label
        oLabel = New Label
        ' File names come from uploads, so they are HTML-encoded before they go into the label.
        oLabel.Text = HttpUtility.HtmlEncode(strFilename)
        oLabel.ID = "filename_" & iIndex
        oLabel.CssClass = "MFFileUploadUploadedFileTitle"
        oLabel.EnableViewState = False



        Dim oTable As Table = New Table
        oTable.CssClass = "MFFileUploadUploadedFileInformationTable"

        'add file information
        Dim szLabel As String
        Dim szID As String


        Dim ctlReplace As LinkButton
        Dim ctlDelete As LinkButton
        Dim szBasePath As String

        'tr div
        Dim oFileNameDiv As HtmlControl
        szID = "div_table_filename_" & iIndex

        oFileNameDiv = Me.CreateUploadedFileDIV(szID)
        oFileNameDiv.Controls.Add(oTable)

        'last modified
        Dim oTR As TableRow
        oTR = New TableRow
        oTR.CssClass = "MFFileUploadUploadedFileInformationTableRow"

        szLabel = Helper.LoadResourceString(0, IDS_WEB_LAST_MODIFIED, False)  'RES: Last modified:
        Dim ctlCurrentLabel As Control
        szID = "lbl_filename_lastmodified_" & iIndex
        ctlCurrentLabel = Me.CreateUploadedInfoLabel(szLabel, szID)

        Dim ctlCurrentValue As Control
        szID = "value_filename_lastmodified_" & iIndex
        ctlCurrentValue = Me.CreateUploadedInfoValue(oUploadedFile.LastModified, szID)

        oTR.Controls.Add(ctlCurrentLabel)
        oTR.Controls.Add(ctlCurrentValue)
        oTable.Rows.Add(oTR)

        'Size
        oTR = New TableRow
        oTR.CssClass = "MFFileUploadUploadedFileInformationTableRow"

        szLabel = Helper.LoadResourceString(0, IDS_WEB_FILE_SIZE, False)  'RES: Size:

        'lbl_filename_filesize_
        Dim ctlSizeLabel As Control
        szID = "lbl_filename_filesize_" & iIndex
        ctlSizeLabel = Me.CreateUploadedInfoLabel(szLabel, szID)

        'value_filename_filesize
        Dim ctlSizeValue As Control
        szID = "value_filename_filesize_" & iIndex
        ctlSizeValue = Me.CreateUploadedInfoValue(Helper.GetFormattedFileSize(oUploadedFile.Length), szID)

        oTR.Controls.Add(ctlSizeLabel)
        oTR.Controls.Add(ctlSizeValue)
        oTable.Rows.Add(oTR)

        'final div holding it together
        Dim oTitleDiv As HtmlGenericControl
        oTitleDiv = Me.CreateUploadedFileDIV("div_filename_title_" & iIndex)

        ' Associated files always get a Replace link, and get a Remove link only when
        ' RemoveExistingFiles is on; new uploads get only Remove.
        If oUploadedFile.AssociatedWithObjectFile Then
            If Me.RemoveExistingFiles Then
                ctlDelete = New LinkButton
                ctlDelete.Text = Helper.LoadResourceString(0, IDS_WEB_BTNTITLE_REMOVE, False)  'RES: Remove
                ctlDelete.CommandName = CStr(iIndex)
                ctlDelete.CssClass = "MFFileUploadRemoveLinkButton"
                ctlDelete.EnableViewState = False

                szBasePath = Me.Request.FilePath
                ' Delete and replace travel in the query string with the counter value at render
                ' time, so a link stops working once any command has advanced the counter.
                ctlDelete.PostBackUrl = szBasePath & "?deletefile=" & CStr(iIndex) & "&commandcounter=" & CStr(Me.CommandCounter)

                oTitleDiv.Controls.Add(ctlDelete)
                oTitleDiv.Controls.Add(oLabel)
            End If


            ctlReplace = New LinkButton
            ctlReplace.Text = Helper.LoadResourceString(0, IDS_WEB_BTNTITLE_REPLACE, False)  'RES: Replace
            ctlReplace.CommandName = CStr(iIndex)
            ctlReplace.CssClass = "MFFileUploadReplaceLinkButton"
            ctlReplace.EnableViewState = False

            szBasePath = Me.Request.FilePath
            ' Following this link only switches to replace mode; the file is swapped on the later
            ' upload post from OK.
            ctlReplace.PostBackUrl = szBasePath & "?replacefile=" & CStr(iIndex) & "&commandcounter=" & CStr(Me.CommandCounter)

            oTitleDiv.Controls.Add(ctlReplace)
            oTitleDiv.Controls.Add(oLabel)

        Else
            'delete link
            ctlDelete = New LinkButton
            ctlDelete.Text = Helper.LoadResourceString(0, IDS_WEB_BTNTITLE_REMOVE, False) ' RES: Remove
            ctlDelete.CommandName = CStr(iIndex)
            ctlDelete.CssClass = "MFFileUploadRemoveLinkButton"
            ctlDelete.EnableViewState = False

            szBasePath = Me.Request.FilePath
            ctlDelete.PostBackUrl = szBasePath & "?deletefile=" & CStr(iIndex) & "&commandcounter=" & CStr(Me.CommandCounter)

            oTitleDiv.Controls.Add(ctlDelete)
            oTitleDiv.Controls.Add(oLabel)
        End If


        Dim oDIV As HtmlGenericControl
        oDIV = Me.CreateUploadedFileDIV("div_filename_" & iIndex)
        oDIV.Controls.Add(oTitleDiv)
        oDIV.Controls.Add(oFileNameDiv)

        ' Routes the block on the same flag that Page_Load counts, so the counts that drive panel
        ' visibility agree with what each panel holds.
        If oUploadedFile.AssociatedWithObjectFile Then
            Me.m_panelReplaceableFiles.Controls.Add(oDIV)
        Else
            Me.m_panelUploadedNewFiles.Controls.Add(oDIV)
        End If
    End Sub

    ''' <summary>
    ''' Every div in a file block gets this same class; only the ID tells them apart.
    ''' </summary>
    Private Function CreateUploadedFileDIV(ByRef szID As String) As HtmlGenericControl
        Dim oDIV As HtmlGenericControl
        oDIV = New HtmlGenericControl
        oDIV.TagName = "div"
        oDIV.Attributes.Add("class", "MFFileUploadUploadedFileDiv")
        oDIV.EnableViewState = False
        oDIV.ID = szID

        Return oDIV
    End Function

    ''' <summary>
    ''' Returns the enclosing table cell rather than the label, so callers can add it straight to a
    ''' TableRow; the cell ID is the label ID with "cell_" in front.
    ''' </summary>
    Private Function CreateUploadedInfoLabel(ByRef szText As String, ByRef szID As String) As Control
        Dim ctlCurrentLabel As Label
        ctlCurrentLabel = New Label
        ctlCurrentLabel.Text = szText
        ctlCurrentLabel.ID = szID
        ctlCurrentLabel.CssClass = "MFFileUploadUploadedFileInformationLabel"
        ctlCurrentLabel.EnableViewState = False

        Dim otd As TableCell
        otd = New TableCell
        otd.Attributes.Add("class", "MFFileUploadUploadedFileInformationLabelCell")
        otd.EnableViewState = False
        otd.ID = "cell_" & szID
        otd.Controls.Add(ctlCurrentLabel)

        Return otd
    End Function

    ''' <summary>
    ''' Same shape as CreateUploadedInfoLabel with value classes; callers pass "value_" IDs against
    ''' the labels' "lbl_", so cell IDs stay distinct for the same index.
    ''' </summary>
    Private Function CreateUploadedInfoValue(ByRef szText As String, ByRef szID As String) As Control
        Dim ctlCurrentValue As Label
        ctlCurrentValue = New Label
        ctlCurrentValue.Text = szText
        ctlCurrentValue.ID = szID
        ctlCurrentValue.CssClass = "MFFileUploadUploadedFileInformationValue"
        ctlCurrentValue.EnableViewState = False

        Dim otd As TableCell
        otd = New TableCell
        otd.Attributes.Add("class", "MFFileUploadUploadedFileInformationValueCell")
        otd.EnableViewState = False
        otd.ID = "cell_" & szID
        otd.Controls.Add(ctlCurrentValue)

        Return otd
    End Function

    ''' <summary>
    ''' Called only from Page_Load on an upload command with a matching counter, so it acts on the
    ''' WorkingMode restored from view state, before m_btnOK_Click sets it back to normal.
    ''' </summary>
    Private Sub PerformFileUpload()
        Dim oRequest As System.Web.HttpRequest
        Dim oFiles As System.Web.HttpFileCollection
        Dim i As Integer

        oRequest = Me.Request

        oFiles = oRequest.Files

        For i = 0 To oFiles.Count - 1
            Dim oPostedFile As System.Web.HttpPostedFile
            oPostedFile = oFiles(i)

            ' An empty file input still posts an entry whose file name is empty; such entries are
            ' skipped.
            If Not String.IsNullOrEmpty(oPostedFile.FileName) Then
                Dim bResult As Boolean = False
                If Me.WorkingMode = enumWorkingMode.ewmReplace Then
                    ' Uses the index stored by the earlier replace command; setting it to -1 marks
                    ' that pending replace as used.
                    bResult = Me.UploadedFiles.ReplaceSourceFile(Me.ReplaceFileIndex, oPostedFile)
                    Me.ReplaceFileIndex = -1
                ElseIf Me.WorkingMode = enumWorkingMode.ewmAdd Then
                    bResult = Me.UploadedFiles.AddFile(oPostedFile)
                Else
                    ' Uploads are accepted only in add or replace mode; any other mode raises
                    ' error 514.
                    Err.Raise(514, "No in upload mode.")
                End If
                If Not bResult Then
                    ' A file of that name is already in the list
                    Me.ErrorMessage = Helper.LoadResourceString(0, IDS_WEB_MSG_FILE_ALREADY_EXISTS, False)
                    ' Stops at the first rejected file; files accepted earlier in the loop stay in
                    ' the list.
                    Exit For
                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' Cancel first backs out of add or replace mode without telling the host; only a Cancel in
    ''' normal mode reaches it, through the Cancel event.
    ''' </summary>
    Protected Sub m_btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnCancel.Click

        If Me.WorkingMode = enumWorkingMode.ewmReplace Then
            Me.WorkingMode = enumWorkingMode.ewmNormal
            ' Drops the pending replace target.
            Me.ReplaceFileIndex = -1
        ElseIf Me.WorkingMode = enumWorkingMode.ewmAdd Then
            Me.WorkingMode = enumWorkingMode.ewmNormal
        ElseIf Me.WorkingMode = enumWorkingMode.ewmNormal Then
            Me.OnCancel()
        Else
            Err.Raise(514, "Unknown mode.")
        End If

    End Sub

    ''' <summary>
    ''' Overridable so a derived control can change what happens before or instead of raising the
    ''' event.
    ''' </summary>
    Protected Overridable Sub OnCancel()
        RaiseEvent Cancel(Me, New CancelEventArgs)
    End Sub

    Protected Overridable Sub OnOk()
        RaiseEvent OK(Me, New OkEventArgs)
    End Sub

    ''' <summary>
    ''' Written in Page_Load and read in Page_PreRender of the same request; view state only carries
    ''' the value along.
    ''' </summary>
    Private Property AssociatedFileCount() As Integer
        Get
            Return CType(ViewState("AssociatedFileCount"), Integer)
        End Get
        Set(ByVal Value As Integer)
            ViewState("AssociatedFileCount") = Value
        End Set
    End Property

    Private Property NewUploadedFileCount() As Integer
        Get
            Return CType(ViewState("NewUploadedFileCount"), Integer)
        End Get
        Set(ByVal Value As Integer)
            ViewState("NewUploadedFileCount") = Value
        End Set
    End Property

    ''' <summary>
    ''' Mirrors Cancel: in add or replace mode any upload in this post was already handled in
    ''' Page_Load, so OK only returns to normal mode; in normal mode it raises OK to the host.
    ''' </summary>
    Protected Sub m_btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnOK.Click

        If Me.WorkingMode = enumWorkingMode.ewmAdd Then
            Me.WorkingMode = enumWorkingMode.ewmNormal
        ElseIf Me.WorkingMode = enumWorkingMode.ewmReplace Then
            Me.WorkingMode = enumWorkingMode.ewmNormal
        ElseIf Me.WorkingMode = enumWorkingMode.ewmNormal Then
            Me.OnOk()
        Else
            Err.Raise(514, "Unknown mode.")
        End If

    End Sub

    ''' <summary>
    ''' Page_PreRender of this same request then shows the file input and points OK at the upload
    ''' URL.
    ''' </summary>
    Protected Sub m_btnAddFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnAddFile.Click
        Me.WorkingMode = enumWorkingMode.ewmAdd
    End Sub

    ''' <summary>
    ''' Carries no data; handlers learn only that Cancel was chosen.
    ''' </summary>
    Public Class CancelEventArgs
        Inherits System.EventArgs
    End Class

    Public Class OkEventArgs
        Inherits System.EventArgs

    End Class

    ''' <summary>
    ''' Both events pass their specific argument class through a System.EventArgs parameter; OK is
    ''' the class's default event through the DefaultEvent attribute.
    ''' </summary>
    Public Event Cancel(ByVal sender As Object, ByVal args As System.EventArgs)
    Public Event OK(ByVal sender As Object, ByVal args As System.EventArgs)

End Class
