''' <summary>
''' Models one editable M-Files property on a web form: the abstract base holds the property
''' definition, its value and its edit rights, and each subclass converts, validates and renders one
''' data type (checkbox, date, FILETIME, floating number). The expected order is: construct, then
''' load the stored value through SetInitialValue, then call Initialize before anything reads Value
''' or renders, then render a row, then accept posted text through SetValueFromForm, then check
''' ValidateValue and ValidateRequired, and finally build the API value with GetMFAPIPropertyValue.
''' The value lives either as a plain object in m_oValue or as a cloned TypedValue in m_tvValue,
''' never both; any later write clears the TypedValue so the plain object becomes the source for
''' saving. Edit rights and the automatic-value flags, all set by Initialize, decide whether writes
''' are kept and whether controls are read-only.
''' </summary>
Public MustInherit Class CMFProperty
    Protected m_eUpdateType As MFilesAPI.MFUpdateType
    Protected m_szPropDefName As String
    Protected m_iPropDefID As Integer
    ''' <summary>
    ''' Holds the value in form terms (an Integer -1/0/1 or a string); when it is Nothing, m_tvValue
    ''' may hold the stored value instead.
    ''' </summary>
    Private m_oValue As Object = Nothing
    ''' <summary>
    ''' Cloned stored value, kept only while no plain value has been set; GetMFAPIPropertyValue
    ''' sends it back unchanged in that case.
    ''' </summary>
    Private m_tvValue As MFilesAPI.TypedValue = Nothing
    Protected m_bRequired As Boolean
    Protected m_bAddedByUser As Boolean
    Protected m_oOwner As CMFProperties
    Protected m_iOwnerPropDefID As Integer
    Private m_bAutomaticValue As Boolean
    Private m_szAutomaticValue As String
    Private m_bNewDocument As Boolean
    Private m_bNewManualProperty As Boolean
    Private m_bInitialized As Boolean = False

    ''' <summary>
    ''' Stays False until Initialize runs, so SetValue called before Initialize keeps nothing.
    ''' </summary>
    Private m_bEditAccess As Boolean = False

    Private Shared RESOURCE_ID_AUTOMATIC_PROPERTY_VALUE As Integer = 27088 ' "<automatic>"

    ' Property field data type specific validator must initialize validator.
    Public MustOverride Function IsNULL() As Boolean

    ' We expect to get string, with different format in different data types.
    ' Set property to m_oValue, true if ok, false if conversion failed.
    Public MustOverride Function SetValueFromForm(ByRef szValue As String, ByRef oParam As Object) As Boolean

    ' Property specific renderer.
    Public MustOverride Sub RenderControl(ByRef oTableRow As System.Web.UI.WebControls.TableRow, ByVal bEnabled As Boolean, ByRef oVault As MFilesAPI.Vault)

    ' Updates property value to page DOM if existing value is not null but with different format than
    ' the value storing format.
    Public MustOverride Function ValidateValue() As Boolean

    Public Sub New(ByRef szPropDefName As String, _
            ByVal iPropDefID As Integer, _
            ByVal bRequired As Boolean, _
            ByVal eUpdateType As MFilesAPI.MFUpdateType, _
            ByVal bAddedByUser As Boolean, _
            ByRef oOwner As CMFProperties, _
            ByVal iOwnerPropDefID As Integer)

        m_szPropDefName = szPropDefName
        m_iPropDefID = iPropDefID
        m_bRequired = bRequired
        m_eUpdateType = eUpdateType
        m_bAddedByUser = bAddedByUser
        m_oOwner = oOwner
        m_iOwnerPropDefID = iOwnerPropDefID


    End Sub

    ''' <summary>
    ''' Must run before AutomaticValueType, Value, RenderFieldLabel or RenderEditTextBox are used,
    ''' since those go through CheckInitialized and throw otherwise.
    ''' </summary>
    Public Sub Initialize(ByVal bAutomaticValue As Boolean, _
        ByVal szAutomaticValue As String, _
        ByVal bManualProperty As Boolean, _
        ByVal bNewDocument As Boolean)

        m_bAutomaticValue = bAutomaticValue
        m_szAutomaticValue = szAutomaticValue
        m_bNewManualProperty = bManualProperty
        m_bNewDocument = bNewDocument

        ' Edit access starts from the property definition's access control list for the current
        ' session and can only be narrowed afterwards.
        Dim oPropDef As MFilesAPI.PropertyDef = m_oOwner.GetPropertyDef(m_iPropDefID)
        m_bEditAccess = m_oOwner.GetVault().SessionInfo.CheckPropertyDefAccess( _
            oPropDef.AccessControlList, MFilesAPI.MFPropertyDefAccess.MFPropertyDefAccessEdit)
        Dim oObjType As MFilesAPI.ObjType = m_oOwner.GetObjType()
        ' A checked-out object still at version 1 counts as being created, so the insert-time
        ' read-only list applies to it as it does to a new document; any other object uses the
        ' update-time list.
        If bNewDocument Or (m_oOwner.CheckedOut And m_oOwner.GetObjVer().Version = 1) Then
            Dim oReadOnlyPropertiesOnCreate As MFilesAPI.IDs = oObjType.ReadOnlyPropertiesDuringInsert
            If Helper.DoesIDExist(m_iPropDefID, oReadOnlyPropertiesOnCreate) Then
                m_bEditAccess = False
            End If
        Else
            Dim oReadOnlyPropertiesOnUpdate As MFilesAPI.IDs = oObjType.ReadOnlyPropertiesDuringUpdate
            If Helper.DoesIDExist(m_iPropDefID, oReadOnlyPropertiesOnUpdate) Then
                m_bEditAccess = False
            End If
        End If

        m_bInitialized = True

    End Sub

    ''' <summary>
    ''' Returns the property that filters this one's value list, or -1 when there is none.
    ''' </summary>
    Public Function GetOwner() As Integer
        Dim iOwner As Integer = -1
        ' For the automatic pseudo owner the subclass decides through GetAutomaticFilteringOwner,
        ' which is -1 in this base class.
        If m_iOwnerPropDefID = m_oOwner.PSEUDOPROPERTYDEF_AUTO Then
            ' Classification is only time when displayed object differs from owner of the property
            iOwner = GetAutomaticFilteringOwner()
        Else
            iOwner = m_iOwnerPropDefID  ' Property owned by this property and by it value sets filtered
        End If
        Return iOwner
    End Function

    Public Function GetPropDefName() As String
        Return m_szPropDefName
    End Function
    Public Function GetPropDefID() As Integer
        Return m_iPropDefID
    End Function
    Public Overridable Function GetValue() As Object
        Return Value
    End Function

    Public Function GetUpdateType() As MFilesAPI.MFUpdateType
        Return m_eUpdateType
    End Function

    ''' <summary>
    ''' Writes without edit access are silently dropped; clearing m_tvValue makes the new plain
    ''' value the one saved.
    ''' </summary>
    Public Overridable Sub SetValue(ByVal oValue As Object)

        If EditAccess Then
            m_oValue = oValue
            m_tvValue = Nothing
        End If

    End Sub

    'This function do nothing but is needeed, because of class objects in collection,
    'in collectio must be objects specific to property type
    Public Overridable Sub UpdateSelectedOwnerItems()
        'Nothing to do here, only in class CMFPropertyLookupBase
    End Sub

    ''' <summary>
    ''' Reads fall back to the stored TypedValue only when no plain value is set; for time, FILETIME
    ''' and timestamp types the display text is returned, and for other types Value stays Nothing.
    ''' </summary>
    Protected Property Value() As Object
        Get
            Value = m_oValue
            If IsNothing(m_oValue) Then
                If Not IsNothing(m_tvValue) Then
                    If m_tvValue.DataType = MFilesAPI.MFDataType.MFDatatypeTime Or _
                            m_tvValue.DataType = MFilesAPI.MFDataType.MFDatatypeFILETIME Or _
                            m_tvValue.DataType = MFilesAPI.MFDataType.MFDatatypeTimestamp Then
                        Value = m_tvValue.DisplayValue
                    ElseIf m_tvValue.DataType = MFilesAPI.MFDataType.MFDatatypeLookup Or _
                             m_tvValue.DataType = MFilesAPI.MFDataType.MFDatatypeMultiSelectLookup Then
                    End If
                End If
            End If
            ' If automatic value and new document or manual (value automatically empty), return empty value
            If AutomaticValueType And (m_bNewDocument Or m_bNewManualProperty) Then
                Value = ""
            End If
        End Get
        Set(ByVal value As Object)
            ' Unlike SetValue, this setter raises an error when edit access is missing instead of
            ' ignoring the write.
            If Not EditAccess Then
                ' This can happen if there is a bug in the code or someone is using it in an unexpected way.
                Err.Raise(514, "Tried to internally set a property value without edit access.")
            End If
            m_oValue = value
            m_tvValue = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Callable once per object: a second call finds m_oValue or m_tvValue set and raises error
    ''' 514.
    ''' </summary>
    Protected Overridable Sub SetInitialValue(ByVal oValue As Object, ByVal tvValue As MFilesAPI.TypedValue)

        If Not IsNothing(m_oValue) Or Not IsNothing(m_tvValue) Then
            ' Initial value can be set once
            Err.Raise(514, "Initial value already set.")
        End If

        m_oValue = oValue
        ' The TypedValue is kept only when no plain value is given; for example the checkbox
        ' passes an Integer, so its TypedValue is dropped, while FILETIME passes Nothing and keeps
        ' a clone.
        If Not IsNothing(tvValue) And IsNothing(m_oValue) Then
            m_tvValue = tvValue.Clone()
        End If


    End Sub

    Public Overridable Function GetAutomaticFilteringOwner() As Integer
        Return -1
    End Function

    Public Overridable Function HasValueList() As Boolean
        Return False
    End Function
    Public Overridable Function GetValueListID() As Integer
        Return -1
    End Function

    ' Automatic value types: MFDatatypeBoolean, MFDatatypeInteger, 
    ' MFDatatypeInteger64 -> add value to saved search or empty
    '
    ' MFDatatypeDate, MFDatatypeTimestamp -> MFilesAPI.MFDatatypeDate: date from first day this month.
    ' MFDatatypeDate, MFDatatypeTimestamp -> MFilesAPI.MFDatatypeTimestamp: empty -> today.
    '
    ' Meaning no automatic fiel value in M-Files or computed value:
    ' MFDatatypeText, MFDatatypeMultiLineText, MFDatatypeMultiSelectLookup, MFDatatypeLookup, MFDatatypeTime, MFDatatypeFloating, MFDatatypeDouble, MFDatatypeFILETIME
    Public ReadOnly Property AutomaticValueType() As Boolean
        Get
            CheckInitialized()
            Return m_bAutomaticValue
        End Get
    End Property

    Public ReadOnly Property EditAccess() As Boolean
        Get
            Return m_bEditAccess
        End Get
    End Property

    ''' <summary>
    ''' Uses the stored TypedValue while it is still set, otherwise asks the subclass to build one
    ''' from the current plain value.
    ''' </summary>
    Public Function GetMFAPIPropertyValue() As MFilesAPI.PropertyValue

        Dim oValue As New MFilesAPI.PropertyValue
        oValue.PropertyDef = m_iPropDefID
        If IsNothing(m_tvValue) Then
            ' Create TypedValue from m_oValue
            oValue.TypedValue = GetValueForMFilesAPIPropertyValue()
        Else
            oValue.TypedValue = m_tvValue
        End If

        Return oValue

    End Function
    Protected MustOverride Function GetValueForMFilesAPIPropertyValue() As MFilesAPI.TypedValue

    ' Return true, if ok,
    ' Return false, if property required, value null and object is new 
    '               and property doesn't have automatic value.
    Public Function ValidateRequired() As Boolean

        ValidateRequired = True

        If IsNULL() And m_bRequired And m_eUpdateType = MFilesAPI.MFUpdateType.MFUpdateTypeNormal And Not AutomaticValueType Then

            Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' Required properties get " * :" instead of ":" after the name; the label is HTML-encoded
    ''' before it goes into the cell text.
    ''' </summary>
    Protected Sub RenderFieldLabel(ByRef oTableCell As System.Web.UI.WebControls.TableCell)

        CheckInitialized()

        Dim szLabel As String
        szLabel = GetPropDefName() & ":"
        If m_bRequired Then
            szLabel = GetPropDefName() & " * :"
        End If
        szLabel = System.Web.HttpUtility.HtmlEncode(szLabel)
        oTableCell.CssClass = "MFEditText"
        oTableCell.Text = szLabel
        oTableCell.Width = System.Web.UI.WebControls.Unit.Pixel(130)

    End Sub


    ''' <summary>
    ''' An automatic property on a new document or manual property shows the localized automatic
    ''' text instead of szValue, and any automatic property is rendered read-only even when bEnabled
    ''' is True.
    ''' </summary>
    Protected Sub RenderEditTextBox(ByRef oTableCell As System.Web.UI.WebControls.TableCell, _
                                                        ByRef ctrlTextBox As System.Web.UI.WebControls.TextBox, _
                                                        ByVal szValue As String, ByVal bEnabled As Boolean, Optional ByVal bEnableViewState As Boolean = False)

        CheckInitialized()
        If (AutomaticValueType And (m_bNewDocument Or m_bNewManualProperty)) Then
            szValue = Helper.LoadResourceString(0, RESOURCE_ID_AUTOMATIC_PROPERTY_VALUE, False)
        End If

        ' Do not allow values which will be set by automatic property value change
        Dim bEnabledLocal As Boolean = bEnabled
        If AutomaticValueType Then bEnabledLocal = False

        ctrlTextBox.EnableViewState = bEnableViewState
        ' Sets the control ID through GetControlName, which callers such as the date renderer read
        ' afterwards to link other controls to this box.
        ctrlTextBox.ID = GetControlName()
        ctrlTextBox.Text = szValue
        ctrlTextBox.ReadOnly = Not bEnabledLocal

        ctrlTextBox.CssClass = GetEditControlCssClass(ctrlTextBox.ReadOnly)
        oTableCell.Controls.Add(ctrlTextBox)

    End Sub

    ''' <summary>
    ''' Builds IDs as "&lt;counter&gt;_prop_&lt;propdef id&gt;" from a session counter and then
    ''' advances it, so each call gives a new ID; with counter 5 and property 1020 the result is
    ''' "5_prop_1020" and the counter becomes 6.
    ''' </summary>
    Protected Function GetControlName() As String
        Dim szID As String
        szID = m_oOwner.GetSession("iFormCtrlCount") & "_" & "prop_" & CStr(m_iPropDefID)
        m_oOwner.GetSession("iFormCtrlCount") = m_oOwner.GetSession("iFormCtrlCount") + 1
        Return szID
    End Function

    Protected Overridable Function GetEditControlCssClass(ByVal bReadOnly As Boolean) As String

        Dim szClass As String = "MFEditTextBox"
        If bReadOnly Then szClass = "MFEditTextBoxReadOnly"
        Return szClass

    End Function

    Public Sub SetAddedByUserFlag(ByVal bAddedByUser As Boolean)

        m_bAddedByUser = bAddedByUser

    End Sub

    ''' <summary>
    ''' The link calls the page's MFRefreshList script with this property's definition ID.
    ''' </summary>
    Protected Sub AddRefreshListLink(ByRef oTableCell As System.Web.UI.WebControls.TableCell)

        If EditAccess = False Then Exit Sub ' No access -> no link

        Dim oLink As New System.Web.UI.WebControls.HyperLink()

        oLink.ImageUrl = "./res/refresh.png"

        oLink.NavigateUrl = "javascript:MFRefreshList(" & GetPropDefID() & ");"
        oLink.ToolTip = Helper.LoadResourceString(0, 26166, False) ' "Refresh list"
        oTableCell.Controls.Add(oLink)

    End Sub

    ''' <summary>
    ''' The link passes the value list ID, not the property ID, to MFAddValueToValueList.
    ''' </summary>
    Protected Sub AddAddValueLink(ByRef oTableCell As System.Web.UI.WebControls.TableCell, ByVal iValueListID As Integer)

        If EditAccess = False Then Exit Sub ' No access -> no link

        Dim oLink As New System.Web.UI.WebControls.HyperLink()

        oLink.ImageUrl = "./res/addvaluelistitem.png"
        oLink.NavigateUrl = "javascript:MFAddValueToValueList(" & iValueListID & ");"
        oLink.ToolTip = Helper.LoadResourceString(0, 26167, False) ' "Add value to value list"
        oTableCell.Controls.Add(oLink)

    End Sub

    ''' <summary>
    ''' The remove link appears only for properties the user added and can edit.
    ''' </summary>
    Protected Sub AddRemovePropertyLinkIfAddedByUser(ByRef oTableCell As System.Web.UI.WebControls.TableCell)

        If (Not m_bAddedByUser) Or Not EditAccess Then Exit Sub

        Dim oLink As New System.Web.UI.WebControls.HyperLink()
        oLink.ImageUrl = "./res/removeproperty.png"
        oLink.NavigateUrl = "javascript:MFRemoveProperty(" & GetPropDefID() & ");"
        oLink.ToolTip = Helper.LoadResourceString(0, 26169, False)
        oTableCell.Controls.Add(oLink)


    End Sub

    ''' <summary>
    ''' Throws rather than returning defaults, so a missing Initialize call shows up at the first
    ''' render or value read.
    ''' </summary>
    Protected Sub CheckInitialized()
        If Not m_bInitialized Then
            Throw New System.SystemException("Property not initialized.")
        End If
    End Sub

End Class

''' <summary>
''' Checkbox property held as Integer: -1 for empty, 0 for false, 1 for true, matching the drop-down
''' item values.
''' </summary>
Public Class CMFPropertyBoolean
    Inherits CMFProperty

    Public Sub New(ByRef szPropDefName As String, ByRef oProp As MFilesAPI.PropertyValue, _
                ByVal bRequired As Boolean, ByVal eUpdateType As MFilesAPI.MFUpdateType, ByVal bAddedByUser As Boolean, _
                ByRef oOwner As CMFProperties, ByVal iOwnerPropDefID As Integer)
        MyBase.New(szPropDefName, oProp.PropertyDef, bRequired, eUpdateType, bAddedByUser, oOwner, iOwnerPropDefID)
        ' A NULL stored value becomes -1; otherwise the stored value is converted to Boolean and
        ' mapped to 1 or 0.
        Dim iValue As Integer = -1
        If Not oProp.TypedValue.IsNULL() Then
            ' M-Files version 4.0: Checkbox values are stored as integers 0 (== false) and 1 (== true)
            If CBool(oProp.TypedValue.Value) Then
                iValue = 1
            Else
                iValue = 0
            End If
        End If
        ' Because iValue is always a non-Nothing Integer, the TypedValue is not kept and saving
        ' always rebuilds a Boolean from the integer.
        SetInitialValue(iValue, oProp.TypedValue)
    End Sub

    Protected Overrides Function GetValueForMFilesAPIPropertyValue() As MFilesAPI.TypedValue
        Dim oTypedValue As New MFilesAPI.TypedValue
        Dim oValue As Object = Nothing

        ' Any non-zero integer maps to True and 0 to False; an empty value (-1) is saved as a NULL
        ' Boolean.
        If Not IsNULL() Then
            oValue = False
            ' M-Files version 4.0: Checkbox values are stored as integers 0 (== false) and 1 (== true)
            If GetValue() <> 0 Then oValue = True
            oTypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeBoolean, oValue)
        Else
            oTypedValue.SetValueToNULL(MFilesAPI.MFDataType.MFDatatypeBoolean)
        End If
        Return oTypedValue
    End Function

    Public Overrides Function ValidateValue() As Boolean
        ValidateValue = True
        ' Only -1, 0 and 1 are accepted; automatic values (which may read as "") skip the check.
        If Not AutomaticValueType AndAlso (GetValue() <> -1 And GetValue() <> 0 And GetValue() <> 1) Then ValidateValue = False
    End Function

    Public Overrides Function IsNULL() As Boolean
        ' Checking for "" first with OrElse keeps CInt from being applied to the empty string an
        ' automatic value reads as.
        IsNULL = False
        ' An automatic value that reads as "" (or Nothing) is NULL too.
        If CStr(Value) = "" OrElse CInt(Value) = -1 Then IsNULL = True
    End Function

    Public Overrides Sub RenderControl(ByRef oTableRow As System.Web.UI.WebControls.TableRow, _
            ByVal bEnabled As Boolean, ByRef oVault As MFilesAPI.Vault)

        Dim oTableCell1, oTableCell2, oTableCell3 As System.Web.UI.WebControls.TableCell

        oTableCell1 = New System.Web.UI.WebControls.TableCell
        oTableCell2 = New System.Web.UI.WebControls.TableCell
        oTableCell3 = New System.Web.UI.WebControls.TableCell
        oTableCell1.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle
        oTableCell2.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle
        oTableCell3.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle

        RenderFieldLabel(oTableCell1)

        '//////////////////////////////////////////////////////////////////////////////////////////////////////////
        '// List box
        '//////////////////////////////////////////////////////////////////////////////////////////////////////////

        Dim szControlName As String = GetControlName()

        Dim szListValue0 As String
        Dim szListValue1 As String

        szListValue1 = Helper.LoadResourceString(0, 26159, False)
        szListValue0 = Helper.LoadResourceString(0, 26160, False)

        Dim ctrlList As New System.Web.UI.WebControls.DropDownList
        ctrlList.EnableViewState = False
        ctrlList.ID = szControlName
        ' The first item, empty text with value -1, lets the user clear the checkbox; posting it
        ' back gives -1, which IsNULL treats as empty.
        ctrlList.Items.Add(New System.Web.UI.WebControls.ListItem("", -1))

        ctrlList.Items.Add(New System.Web.UI.WebControls.ListItem(szListValue0, 0))
        ctrlList.Items.Add(New System.Web.UI.WebControls.ListItem(szListValue1, 1))

        ctrlList.Enabled = bEnabled
        ctrlList.CssClass = "MFEditDropDown"

        ' With no selection set the list shows the empty first item, so a NULL value needs no
        ' explicit selection.
        If Not IsNULL() Then
            ctrlList.SelectedValue = CStr(CInt(Value))
        End If

        oTableCell2.Controls.Add(ctrlList)
        AddRemovePropertyLinkIfAddedByUser(oTableCell2)

        oTableCell3.Text = "&nbsp;"

        Dim oCells As System.Web.UI.WebControls.TableCellCollection
        oCells = oTableRow.Cells
        oCells.Add(oTableCell1)
        oCells.Add(oTableCell2)
        oCells.Add(oTableCell3)

    End Sub

    ''' <summary>
    ''' The posted text is one of the item values "-1", "0" or "1", converted with CInt before
    ''' SetValue, which drops it without edit access.
    ''' </summary>
    Public Overrides Function SetValueFromForm(ByRef szValue As String, ByRef oParam As Object) As Boolean
        SetValue(CInt(szValue))
        SetValueFromForm = True
    End Function
End Class

''' <summary>
''' Date property held as the display string of the stored value or the posted text; it is converted
''' to a date only when saved.
''' </summary>
Public Class CMFPropertyDate
    Inherits CMFProperty

    Public Sub New(ByRef szPropDefName As String, ByRef oProp As MFilesAPI.PropertyValue, _
                ByVal bRequired As Boolean, ByVal eUpdateType As MFilesAPI.MFUpdateType, ByVal bAddedByUser As Boolean, _
                ByRef oOwner As CMFProperties, ByVal iOwnerPropDefID As Integer)
        MyBase.New(szPropDefName, oProp.PropertyDef, bRequired, eUpdateType, bAddedByUser, oOwner, iOwnerPropDefID)
        ' The stored value is kept as its display text, so when that text is set the TypedValue
        ' itself is not retained.
        SetInitialValue(oProp.TypedValue.DisplayValue, oProp.TypedValue)
    End Sub

    Protected Overrides Function GetValueForMFilesAPIPropertyValue() As MFilesAPI.TypedValue
        Dim oTypedValue As New MFilesAPI.TypedValue
        Dim oValue As Object = Nothing

        If Not IsNULL() Then
            ' CDate parses the string with the current culture, so the text must already have
            ' passed ValidateValue.
            oValue = CDate(Value)
            oTypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeDate, oValue)
        Else
            oTypedValue.SetValueToNULL(MFilesAPI.MFDataType.MFDatatypeDate)
        End If
        Return oTypedValue
    End Function

    ' Validate some property values.
    ' If property value exists, it must be valid date.
    Public Overrides Function ValidateValue() As Boolean

        ValidateValue = True

        ' Automatic values skip the check because they read as "" or are replaced by the automatic
        ' value when stored.
        If Not IsNULL() And Not AutomaticValueType Then
            ValidateValue = Helper.ValidateDateString(CStr(Value))
        End If

    End Function

    Public Overrides Function IsNULL() As Boolean
        IsNULL = False
        If CStr(Value) = "" Then IsNULL = True
    End Function

    Protected Overrides Function GetEditControlCssClass(ByVal bReadOnly As Boolean) As String
        Dim szClass As String = "MFEditTextBoxShort"
        If bReadOnly Then szClass = "MFEditTextBoxShortReadOnly"
        Return szClass
    End Function

    Public Overrides Sub RenderControl(ByRef oTableRow As System.Web.UI.WebControls.TableRow, _
        ByVal bEnabled As Boolean, ByRef oVault As MFilesAPI.Vault)

        Dim oTableCell1, oTableCell2, oTableCell3 As System.Web.UI.WebControls.TableCell

        oTableCell1 = New System.Web.UI.WebControls.TableCell
        oTableCell2 = New System.Web.UI.WebControls.TableCell
        oTableCell3 = New System.Web.UI.WebControls.TableCell
        oTableCell1.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle
        oTableCell2.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle
        oTableCell3.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle

        RenderFieldLabel(oTableCell1)

        '//////////////////////////////////////////////////////////////////////////////////////////////////////////
        '// Date edit
        '//////////////////////////////////////////////////////////////////////////////////////////////////////////
        Dim ctrlTextBox As New System.Web.UI.WebControls.TextBox

        Dim szValue As String = CStr(Value)

        ' View state is enabled for this box, unlike the other types, and the call also assigns
        ' ctrlTextBox.ID, which the calendar below uses.
        RenderEditTextBox(oTableCell2, ctrlTextBox, szValue, bEnabled, True)

        ' Create date format to be used by pop-up calendar
        Dim szDateFormat As String = Helper.GetLocaleSpecificDateFormat()
        ' The pop-up calendar format is built in lower case with single m and d widened to mm and
        ' dd; for example "M/d/yyyy" becomes "m/d/yyyy", then "mm/d/yyyy", then "mm/dd/yyyy".
        szDateFormat = szDateFormat.ToLowerInvariant()
        If InStr(szDateFormat, ("m")) <> 0 And InStr(szDateFormat, "mm") = 0 Then
            szDateFormat = Replace(szDateFormat, "m", "mm")
        End If
        If InStr(szDateFormat, ("d")) <> 0 And InStr(szDateFormat, "dd") = 0 Then
            szDateFormat = Replace(szDateFormat, "d", "dd")
        End If

        ' No calendar is added when the field is disabled or automatic, since the text box is
        ' read-only then.
        If bEnabled And Not AutomaticValueType Then
            Dim oCalendar As New DrameTec.Calendar.Calendar
            oCalendar.ScriptPath = "./"
            oCalendar.StyleFolder = "./res/"
            oCalendar.ID = "calendar_" & ctrlTextBox.ID
            oCalendar.DatePickerMode = True
            oCalendar.DateFormat = szDateFormat
            oCalendar.TitleText = Date.Today
            ' Binds the calendar to the text box by its ID, so it must follow RenderEditTextBox,
            ' which assigns that ID.
            oCalendar.TextBoxId = ctrlTextBox.ID
            oCalendar.DatePickerButtonText = "<img src='./res/calendar.png'>"
            oCalendar.EnableViewState = False
            oCalendar.DoubleCalendarMode = False
            oCalendar.Visible = bEnabled
            oTableCell2.Controls.Add(oCalendar)
        End If

        AddRemovePropertyLinkIfAddedByUser(oTableCell2)

        oTableCell3.Text = "&nbsp;"

        Dim oCells As System.Web.UI.WebControls.TableCellCollection
        oCells = oTableRow.Cells

        oCells.Add(oTableCell1)
        oCells.Add(oTableCell2)
        oCells.Add(oTableCell3)

    End Sub

    ''' <summary>
    ''' The raw text is stored unchecked; ValidateValue decides later whether it is a date.
    ''' </summary>
    Public Overrides Function SetValueFromForm(ByRef szValue As String, ByRef oParam As Object) As Boolean
        SetValue(szValue)
        SetValueFromForm = True
    End Function
