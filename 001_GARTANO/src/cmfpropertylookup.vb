' Edits a single-select lookup property through a drop-down list whose entries come from a vault
' value-list search. The value is either Nothing (NULL) or a one-element CMFSelectedValueListItem
' array; the constructor builds it from the vault's typed value, and SetValueFromForm builds it
' from the posted item ID. RenderControl narrows the search by a filter string and, when the
' property depends on an owner property in m_oOwner, by the owner's selected items. It clears the
' value when the owner is empty or the selected item is no longer listed. Because Option Strict is
' off here, calls such as Me.Value(0).ValueListItemID are late-bound and resolved at run time.
Option Explicit On

Public Class CMFPropertyLookup
	Inherits CMFPropertyLookupBase

	''' <summary>
	''' Filter text that RenderControl turns into value-list search conditions. SetFilterString maps
	''' empty text to "*", and an emptied owner resets it to "*".
	''' </summary>
	Private m_szValueListFilterString As String = "*"

	Public Sub New(ByRef szPropDefName As String, ByRef oProp As MFilesAPI.PropertyValue, ByVal bRequired As Boolean, ByVal iValueListID As Integer, ByVal bAllowAddValues As Boolean, ByVal eUpdateType As MFilesAPI.MFUpdateType, ByVal bAddedByUser As Boolean, ByRef oOwner As CMFProperties, ByVal iOwnerPropDefID As Integer, ByVal bRealObjectType As Boolean)
		MyBase.New(szPropDefName, oProp, bRequired, iValueListID, bAllowAddValues, eUpdateType, bAddedByUser, oOwner, iOwnerPropDefID, bRealObjectType)
		Dim oCMFSelectedValueListItem As CMFSelectedValueListItem
		Dim aCMFSelectedValueListItems() As CMFSelectedValueListItem = Nothing
		' A lookup's typed value is a two-dimensional array: (0, 0) is the item ID and (0, 1) its
		' display name. An ID of -1 is treated as no selection, so Value stays Nothing and IsNULL
		' reports NULL.
		If oProp.TypedValue.IsNULL = False And IsNothing(oProp.TypedValue.Value) = False Then
			If oProp.TypedValue.Value(0, 0) <> -1 Then
				Dim bDeleted As Boolean = False
				' An empty display name marks the referenced item as deleted, which later makes
				' RenderControl show it with a deleted marker.
				If oProp.TypedValue.Value(0, 1) = "" Then
					bDeleted = True
				End If
				oCMFSelectedValueListItem = New CMFSelectedValueListItem(oProp.TypedValue, iValueListID, bDeleted)
				ReDim aCMFSelectedValueListItems(0)
				aCMFSelectedValueListItems(0) = oCMFSelectedValueListItem
			End If
		End If

		Call Me.SetInitialValue(aCMFSelectedValueListItems, oProp.TypedValue)

		m_szValueListFilterString = "*"
	End Sub

	Public Overrides Function GetValue() As Object
		GetValue = Value
	End Function

	Public Overrides Sub SetValue(ByVal oValue As Object)
		' Nothing is accepted as the NULL value. Anything else must be an array whose first
		' element and whose array type are both CMFSelectedValueListItem, or error 513 is raised
		' before the base class stores it.
		If IsNothing(oValue) = False Then ' NULL
			If IsArray(oValue) = False Then
				Err.Raise(513, "GARTANO", "Undefined data type")
			End If
			If TypeOf oValue(0) Is CMFSelectedValueListItem = False Then
				Err.Raise(513, "GARTANO", "Undefined data type")
			End If
			If TypeOf oValue Is CMFSelectedValueListItem() = False Then
				Err.Raise(513, "GARTANO", "Undefined data type")
			End If
		End If

		MyBase.SetValue(oValue)
	End Sub

	Protected Overrides Function GetValueForMFilesAPIPropertyValue() As MFilesAPI.TypedValue
		GetValueForMFilesAPIPropertyValue = New MFilesAPI.TypedValue
		Dim oValue As Object = Nothing
		If Me.IsNULL <> True Then
			' Only the first selected item is written, as a four-element array of ID, display
			' name, target version and deleted flag, matching a single-select lookup.
			ReDim oValue(3)
			oValue(0) = Me.Value(0).ValueListItemID
			oValue(1) = Me.Value(0).DisplayName
			oValue(2) = Me.Value(0).TargetVersion
			oValue(3) = Me.Value(0).Deleted
			GetValueForMFilesAPIPropertyValue.SetValue(MFilesAPI.MFDataType.MFDatatypeLookup, oValue)
		Else
			GetValueForMFilesAPIPropertyValue.SetValueToNULL(MFilesAPI.MFDataType.MFDatatypeLookup)
		End If
	End Function

	Public Overrides Function IsNULL() As Boolean
		IsNULL = False
		If IsNothing(Me.Value) = True Then
			IsNULL = True
		End If
	End Function

	Public Overrides Sub RenderControl(ByRef oTableRow As System.Web.UI.WebControls.TableRow, ByVal bEnabled As Boolean, ByRef oVault As MFilesAPI.Vault)
		Dim oCellName As System.Web.UI.WebControls.TableCell
		Dim oCellValue As System.Web.UI.WebControls.TableCell
		Dim oCellExtra As System.Web.UI.WebControls.TableCell

		oCellName = New System.Web.UI.WebControls.TableCell
		oCellValue = New System.Web.UI.WebControls.TableCell
		oCellExtra = New System.Web.UI.WebControls.TableCell

		oCellName.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle
		oCellValue.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle
		oCellExtra.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle

		Call Me.RenderFieldLabel(oCellName)

		Dim szControlName As String
		szControlName = Me.GetControlName

		Dim oDropDownList As New System.Web.UI.WebControls.DropDownList
		' View state is off, so the list is rebuilt from the vault on every render. AutoPostBack
		' sends each change back to the server at once, so dependent properties can re-render.
		oDropDownList.EnableViewState = False
		oDropDownList.ID = szControlName

		oDropDownList.CssClass = "MFEditDropDown"
		oDropDownList.Enabled = bEnabled
		oDropDownList.AutoPostBack = True

		Dim oSearchConditions As MFilesAPI.SearchConditions
		oSearchConditions = Helper.GetSearchConditionsForValueListWithHelpOfFilterString(m_szValueListFilterString)

		' refresh the value list values if we have a new owner item
		Dim bRefreshTheList As Boolean = False

		Dim iOwner As Integer
		iOwner = Me.GetOwner

		' The owner filter applies only when this property has an owner ID and the owner
		' collection actually holds that property.
		If (iOwner <> -1) And IsNothing(Me.m_oOwner.GetProperty(Me.GetOwner)) = False Then
			If Me.m_oOwner.GetProperty(iOwner).IsNULL = False Then

				' refresh the list
				Dim aOwnerItems() As CMFSelectedValueListItem
				aOwnerItems = CType(Me.m_oOwner.GetProperty(iOwner).GetValue, CMFSelectedValueListItem())

				' changed to array temporarily 
				Dim iValueListItemIDsTemp(-1) As Object
				Dim n As Integer = 0

				' Empty slots in the owner's array are skipped, so only real item IDs reach the
				' search condition.
				For n = 0 To UBound(aOwnerItems)
					If IsNothing(aOwnerItems(n)) = False Then
						ReDim Preserve iValueListItemIDsTemp(1 + UBound(iValueListItemIDsTemp))
						iValueListItemIDsTemp(UBound(iValueListItemIDsTemp)) = aOwnerItems(n).ValueListItemID
					End If
				Next

				Dim iOwnerValueListID As Integer
				iOwnerValueListID = CType(aOwnerItems(0).ValueListID, Integer)

				' Both branches add a condition at index 0 matching any of the owner IDs, through
				' a multi-select typed value. For a real object type the match is on a lookup into
				' the owner's value list; otherwise it is on the value-list item's built-in owner
				' property.
				If Me.RealObjectType = True Then
					Dim oSearchCondition As New MFilesAPI.SearchCondition
					oSearchCondition.ConditionType = MFilesAPI.MFConditionType.MFConditionTypeEqual
					oSearchCondition.Expression.DataTypedValueValueList = iOwnerValueListID
					oSearchCondition.Expression.DataTypedValueDatatype = MFilesAPI.MFDataType.MFDatatypeLookup
					oSearchCondition.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeMultiSelectLookup, iValueListItemIDsTemp)
					oSearchConditions.Add(0, oSearchCondition)
				Else
					Dim oSearchCondition As New MFilesAPI.SearchCondition
					oSearchCondition.ConditionType = MFilesAPI.MFConditionType.MFConditionTypeEqual
					oSearchCondition.Expression.DataPropertyValuePropertyDef = MFilesAPI.MFValueListItemPropertyDef.MFValueListItemPropertyDefOwner
					oSearchCondition.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeMultiSelectLookup, iValueListItemIDsTemp)
					oSearchConditions.Add(0, oSearchCondition)
				End If

				' if the owner has changed, remove the existing select value lists
				If Me.HaveOwnerItemsChanged(aOwnerItems) = True Then
					Call Me.RemoveHiddenFields()
				End If

				Call Me.SetOwnerItems(aOwnerItems)
			Else
				' With an empty owner, this value is cleared, the filter is reset, and no search
				' runs, because bRefreshTheList = True skips it. The drop-down then holds only the
				' blank entry.
				Call Me.SetValue(Nothing)
				m_szValueListFilterString = "*"
				bRefreshTheList = True
				Call Me.RemoveHiddenFields()

				Dim aCMFSelectedValueListItems(-1) As CMFSelectedValueListItem
				Call Me.SetOwnerItems(aCMFSelectedValueListItems)
			End If
		End If

		Dim oValueListItems As MFilesAPI.ValueListItemSearchResults
		oValueListItems = Nothing
		If bRefreshTheList = False Then
			' The stored Refresh setting decides whether the external database is refreshed. It is
			' reset to None right after, so only the next search after a refresh request forces
			' one.
			oValueListItems = oVault.ValueListItemOperations.SearchForValueListItems(Me.GetValueListID, oSearchConditions, CBool(Me.Refresh), MFilesAPI.MFExternalDBRefreshType.MFExternalDBRefreshTypeFull)
		End If

		Refresh = MFilesAPI.MFExternalDBRefreshType.MFExternalDBRefreshTypeNone

		' The blank first entry with value "" lets the user choose no item, which SetValueFromForm
		' turns into NULL.
		oDropDownList.Items.Add(New System.Web.UI.WebControls.ListItem("", ""))

		Dim bFound As Boolean
		bFound = False

		If IsNothing(oValueListItems) = False Then
			Dim oValueListItem As MFilesAPI.ValueListItem
			For Each oValueListItem In oValueListItems
				Dim szMark As String
				szMark = ""
				If IsNothing(Me.Value) = False Then
					Dim oCMFSelectedValueListItem As CMFSelectedValueListItem
					oCMFSelectedValueListItem = CType(Me.Value(0), CMFSelectedValueListItem)

					' A selection pinned to a version shows its stored name plus a resource text
					' with %s replaced by the version; for example, TargetVersion 3 puts "3" in
					' place of %s.
					If oCMFSelectedValueListItem.ValueListItemID = oValueListItem.ID And oCMFSelectedValueListItem.TargetVersion <> -1 Then
						szMark = Helper.LoadResourceString(0, 27047, False)
						szMark = szMark.Replace("%s", CStr(oCMFSelectedValueListItem.TargetVersion))
						szMark = oCMFSelectedValueListItem.DisplayName & "" & szMark
					End If

					If oCMFSelectedValueListItem.ValueListItemID = oValueListItem.ID Then
						bFound = True
					End If
				End If

				Dim szText As String
				szText = oValueListItem.Name
				If szMark <> "" Then
					szText = szMark
				End If
				oDropDownList.Items.Add(New System.Web.UI.WebControls.ListItem(szText, CStr(oValueListItem.ID)))
			Next
		End If

		If bFound = True Then
			oDropDownList.SelectedValue = CStr(Me.Value(0).ValueListItemID)
		Else
			' The current item was not in the search results. A hidden item gets a placeholder
			' entry and a deleted item gets its name plus a deleted marker, both still selected.
			' Any other missing item means it no longer matches the owner or filter, so the value
			' is cleared.
			If IsNothing(Me.Value) = False Then
				Dim oCMFSelectedValueListItem As CMFSelectedValueListItem
				oCMFSelectedValueListItem = CType(Me.Value(0), CMFSelectedValueListItem)
				If oCMFSelectedValueListItem.Hidden = True Then
					oDropDownList.Items.Add(New System.Web.UI.WebControls.ListItem(Helper.LoadResourceString(0, IDS_WEB_VALUE_LIST_ITEM_HIDDEN, False), CStr(oCMFSelectedValueListItem.ValueListItemID)))
					oDropDownList.SelectedValue = CStr(oCMFSelectedValueListItem.ValueListItemID)
				ElseIf oCMFSelectedValueListItem.Deleted = True Then
					Dim iValueListItemID As Integer
					iValueListItemID = oCMFSelectedValueListItem.ValueListItemID
					Dim szMark As String
					szMark = Helper.LoadResourceString(0, IDS_DELETED, False)
					Dim szText As String
					szText = oCMFSelectedValueListItem.DisplayName & " " & szMark
					oDropDownList.Items.Add(New System.Web.UI.WebControls.ListItem(szText, CStr(iValueListItemID)))
					oDropDownList.SelectedValue = CStr(iValueListItemID)
				Else
					Call Me.SetValue(Nothing)
				End If
			End If
		End If

		oCellValue.Controls.Add(oDropDownList)

		If Me.EditAccess = True Then
			Dim oHyperLink As System.Web.UI.WebControls.HyperLink
			oHyperLink = New System.Web.UI.WebControls.HyperLink()
			oHyperLink.ImageUrl = "./res/addfilterstring.png"
			' The filter string is placed inside a quoted JavaScript argument, so it goes through
			' EncodeJavaScriptString first. The -1 is passed as the second argument unchanged.
			oHyperLink.NavigateUrl = "javascript:MFSetFilterString(" & Me.GetPropDefID & "," & -1 & ", '" & EncodeJavaScriptString(m_szValueListFilterString) & "');"
			oHyperLink.ToolTip = Helper.LoadResourceString(0, 26988, False)
			oCellValue.Controls.Add(oHyperLink)
		End If

		Call Me.AddRemovePropertyLinkIfAddedByUser(oCellValue)
		Call Me.AddRefreshListLink(oCellValue)

		If Me.AllowAddNewValues = True Then
			Call Me.AddAddValueLink(oCellValue, Me.GetValueListID)
		End If

		oCellExtra.Text = "&nbsp;"

		With oTableRow.Cells
			.Add(oCellName)
			.Add(oCellValue)
			.Add(oCellExtra)
		End With
	End Sub

	''' <summary>
	''' This acts only when the posted ID differs from the current one. CInt throws on
	''' non-numeric text. The owner is resolved only if the value was NULL before.
	''' </summary>
	Public Overrides Function SetValueFromForm( _
						ByRef szValue As String, _
						ByRef oParam As Object) As Boolean

		Dim bIsNULL As Boolean = Me.IsNULL

		Dim szExistingValueListItemID As String
		szExistingValueListItemID = ""
		If IsNothing(Me.Value) = False Then
			szExistingValueListItemID = CStr(Me.Value(0).ValueListItemID)
		End If

		Dim szValueListItemID As String
		szValueListItemID = szValue

		' Posting the same ID again leaves the stored item untouched, so a version pin or deleted
		' flag on it survives the postback.
		If szExistingValueListItemID <> szValueListItemID Then
			If szValueListItemID = "" Then
				Call Me.SetValue(Nothing)
			Else
				Dim aoValueListItem(0) As CMFSelectedValueListItem
				' The new item has only its ID and value list; its name is empty and its version
				' -1, so RenderControl shows it by the vault item name with no version mark.
				aoValueListItem(0) = New CMFSelectedValueListItem(CInt(szValueListItemID), "", -1, False, Me.GetValueListID, False)
				Call Me.SetValue(aoValueListItem)
			End If

			If bIsNULL = True Then
				Call Me.ResolveOwner()
			End If
		End If
		SetValueFromForm = True
	End Function

	Public Sub SetFilterString(ByVal szString As String)
		' Empty input becomes "*", so the filter field can never hold empty text.
		If szString = "" Then
			szString = "*"
		End If

		m_szValueListFilterString = szString
	End Sub

	Private Shared Function EncodeJavaScriptString(ByVal szText As String) As String
		' Nothing becomes empty text, so the generated JavaScript still has a valid empty string
		' argument.
		If szText Is Nothing Then
			Return ""
		End If
		Dim oBuilder As New System.Text.StringBuilder
		For Each c As Char In szText
			If AscW(c) < 128 AndAlso Char.IsLetterOrDigit(c) Then
				oBuilder.Append(c)
			Else
				oBuilder.Append("\u").Append(AscW(c).ToString("x4"))
			End If
		Next
		Return oBuilder.ToString()
	End Function

End Class
