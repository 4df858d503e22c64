Imports MFilesAPI
Imports System.Web.UI.WebControls

Public Class CMFPropertyMultiSelectLookup

	Inherits CMFPropertyLookupBase

#Region " Declarations "

	Private m_arrFilters() As String = {} ' Filter array for search condition when searching Lookup items
	Private m_dicValidClasses As New Dictionary(Of Integer, ObjectClass) ' stores valid classes as a dictionary for quick access when filtering value list items
	Private m_bFilterSelectableValueListItems As Boolean = False ' Specifies whether we need to filter selectable value list items

#End Region

	Sub New(ByRef szPropDefName As String, ByRef oProp As PropertyValue, ByVal bRequired As Boolean, ByVal iValueListID As Integer, ByVal bAllowAddValues As Boolean, ByVal eUpdateType As MFUpdateType, ByVal bAddedByUser As Boolean, ByRef oOwner As CMFProperties, ByVal iOwnerPropDefID As Integer, ByVal bRealObjectType As Boolean)
		MyBase.New(szPropDefName, oProp, bRequired, iValueListID, bAllowAddValues, eUpdateType, bAddedByUser, oOwner, iOwnerPropDefID, bRealObjectType)

		Dim arrSelectedItems() As CMFSelectedValueListItem
		Dim arrCurrentValues() As String

		' Determine if we need to do any internal filtering because there are no filter strings in this property
		If oProp.PropertyDef = 36 Then
			Dim iClassTypeID As Integer = oOwner.GetObjVer.Type

			' get object class collection for lookups
			Dim classes As ObjectClasses = oOwner.GetVault.ClassOperations.GetObjectClasses(iClassTypeID)

			For Each oClass As ObjectClass In classes
				' Dictionary.Add throws if the same class ID comes back twice.
				m_dicValidClasses.Add(oClass.ID, oClass)
			Next

			m_bFilterSelectableValueListItems = True
		End If

		ReDim arrSelectedItems(-1)
		ReDim arrCurrentValues(-1)

		If IsArray(oProp.TypedValue.Value) Then
			ReDim arrSelectedItems(UBound(oProp.TypedValue.Value))
			' The filter array must be sized before FilterString is set below, and it stays
			' index-aligned with the value slots.
			ReDim m_arrFilters(UBound(oProp.TypedValue.Value))

			For iIndex As Integer = 0 To UBound(arrSelectedItems)
				Dim bContainsNumbersOnly As Boolean = False
				' An empty display-name column marks the item as numbers-only.
				If oProp.TypedValue.Value(iIndex, 1) = "" Then
					bContainsNumbersOnly = True
				End If

				arrSelectedItems(iIndex) = New CMFSelectedValueListItem(iIndex, oProp.TypedValue, iValueListID, bContainsNumbersOnly)
				Me.FilterString(iIndex) = "*"
			Next
		Else
			' With no stored array there is still one empty slot, so at least one drop-down is
			' always rendered.
			ReDim arrSelectedItems(0)
			arrSelectedItems(0) = Nothing
			ReDim m_arrFilters(0)
			Me.FilterString(0) = "*"
		End If

		SetInitialValue(arrSelectedItems, oProp.TypedValue)
	End Sub

	''' <summary>
	''' Builds the multi-select lookup value from the non-empty slots.
	''' </summary>
	Protected Overrides Function GetValueForMFilesAPIPropertyValue() As MFilesAPI.TypedValue
		GetValueForMFilesAPIPropertyValue = New MFilesAPI.TypedValue

		Dim iIndex2, iIndex As Integer
		iIndex = 0

		Dim arrItems(-1) As Object ' Indexed on ID

		For iIndex = 0 To UBound(Me.Value)
			If Not IsNothing(Me.Value(iIndex)) Then
				Dim oItem As CMFSelectedValueListItem = Me.Value(iIndex)
				Dim bFoundInArrItems As Boolean
				bFoundInArrItems = False

				' Duplicate IDs across slots are written only once, and the first slot with that
				' ID wins.
				For iIndex2 = 0 To UBound(arrItems)
					If oItem.ValueListItemID = arrItems(iIndex2)(0) Then
						bFoundInArrItems = True
						Exit For
					End If
				Next

				If Not bFoundInArrItems Then
					ReDim Preserve arrItems(UBound(arrItems) + 1)

					arrItems(UBound(arrItems)) = New Object() {oItem.ValueListItemID, oItem.DisplayName, oItem.TargetVersion, oItem.Deleted}
				End If
			End If
		Next


		' The rows are ID, display name, target version and deleted flag. With no selected items
		' UBound is -1, so the array has no rows.
		Dim arrItemsFinal(UBound(arrItems), 3) As Object

		'Convert to multi-dimensional array
		For iIndex = 0 To UBound(arrItems)
			arrItemsFinal(iIndex, 0) = arrItems(iIndex)(0)
			arrItemsFinal(iIndex, 1) = arrItems(iIndex)(1)
			arrItemsFinal(iIndex, 2) = arrItems(iIndex)(2)
			arrItemsFinal(iIndex, 3) = arrItems(iIndex)(3)
		Next

		GetValueForMFilesAPIPropertyValue.SetValue(MFDataType.MFDatatypeMultiSelectLookup, arrItemsFinal)
	End Function

	''' <summary>
	''' Returns True when every slot is empty.
	''' </summary>
	Public Overrides Function IsNULL() As Boolean
		IsNULL = True

		For iIndex As Integer = 0 To UBound(Me.Value)
			If Not IsNothing(Me.Value(iIndex)) Then
				IsNULL = False
				Exit For
			End If
		Next
	End Function

	Public Overrides Sub RenderControl(ByRef oTableRow As System.Web.UI.WebControls.TableRow, ByVal bEnabled As Boolean, ByRef oVault As Vault)
		Dim oTableCellPropName As New TableCell
		Dim oTableCellControl As New TableCell
		Dim oTableCellAddedBy As New TableCell

		oTableCellPropName.VerticalAlign = VerticalAlign.Middle
		oTableCellControl.VerticalAlign = VerticalAlign.Bottom ' Bottom instead of Middle because in the case of lookups, if the property auto-updates, the page reloads and the list gets redrawn. 
		' So the top item remains stable in one place but the others jump around creating a jumping effect. Setting it to the bottom reduces the jumping effect.
		' The bottom of the later items should remain in the same place too.
		oTableCellAddedBy.VerticalAlign = VerticalAlign.Middle

		RenderFieldLabel(oTableCellPropName)

		Dim sControlName As String = GetControlName()
		Dim bOwnerExists As Boolean = False

		Dim iOwnerChild As Integer = m_oOwner.GetChild(m_iPropDefID)
		If iOwnerChild <> -1 Then
			bOwnerExists = True
		End If

		Dim oSearchCondition As SearchCondition = Nothing
		Dim bUsingOwner As Boolean = False
		Dim iOwner As Integer = GetOwner()
		Dim dicRemovedValues As New Dictionary(Of Integer, CMFSelectedValueListItem)
		Dim dicNewValues As New Dictionary(Of Integer, CMFSelectedValueListItem)

		If iOwner <> -1 And Not IsNothing(m_oOwner.GetProperty(GetOwner())) And Me.EditAccess Then
			bUsingOwner = True

			Dim oPropOwner As CMFPropertyLookupBase = m_oOwner.GetProperty(iOwner)
			If Not oPropOwner.IsNULL Then
				Dim selectedItemsFromOwner() As CMFSelectedValueListItem = oPropOwner.GetValue
				Dim iSelectedValueListItemIDs() As Object = {}
				For iIndex As Integer = 0 To UBound(selectedItemsFromOwner)
					If Not IsNothing(selectedItemsFromOwner(iIndex)) Then
						ReDim Preserve iSelectedValueListItemIDs(UBound(iSelectedValueListItemIDs) + 1)
						iSelectedValueListItemIDs(UBound(iSelectedValueListItemIDs)) = selectedItemsFromOwner(iIndex).ValueListItemID
					End If
				Next

				' The owner's own value list: its first slot may be empty.
				Dim iFromValueListID As Integer = oPropOwner.GetValueListID()
				If RealObjectType Then
					oSearchCondition = New SearchCondition()
					oSearchCondition.ConditionType = MFConditionType.MFConditionTypeEqual
					oSearchCondition.Expression.DataTypedValueValueList = iFromValueListID
					oSearchCondition.Expression.DataTypedValueDatatype = MFDataType.MFDatatypeLookup
					' Real object types are matched by the owner's value list. Other types are
					' matched on property definition 3. Either way, the allowed values are all the
					' owner's selected IDs.
					oSearchCondition.TypedValue.SetValue(MFDataType.MFDatatypeMultiSelectLookup, iSelectedValueListItemIDs)
				Else
					oSearchCondition = New SearchCondition()
					oSearchCondition.ConditionType = MFConditionType.MFConditionTypeEqual
					oSearchCondition.Expression.DataPropertyValuePropertyDef = MFValueListItemPropertyDef.MFValueListItemPropertyDefOwner
					oSearchCondition.TypedValue.SetValue(MFDataType.MFDatatypeMultiSelectLookup, iSelectedValueListItemIDs)
				End If

				' Hidden fields are dropped only when the owner's selection changed, so unchanged
				' postbacks keep them.
				If HaveOwnerItemsChanged(selectedItemsFromOwner) Then
					RemoveHiddenFields()
				End If

				SetOwnerItems(selectedItemsFromOwner)

			Else
				' With an empty owner, every slot is cleared and the owner items are reset to an
				' empty array.
				For iIndex As Integer = 0 To UBound(Me.Value)
					AssignValueOnIndex(iIndex, Nothing, dicNewValues, dicRemovedValues)
				Next
				' Remove hidden fields of previously uppropagated owner as the owner is now NULL
				RemoveHiddenFields()

				Dim dummyArray() As CMFSelectedValueListItem = {}
				SetOwnerItems(dummyArray)
			End If
		End If

		Dim iIndex2 As Integer
		For iIndex2 = 0 To UBound(Me.Value)
			Dim oDropDownList As New DropDownList

			' The list is rebuilt on every render. Its selection comes from Me.Value, not from
			' view state.
			oDropDownList.EnableViewState = False

			oDropDownList.ID = sControlName & "_" & iIndex2
			oDropDownList.CssClass = "MFEditDropDown"
			oDropDownList.Enabled = bEnabled
			oDropDownList.AutoPostBack = True
			' The blank first entry lets the user clear the slot. SetValueFromForm treats an empty
			' value as no selection.
			oDropDownList.Items.Add(New ListItem("", ""))

			Dim oValueListItemSearches As SearchConditions = Helper.GetSearchConditionsForValueListWithHelpOfFilterString(Me.FilterString(iIndex2))

			Dim bUseFilterForGetValueList As Boolean = False

			If bUsingOwner Then
				If Not EditAccess Then
					Err.Raise(514, "Cannot use owner to determine values when in read-only mode.")
				End If

				If Not IsNothing(oSearchCondition) Then
					' The owner condition is combined with the conditions built from the slot's
					' filter string, so an item must satisfy both.
					oValueListItemSearches.Add(0, oSearchCondition)
				Else
					AssignValueOnIndex(iIndex2, Nothing, dicNewValues, dicRemovedValues)
					m_arrFilters(iIndex2) = "*"
				End If
			End If


			Dim oValueListItems As ValueListItemSearchResults = Nothing
			If Not bUseFilterForGetValueList Then
				oValueListItems = oVault.ValueListItemOperations.SearchForValueListItems(Me.GetValueListID(), oValueListItemSearches, CBool(Me.Refresh), MFExternalDBRefreshType.MFExternalDBRefreshTypeQuick)
			End If

			' The refresh flag is cleared after the first search, so only the first drop-down asks
			' for an external database refresh and the remaining slots reuse that result.
			Me.Refresh = MFExternalDBRefreshType.MFExternalDBRefreshTypeNone

			Dim oSelectedValueListItem As CMFSelectedValueListItem = Me.Value(iIndex2)
			Dim iSelectedValueListItemID As Integer = -1
			If Not IsNothing(oSelectedValueListItem) Then
				iSelectedValueListItemID = oSelectedValueListItem.ValueListItemID
			End If
			Dim bFoundSelected As Boolean = False

			If Not IsNothing(oValueListItems) Then
				For Each oValueListItem As ValueListItem In oValueListItems
					Dim sAppendText As String = ""

					' if there is a value selected (assuming value is STRICT, so care about value selected in version), then check to see if version matches.
					' If we aren't using the current version, then mark it so we can inform the user that we have selected an older version.
					If Not iSelectedValueListItemID = -1 Then
						Dim oCurrentItem As CMFSelectedValueListItem = Me.Value(iIndex2)
						' A target version other than -1 means a specific older version is stored,
						' so the entry shows its version text instead of the plain name.
						If oCurrentItem.ValueListItemID = oValueListItem.ID And Not oCurrentItem.TargetVersion = -1 Then
							' We are NOT using the current version, so get the current version and put some text beside the dropdown list item 
							' to show that this is not the current version
							sAppendText = Helper.LoadResourceString(0, 27047, False)
							' %s in the resource text is replaced by the stored version number.
							sAppendText = sAppendText.Replace("%s", oCurrentItem.TargetVersion)
							sAppendText = oCurrentItem.DisplayName & " " & sAppendText
						End If

						' An item that the class filter below leaves out is not found.
						If oCurrentItem.ValueListItemID = oValueListItem.ID And (Not m_bFilterSelectableValueListItems OrElse m_dicValidClasses.ContainsKey(oValueListItem.ID)) Then
							bFoundSelected = True
						End If
					End If

					Dim sDisplayName As String = oValueListItem.Name
					If sAppendText <> "" Then
						sDisplayName = sAppendText
					End If

					If m_bFilterSelectableValueListItems Then
						If m_dicValidClasses.ContainsKey(oValueListItem.ID) Then
							oDropDownList.Items.Add(New ListItem(sDisplayName, oValueListItem.ID))
						End If
					Else
						oDropDownList.Items.Add(New ListItem(sDisplayName, oValueListItem.ID))
					End If
				Next
			End If

			' If the selection is not among the search results, a hidden or deleted item gets a
			' placeholder entry so the selection survives. Any other missing item is cleared from
			' its slot.
			If bFoundSelected Then
				oDropDownList.SelectedValue = iSelectedValueListItemID
			Else
				If Not IsNothing(Me.Value(iIndex2)) Then
					Dim oHiddenItem As CMFSelectedValueListItem = Me.Value(iIndex2)

					If oHiddenItem.Hidden Then
						oDropDownList.Items.Add(New ListItem(Helper.LoadResourceString(0, IDS_WEB_VALUE_LIST_ITEM_HIDDEN, False), oHiddenItem.ValueListItemID))
						oDropDownList.SelectedValue = oHiddenItem.ValueListItemID
					ElseIf oHiddenItem.Deleted Then
						Dim iOtherValueListItem As Integer = oHiddenItem.ValueListItemID
						Dim sDeleted As String
						Dim sDeletedText As String
						sDeleted = Helper.LoadResourceString(0, IDS_DELETED, False)
						sDeletedText = oHiddenItem.DisplayName & " " & sDeleted
						oDropDownList.Items.Add(New ListItem(sDeletedText, iOtherValueListItem))
						oDropDownList.SelectedValue = iOtherValueListItem
					Else
						'This can happen when an object is being deleted and the display name and ID are found on the object but the valuelistitem no longer exists.
						' Read-only rendering keeps the stored value: only an editable value is cleared.
						If EditAccess Then AssignValueOnIndex(iIndex2, Nothing, dicNewValues, dicRemovedValues)
					End If
				End If
			End If

			oTableCellControl.Controls.Add(oDropDownList)

			'======================================================'
			' Add more fields and remove field links/images
			'======================================================'
			Dim oLiteralMoreRemoveFields As New Literal

			Dim sAddFieldURI As String = "javascript:MFMoreFields(" & Me.GetPropDefID() & ");"
			Dim sAddFieldAltText As String = Helper.LoadResourceString(0, 26168, False)

			Dim sRemoveURI As String = "javascript:MFRemoveField(" & Me.GetPropDefID() & "," & iIndex2 & ");"
			Dim sRemoveFieldText As String = Helper.LoadResourceString(0, 26169, False)

			' One slot shows only the add icon. Earlier slots get a remove icon. The last slot
			' gets a combined image whose map uses the top 6 pixels to remove and pixels 8 to 14
			' to add.
			If UBound(Me.Value) = 0 Then
				' Property doesn't yet allow multiple selections. Inform the user that they can by clicking on + sign.
				oLiteralMoreRemoveFields.Text = "<a href='" & sAddFieldURI & "'><img src='./res/addfield.bmp' border='0' alt='' title='" & sAddFieldAltText & "'></a>&nbsp;"
			ElseIf UBound(Me.Value) > 0 And iIndex2 <> UBound(Me.Value) Then
				oLiteralMoreRemoveFields.Text = "<a href='" & sRemoveURI & "'><img src='./res/removefield.bmp' border='0' alt='' title='" & sRemoveFieldText & "'></a>&nbsp;"
			ElseIf UBound(Me.Value) > 0 And iIndex2 = UBound(Me.Value) Then
				' Lowest index field item
				' Add the Add/Remove button HTML icon
				Dim sMapName As String = "map_" & Me.GetPropDefID
				Dim sMapHTML As String = ""
				sMapHTML = sMapHTML & "<map name='" & sMapName & "'>"
				sMapHTML = sMapHTML & "<area shape='rect' coords='0,0,6,6' href='" & sRemoveURI & "' title='" & sRemoveFieldText & "'>"
				sMapHTML = sMapHTML & "<area shape='rect' coords='0,8,6,14' href='" & sAddFieldURI & "' title='" & sAddFieldAltText & "'>"
				sMapHTML = sMapHTML & "<area shape='default' nohref>"
				sMapHTML = sMapHTML & "</map>"
				oLiteralMoreRemoveFields.Text = sMapHTML & "<img src='./res/addremovefield.bmp' border='0' usemap='#" & sMapName & "'>&nbsp;"
			End If

			If EditAccess Then
				oTableCellControl.Controls.Add(oLiteralMoreRemoveFields)
			End If


			If EditAccess Then

				Dim oHyperLinkFilter As New HyperLink
				oHyperLinkFilter.ImageUrl = "./res/addfilterstring.png"
				' The filter text is placed inside a single-quoted script string, so it is escaped
				' first.
				oHyperLinkFilter.NavigateUrl = "javascript:MFSetFilterString(" & GetPropDefID() & "," & iIndex2 & ", '" & EncodeForScriptString(Me.FilterString(iIndex2)) & "');"
				oHyperLinkFilter.ToolTip = Helper.LoadResourceString(0, 26988, False)
				oTableCellControl.Controls.Add(oHyperLinkFilter)

			End If

			If Not iIndex2 = UBound(Me.Value) Then
				' Add a break for multiple fields if this is not the last fields
				Dim oLiteralBreak As New Literal
				oLiteralBreak.Text = "<br>"
				oTableCellControl.Controls.Add(oLiteralBreak)
			End If
		Next

		If UBound(Me.Value) = 0 Then
			AddRemovePropertyLinkIfAddedByUser(oTableCellControl)
		End If


		AddRefreshListLink(oTableCellControl)

		If AllowAddNewValues Then
			AddAddValueLink(oTableCellControl, Me.GetValueListID())
		End If

		oTableCellAddedBy.Text = "&nbsp;"

		' A UBound of 1 or more means at least two slots are shown.
		If UBound(Me.GetValue()) >= 1 Then
			' If the number of fields for user to see is 1 and above, we have a *problem* when aligning the 3 columns.
			' Change the property name cell to top, so things look good.
			oTableCellPropName.VerticalAlign = VerticalAlign.Top
		End If


		Dim oTableCellCollection As System.Web.UI.WebControls.TableCellCollection = oTableRow.Cells
		oTableCellCollection.Add(oTableCellPropName)
		oTableCellCollection.Add(oTableCellControl)
		oTableCellCollection.Add(oTableCellAddedBy)
	End Sub

	Public Overrides Function SetValueFromForm(ByRef szValue As String, ByRef oParam As Object) As Boolean
		If EditAccess Then
			' Nullness is captured before the assignment, so ResolveOwner runs only when a value
			' is picked while every slot was empty.
			Dim bNullValueBefore As Boolean = IsNULL()
			' oParam carries the index of the slot whose drop-down posted back.
			Dim iIndex As Integer = CInt(oParam)
			Dim szValueBefore As String = ""

			If Not IsNothing(Me.Value(iIndex)) Then
				szValueBefore = Me.Value(iIndex).ValueListItemID
			End If

			Dim szValueAfter As String = szValue

			Dim dicRemovedValues As New Dictionary(Of Integer, CMFSelectedValueListItem)
			Dim dicNewValues As New Dictionary(Of Integer, CMFSelectedValueListItem)

			' The comparison is on ID strings. An unchanged post leaves both dictionaries empty
			' but still reaches SelectedItemsChanged.
			If Not szValueBefore = szValueAfter Then
				If szValueAfter = "" Then
					' value was selected and a *null* value is being selected now
					AssignValueOnIndex(iIndex, Nothing, dicNewValues, dicRemovedValues)
				Else

					' Only the ID is known from the form. The display name is empty and the
					' version is -1.
					Dim oSelectedValueListItem As New CMFSelectedValueListItem(CInt(szValueAfter), "", -1, False, Me.GetValueListID(), False)
					AssignValueOnIndex(iIndex, oSelectedValueListItem, dicNewValues, dicRemovedValues)
				End If

				If bNullValueBefore Then
					ResolveOwner()
				End If
			End If

			SelectedItemsChanged(dicNewValues, dicRemovedValues)
		End If
		SetValueFromForm = True
	End Function

	Public Sub AddMoreFields()
		If Not EditAccess Then
			Err.Raise(514, "Cannot add field to a read-only property.")
		End If

		Dim iIndex2 As Integer
		' The value slots and filter array grow together to keep their indexes aligned. The new
		' slot is empty and matches everything.
		Dim oNewArray(UBound(Me.Value) + 1) As CMFSelectedValueListItem
		Dim arrNewFilters(UBound(m_arrFilters) + 1) As String

		For iIndex2 = 0 To UBound(Me.Value)
			oNewArray(iIndex2) = Me.Value(iIndex2)
			arrNewFilters(iIndex2) = m_arrFilters(iIndex2)
		Next

		oNewArray(UBound(oNewArray)) = Nothing ' The null element 
		arrNewFilters(UBound(arrNewFilters)) = "*"
		' The extra parentheses pass the array as an expression, so a ByRef parameter cannot
		' rebind the local.
		Me.SetValue((oNewArray))
		m_arrFilters = arrNewFilters
	End Sub

	Public Sub RemoveField(ByVal iIndex As Integer)
		If Not EditAccess Then
			Err.Raise(514, "Cannot remove field of a read-only property.")
		End If

		' A single remaining slot is never removed. iIndex must be an existing slot index.
		If UBound(Me.Value) > 0 Then
			Dim iIndex2 As Integer
			Dim iNewIndex As Integer = 0
			Dim oNewArray(UBound(Me.Value) - 1) As CMFSelectedValueListItem
			Dim arrNewFilters(UBound(m_arrFilters) - 1) As String

			For iIndex2 = 0 To UBound(Me.Value)
				If Not iIndex2 = iIndex Then
					oNewArray(iNewIndex) = Me.Value(iIndex2)
					arrNewFilters(iNewIndex) = m_arrFilters(iIndex2)
					iNewIndex = iNewIndex + 1
				End If
			Next

			Me.SetValue((oNewArray))
			m_arrFilters = arrNewFilters
		End If
	End Sub

	Default Public Property FilterString(ByVal iIndex As Integer) As String
		Get
			FilterString = m_arrFilters(iIndex)
		End Get
		Set(ByVal value As String)
			Dim szVal As String = value
			' An empty filter is stored as "*", so a slot never holds an empty filter.
			If szVal = "" Then
				szVal = "*"
			End If
			m_arrFilters(iIndex) = szVal
		End Set
	End Property

	Private Shared Function EncodeForScriptString(ByVal sText As String) As String
		If sText Is Nothing Then
			Return ""
		End If

		Dim oBuilder As New System.Text.StringBuilder()
		For Each c As Char In sText
			If Char.IsLetterOrDigit(c) Then
				oBuilder.Append(c)
			Else
				oBuilder.Append("\u").Append(Convert.ToInt32(c).ToString("x4"))
			End If
		Next
		Return oBuilder.ToString()
	End Function

	''' <summary>
	''' The new item goes into the first dictionary and the replaced item into the second, both
	''' keyed by value list item ID. Add throws if one call sequence records the same ID twice in
	''' the same dictionary.
	''' </summary>
	Private Sub AssignValueOnIndex(ByVal iIndex As Integer, ByRef oNewValue As CMFSelectedValueListItem, ByVal dicNewValues As Dictionary(Of Integer, CMFSelectedValueListItem), _
																			  ByRef dicRemovedValues As Dictionary(Of Integer, CMFSelectedValueListItem))

		If Not EditAccess Then
			Err.Raise(514, "No edit access")
		End If

		If Not IsNothing(oNewValue) Then
			dicNewValues(oNewValue.ValueListItemID) = oNewValue
		End If

		Dim oOldItem As CMFSelectedValueListItem = Me.Value(iIndex)

		If Not IsNothing(oOldItem) Then
			' Two slots may hold the same item.
			dicRemovedValues(oOldItem.ValueListItemID) = oOldItem
		End If

		Me.Value(iIndex) = oNewValue
	End Sub
End Class