End Class

''' <summary>
''' FILETIME property shown and edited as a whole number in a text box.
''' </summary>
Public Class CMFPropertyFILETIME
    Inherits CMFProperty

    Public Sub New(ByRef szPropDefName As String, ByRef oProp As MFilesAPI.PropertyValue, _
                ByVal bRequired As Boolean, ByVal eUpdateType As MFilesAPI.MFUpdateType, ByVal bAddedByUser As Boolean, _
                ByRef oOwner As CMFProperties, ByVal iOwnerPropDefID As Integer)
        MyBase.New(szPropDefName, oProp.PropertyDef, bRequired, eUpdateType, bAddedByUser, oOwner, iOwnerPropDefID)
        ' Passing Nothing keeps a clone of the stored TypedValue, so Value reads its display text
        ' and an unchanged value is saved back exactly as loaded.
        SetInitialValue(Nothing, oProp.TypedValue)
    End Sub

    Protected Overrides Function GetValueForMFilesAPIPropertyValue() As MFilesAPI.TypedValue
        Dim oTypedValue As New MFilesAPI.TypedValue
        Dim oValue As Object = Nothing

        If Not IsNULL() Then
            ' ValidateValue has refused values outside the Long range.
            oValue = CLng(Value)
            oTypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeFILETIME, oValue)
        Else
            oTypedValue.SetValueToNULL(MFilesAPI.MFDataType.MFDatatypeFILETIME)
        End If
        Return oTypedValue
    End Function

    ' Validate some property values.
    ' If property value exists, it must be valid decimal number (automatic property values are not verified since automatic value will be stored).
    Public Overrides Function ValidateValue() As Boolean

        ValidateValue = True

        ' Rejects non-numeric text, text containing "." or ",", and numbers outside the Long
        ' range; for example "1e20" is numeric and has neither separator, but 1e20 is at least
        ' 2^63 (about 9.22e18), so it fails.
        If Not IsNULL() And Not AutomaticValueType Then
            If IsNumeric(Value) Then
                If InStr(CStr(Value), ".") <> 0 Or InStr(CStr(Value), ",") <> 0 Then
                    ValidateValue = False

                ElseIf CDbl(Value) < -(2 ^ 63) Or CDbl(Value) >= 2 ^ 63 Then
                    ' Outside the Long range CLng would overflow on save.
                    ValidateValue = False
                End If
            Else
                ValidateValue = False
            End If

        End If

    End Function

    Public Overrides Function IsNULL() As Boolean
        IsNULL = False
        If CStr(Value) = "" Then IsNULL = True
    End Function

    Public Overrides Sub RenderControl(ByRef oTableRow As System.Web.UI.WebControls.TableRow, _
        ByVal bEnabled As Boolean, ByRef oVault As MFilesAPI.Vault)

        Dim oTableCell1, oTableCell2, oTableCell3 As System.Web.UI.WebControls.TableCell

        oTableCell1 = New System.Web.UI.WebControls.TableCell
        oTableCell2 = New System.Web.UI.WebControls.TableCell
        oTableCell3 = New System.Web.UI.WebControls.TableCell
        oTableCell1.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle
        oTableCell2.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle
        oTableCell3.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle

        RenderFieldLabel(oTableCell1)

        '//////////////////////////////////////////////////////////////////////////////////////////////////////////
        '// ID list control (file size in bytes)
        '//////////////////////////////////////////////////////////////////////////////////////////////////////////

        Dim szControlName As String = GetControlName()

        Dim ctrlTextBox As New System.Web.UI.WebControls.TextBox

        ' Before any edit this is the display text of the stored FILETIME value.
        Dim szValue As String = CStr(Value)

        RenderEditTextBox(oTableCell2, ctrlTextBox, szValue, bEnabled)

        AddRemovePropertyLinkIfAddedByUser(oTableCell2)

        oTableCell3.Text = "&nbsp;"

        Dim oCells As System.Web.UI.WebControls.TableCellCollection
        oCells = oTableRow.Cells

        oCells.Add(oTableCell1)
        oCells.Add(oTableCell2)
        oCells.Add(oTableCell3)

    End Sub

    ''' <summary>
    ''' The text is stored as typed; ValidateValue checks it before saving.
    ''' </summary>
    Public Overrides Function SetValueFromForm(ByRef szValue As String, ByRef oParam As Object) As Boolean
        SetValue(szValue)
        SetValueFromForm = True
    End Function
End Class

''' <summary>
''' Floating-point property kept as a string until saving, when it is converted to Double.
''' </summary>
Public Class CMFPropertyFloat
    Inherits CMFProperty

    Public Sub New(ByRef szPropDefName As String, ByRef oProp As MFilesAPI.PropertyValue, _
             ByVal bRequired As Boolean, ByVal eUpdateType As MFilesAPI.MFUpdateType, ByVal bAddedByUser As Boolean, _
             ByRef oOwner As CMFProperties, ByVal iOwnerPropDefID As Integer)
        MyBase.New(szPropDefName, oProp.PropertyDef, bRequired, eUpdateType, bAddedByUser, oOwner, iOwnerPropDefID)
        ' As with dates, the display text becomes the plain value, so a set text replaces the
        ' stored TypedValue.
        SetInitialValue(oProp.TypedValue.DisplayValue, oProp.TypedValue)
    End Sub

    Protected Overrides Function GetValueForMFilesAPIPropertyValue() As MFilesAPI.TypedValue
        Dim oTypedValue As New MFilesAPI.TypedValue
        Dim oValue As Object = Nothing

        If Not IsNULL() Then
            ' CDbl uses the current culture, so the decimal separator must match what IsNumeric
            ' accepted in ValidateValue.
            oValue = CDbl(Value)
            oTypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeFloating, oValue)
        Else
            oTypedValue.SetValueToNULL(MFilesAPI.MFDataType.MFDatatypeFloating)
        End If
        Return oTypedValue
    End Function

    ' Validate some property values.
    ' If property value exists, it must be valid numeric value.
    Public Overrides Function ValidateValue() As Boolean

        ValidateValue = True

        ' Only checks that the text is numeric; unlike FILETIME, separators are allowed and no
        ' range is enforced.
        If Not IsNULL() And Not AutomaticValueType Then
            If Not IsNumeric(Value) Then
                ValidateValue = False
            End If

        End If

    End Function

    Public Overrides Function IsNULL() As Boolean
        IsNULL = False
        If CStr(Value) = "" Then IsNULL = True
    End Function

    Public Overrides Sub RenderControl(ByRef oTableRow As System.Web.UI.WebControls.TableRow, _
        ByVal bEnabled As Boolean, ByRef oVault As MFilesAPI.Vault)

        Dim oTableCell1, oTableCell2, oTableCell3 As System.Web.UI.WebControls.TableCell

        oTableCell1 = New System.Web.UI.WebControls.TableCell
        oTableCell2 = New System.Web.UI.WebControls.TableCell
        oTableCell3 = New System.Web.UI.WebControls.TableCell
        oTableCell1.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle
        oTableCell2.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle
        oTableCell3.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle

        RenderFieldLabel(oTableCell1)

        '//////////////////////////////////////////////////////////////////////////////////////////////////////////
        '// Float value edit
        '//////////////////////////////////////////////////////////////////////////////////////////////////////////
        Dim ctrlTextBox As New System.Web.UI.WebControls.TextBox
        Dim szValue As String = CStr(Value)

        ' No view state flag is passed, so this text box uses the default of False from
        ' RenderEditTextBox.
        RenderEditTextBox(oTableCell2, ctrlTextBox, szValue, bEnabled)

        AddRemovePropertyLinkIfAddedByUser(oTableCell2)

        oTableCell3.Text = "&nbsp;"

        Dim oCells As System.Web.UI.WebControls.TableCellCollection
        oCells = oTableRow.Cells

        oCells.Add(oTableCell1)
        oCells.Add(oTableCell2)
        oCells.Add(oTableCell3)

    End Sub

    ''' <summary>
    ''' Posted text is stored without conversion; an empty string makes the property NULL.
    ''' </summary>
    Public Overrides Function SetValueFromForm(ByRef szValue As String, ByRef oParam As Object) As Boolean
        SetValue(szValue)
        SetValueFromForm = True
    End Function
End Class
