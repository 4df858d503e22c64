' Provides the shared behaviour of properties whose values are selections from a vault value list,
' while subclasses supply rendering, form parsing and the API value. Each SetValue made with edit
' access compares the new selection with the last one by value list item ID, and passes the object
' ACL of the first newly added item to the owning property collection. Owner filtering links this
' property to an earlier property whose list is this list's owner type. ResolveOwner fills that
' owner from the current selection, and UpdateSelectedOwnerItems snapshots the owner's selection
' for HaveOwnerItemsChanged.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MFilesAPI

Public MustInherit Class CMFPropertyLookupBase
    Inherits CMFProperty

    Private m_iValueListID As Integer
    Private m_edbtRefresh As MFExternalDBRefreshType
    Private m_bAllowAddValues As Boolean
    Private m_bRealObjectType As Boolean

    ' variables added to handle list items hidden by filtering, but 
    '   still part of the assigned item list
    Private m_dicCurrentOwnerItems As New Dictionary(Of Integer, CMFSelectedValueListItem)
    ''' <summary>
    ''' Selection recorded by the last SetValue call. SetValue compares against it to find which
    ''' items were added and which were removed.
    ''' </summary>
    Private m_arrPreviousValue() As CMFSelectedValueListItem

    Protected MustOverride Overrides Function GetValueForMFilesAPIPropertyValue() As MFilesAPI.TypedValue
    Public MustOverride Overrides Function IsNULL() As Boolean
    Public MustOverride Overrides Sub RenderControl(ByRef oTableRow As TableRow, ByVal bEnabled As Boolean, ByRef oVault As Vault)
    Public MustOverride Overrides Function SetValueFromForm(ByRef szValue As String, ByRef oParam As Object) As Boolean

    Public Sub New(ByRef szPropDefName As String, ByRef oProp As PropertyValue, _
                    ByVal bRequired As Boolean, _
                    ByVal iValueListID As Integer, ByVal bAllowAddValues As Boolean, _
                    ByVal eUpdateType As MFUpdateType, ByVal bAddedByUser As Boolean, _
                    ByRef oOwner As CMFProperties, ByVal iOwnerPropDefID As Integer, _
                    ByVal bRealObjectType As Boolean)

        MyBase.New(szPropDefName, oProp.PropertyDef, bRequired, eUpdateType, bAddedByUser, oOwner, iOwnerPropDefID)
        ' The lookup starts with no value and no typed value.
        SetInitialValue(Nothing, Nothing)

        m_iValueListID = iValueListID
        Me.Refresh = MFExternalDBRefreshType.MFExternalDBRefreshTypeNone
        m_bAllowAddValues = bAllowAddValues
        m_bRealObjectType = bRealObjectType

        ' Declaring a bound of -1 creates a zero-length array, so the first SetValue finds no
        ' previous items and treats every selected item as added.
        Dim arrEmptyList(-1) As CMFSelectedValueListItem
        m_arrPreviousValue = arrEmptyList
    End Sub

    ''' <summary>
    ''' Finds the property that filters this list by owner, or returns -1 when there is none.
    ''' </summary>
    Public Overrides Function GetAutomaticFilteringOwner() As Integer
        Dim iOwner As Integer
        Dim iPropID As Integer
        Dim oOwningProperty As CMFProperty
        Dim objProperty As CMFProperty
        Dim arrProperties() As CMFProperty

        Dim oType As ObjType = m_oOwner.GetObjectType(m_iValueListID)

        iPropID = -1
        ' A list without an owner type returns -1.
        If oType.HasOwnerType Then
            iOwner = oType.OwnerType
            oOwningProperty = Nothing

            arrProperties = m_oOwner.GetProperties
            ' Only properties before this one in the owner's list are considered, because the scan
            ' stops at this property, and the last match wins. For example, with [A on list 5, B
            ' on list 5, this] and owner type 5, B's PropDefID is returned.
            For lIdx As Integer = 0 To arrProperties.Length - 1
                objProperty = arrProperties(lIdx)
                If objProperty.GetPropDefID = GetPropDefID() Then
                    Exit For
                ElseIf objProperty.HasValueList And objProperty.GetValueListID = iOwner Then
                    oOwningProperty = objProperty
                End If
            Next

            If Not IsNothing(oOwningProperty) Then
                iPropID = oOwningProperty.GetPropDefID
            End If
        End If
        Return iPropID
    End Function

    Public Overrides Function HasValueList() As Boolean
        Return True
    End Function

    Public Overrides Function GetValueListID() As Integer
        Return m_iValueListID
    End Function

    ''' <summary>
    ''' No lookup-specific check is made, so validation always succeeds.
    ''' </summary>
    Public Overrides Function ValidateValue() As Boolean
        Dim bIsValid As Boolean = True

        Return bIsValid
    End Function

    ''' <summary>
    ''' Copies the owner property's current selection into the snapshot that HaveOwnerItemsChanged
    ''' compares against. Nothing changes when GetOwner gives -1, when the owner property is
    ''' missing, or when its value is Nothing.
    ''' </summary>
    Public Overrides Sub UpdateSelectedOwnerItems()
        Dim iOwningID As Integer = GetOwner()
        Dim arrOwnerItems() As CMFSelectedValueListItem
        Dim objPropOwner As CMFPropertyLookupBase

        If iOwningID <> -1 Then
            objPropOwner = m_oOwner.GetProperty(iOwningID)

            If Not IsNothing(objPropOwner) AndAlso Not IsNothing(objPropOwner.GetValue) Then
                arrOwnerItems = objPropOwner.GetValue
                Me.SetOwnerItems(arrOwnerItems)
            End If
        End If
    End Sub

    Public Sub SetRefreshFlag()
        ' This only sets the flag; the value list search in this class passes
        ' MFExternalDBRefreshTypeNone whatever the flag holds.
        Refresh = MFExternalDBRefreshType.MFExternalDBRefreshTypeFull
    End Sub

    Public Function GetSelectedItems() As List(Of CMFSelectedValueListItem)
        Dim oSelectedItem As CMFSelectedValueListItem
        Dim arrListItems As Array
        Dim lCounter As Integer = 0
        Dim lstSelectedItems As New List(Of CMFSelectedValueListItem)

        ' Value is treated as an array of selected items. Nothing slots, such as those cleared by
        ' RemoveHiddenFields, are skipped, so the list can be shorter than the array.
        arrListItems = CType(Value, Array)
        For lCounter = 0 To UBound(arrListItems)
            If Not IsNothing(arrListItems(lCounter)) Then
                oSelectedItem = arrListItems(lCounter)
                lstSelectedItems.Add(oSelectedItem)
            End If
        Next
        Return lstSelectedItems

    End Function

    Public ReadOnly Property RealObjectType() As Boolean
        Get
            Return m_bRealObjectType
        End Get
    End Property

    Public ReadOnly Property AllowAddNewValues() As Boolean
        Get
            Return m_bAllowAddValues
        End Get
    End Property

    Public Property Refresh() As MFExternalDBRefreshType
        Get
            Return m_edbtRefresh
        End Get
        Set(ByVal value As MFExternalDBRefreshType)
            m_edbtRefresh = value
        End Set
    End Property

    ''' <summary>
    ''' Fills an empty owner property from this property's selection. This happens only when the
    ''' owner is NULL and this property is not: the first selected item is looked up in the vault
    ''' taken from the session, and the item named by its OwnerID is selected in the owner. For
    ''' example, item 12 with OwnerID 4 makes the owner select item 4, which then resolves that
    ''' owner's own owner.
    ''' </summary>
    Protected Sub ResolveOwner()
        Dim oVault As Vault = m_oOwner.GetSession.Item("oVault")
        Dim iOwningID As Integer = GetOwner()
        Dim oValueListItem As ValueListItem = Nothing
        Dim objPropOwner As CMFPropertyLookupBase = Nothing
        Dim oOwnerValueListItem As ValueListItem
        Dim arrSelectedValueItems As List(Of CMFSelectedValueListItem)
        Dim iValueListItemID As Integer

        If iOwningID <> -1 Then
            objPropOwner = m_oOwner.GetProperty(iOwningID)
            If Not IsNothing(objPropOwner) Then
                ' since the owner list is a list by class, we need to check that the value
                'is within that class type, if not, we need to pick a new owner valuelistitem 
                If objPropOwner.IsNULL And Not Me.IsNULL Then
                    arrSelectedValueItems = GetSelectedItems()
                    If arrSelectedValueItems.Count > 0 Then
                        iValueListItemID = arrSelectedValueItems(0).ValueListItemID
                        oValueListItem = GetValueListItem(iValueListItemID, oVault)
                    End If
                End If
            End If
        End If
        ' oValueListItem is set only when every condition above held, so objPropOwner is not
        ' Nothing here.
        If Not IsNothing(oValueListItem) Then
            oOwnerValueListItem = objPropOwner.GetValueListItem(oValueListItem.OwnerID, oVault)
            If Not IsNothing(oOwnerValueListItem) Then
                objPropOwner.SelectValueListItem(oOwnerValueListItem)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears hidden items in place by setting their slots to Nothing, which keeps the array
    ''' length. It writes Value directly instead of calling SetValue, so neither the previous-value
    ''' baseline nor the permissions are updated. Nothing happens without edit access.
    ''' </summary>
    Protected Sub RemoveHiddenFields()
        Dim bCanEdit As Boolean = EditAccess
        Dim lIDX As Integer = 0
        Dim oTmpItem As CMFSelectedValueListItem

        If bCanEdit AndAlso Not IsNothing(Value) Then
            For lIDX = 0 To UBound(Value)
                If Not IsNothing(Value(lIDX)) Then
                    oTmpItem = Value(lIDX)
                    If oTmpItem.Hidden Then
                        Value(lIDX) = Nothing
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Replaces the selection with the single given item, then goes up the owner chain through
    ''' ResolveOwner.
    ''' </summary>
    Private Sub SelectValueListItem(ByRef oValueListItem As ValueListItem)
        Dim arrValueItems(0) As CMFSelectedValueListItem
        Dim oSelectedValue As CMFSelectedValueListItem
        Dim bIsBlank As Boolean = False
        ' Clearing first empties the previous-value baseline. The following SetValue then reports
        ' the item as newly added, so its ACL is applied even if the item was already selected.
        SetValue(Nothing)

        ' a null value is not exportable, so handle that condition
        'specially
        If oValueListItem.Name = "" Then
            bIsBlank = True
        End If
        ' An item with an empty name is flagged as blank in the new selection.
        oSelectedValue = New CMFSelectedValueListItem(oValueListItem.ID, oValueListItem.Name, -1, False, GetValueListID(), bIsBlank)
        arrValueItems(0) = oSelectedValue
        SetValue(arrValueItems)

        ResolveOwner()
    End Sub

    ''' <summary>
    ''' Searches this property's value list for the item whose ID equals the given one, without an
    ''' external database refresh. Returns Nothing when no item matches.
    ''' </summary>
    Private Function GetValueListItem(ByVal iValueListItemID As Integer, ByRef oVault As Vault) As ValueListItem
        Dim oValueListItem As ValueListItem = Nothing
        Dim oSearchConditions As SearchConditions = New SearchConditions
        Dim oSearchCondition As SearchCondition = New SearchCondition
        oSearchCondition.ConditionType = MFConditionType.MFConditionTypeEqual
        oSearchCondition.Expression.DataPropertyValuePropertyDef = MFValueListItemPropertyDef.MFValueListItemPropertyDefID
        oSearchCondition.TypedValue.SetValue(MFDataType.MFDatatypeInteger, iValueListItemID)

        oSearchConditions.Add(-1, oSearchCondition)

        Dim valueListItemSearchResults As ValueListItemSearchResults = Nothing

        valueListItemSearchResults = oVault.ValueListItemOperations.SearchForValueListItems(GetValueListID, oSearchConditions, False, MFExternalDBRefreshType.MFExternalDBRefreshTypeNone)
        If valueListItemSearchResults.Count > 0 Then
            ' The API's result collection is indexed from 1, so this takes the first match.
            oValueListItem = valueListItemSearchResults(1)
        End If
        Return oValueListItem

    End Function


    ''' <summary>
    ''' Reports a change when any non-null item is missing from the snapshot, or when the snapshot
    ''' holds more IDs than the array has non-null items. The loop stops at the first missing item.
    ''' For example, snapshot {3, 7} with array [3, Nothing] counts one item, fewer than two, so the
    ''' result is True.
    ''' </summary>
    Protected Function HaveOwnerItemsChanged(ByRef arrOwnerItems() As CMFSelectedValueListItem) As Boolean
        Dim lCounter As Integer = 0
        Dim bHasChanged As Boolean = False
        Dim oItem As CMFSelectedValueListItem
        Dim lValueCount As Integer = 0

        Do While lCounter <= UBound(arrOwnerItems) And Not bHasChanged
            oItem = arrOwnerItems(lCounter)
            If Not IsNothing(oItem) Then
                If Not m_dicCurrentOwnerItems.ContainsKey(oItem.ValueListItemID) Then
                    bHasChanged = True
                End If
                lValueCount += 1
            End If
            lCounter += 1
        Loop
        If m_dicCurrentOwnerItems.Count > lValueCount Then
            bHasChanged = True
        End If
        Return bHasChanged
    End Function


    ''' <summary>
    ''' Rebuilds the snapshot from scratch and skips Nothing entries. When an ID repeats, only the
    ''' first item with it is kept.
    ''' </summary>
    Protected Sub SetOwnerItems(ByRef arrOwnerItems() As CMFSelectedValueListItem)
        Dim oItem As CMFSelectedValueListItem

        m_dicCurrentOwnerItems.Clear()
        For lCounter As Integer = 0 To UBound(arrOwnerItems)
            If Not IsNothing(arrOwnerItems(lCounter)) Then
                oItem = arrOwnerItems(lCounter)
                If Not m_dicCurrentOwnerItems.ContainsKey(oItem.ValueListItemID) Then
                    m_dicCurrentOwnerItems.Add(oItem.ValueListItemID, oItem)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses only the first entry the enumerator yields from the added items and passes that vault
    ''' item's object ACL to the owner's SetPermission. Removed items and any further additions are
    ''' ignored. No permission is set when nothing was added or when the item or its ACL is not
    ''' found.
    ''' </summary>
    Protected Overridable Sub SelectedItemsChanged(ByVal dicNewValues As Dictionary(Of Integer, CMFSelectedValueListItem), _
                                            ByVal dicRemovedValues As Dictionary(Of Integer, CMFSelectedValueListItem))

        '1 get the new summation of values
        '2 check the permissions of the first value, if it exists
        'ignore changes to removed values AND the rest of the values 
        Dim dicEnum As Dictionary(Of Integer, CMFSelectedValueListItem).Enumerator
        Dim oVLI As ValueListItem = Nothing
        Dim oACL As AccessControlList
        Dim oSelectedValueListItem As CMFSelectedValueListItem

        dicEnum = dicNewValues.GetEnumerator
        If dicEnum.MoveNext Then
            oSelectedValueListItem = dicEnum.Current.Value
            oVLI = Me.m_oOwner.GetValueListItem(oSelectedValueListItem.ValueListItemID, oSelectedValueListItem.ValueListID)
        End If
        dicEnum.Dispose()
        oACL = Nothing
        If Not IsNothing(oVLI) Then
            oACL = oVLI.ACLForObjects
        End If

        If Not IsNothing(oACL) Then
            Me.m_oOwner.SetPermission(oACL)
        End If

    End Sub

    ''' <summary>
    ''' Without edit access the call is ignored entirely, including the base value.
    ''' </summary>
    Public Overrides Sub SetValue(ByVal oValue As Object)
        If Me.EditAccess Then
            Dim dicPrevVals As Dictionary(Of Integer, CMFSelectedValueListItem)
            Dim dicVals As Dictionary(Of Integer, CMFSelectedValueListItem)
            Dim dicDeletedVals As Dictionary(Of Integer, CMFSelectedValueListItem)
            Dim dicNewVals As Dictionary(Of Integer, CMFSelectedValueListItem)
            Dim valListItem As CMFSelectedValueListItem

            MyBase.SetValue(oValue)

            dicPrevVals = New Dictionary(Of Integer, CMFSelectedValueListItem)
            If Not IsNothing(m_arrPreviousValue) Then
                For Each valListItem In m_arrPreviousValue
                    If Not IsNothing(valListItem) Then
                        dicPrevVals.Add(valListItem.ValueListItemID, valListItem)
                    End If
                Next
            End If

            ' Items are keyed by ValueListItemID and Nothing entries are skipped. A repeated ID
            ' within one selection makes Dictionary.Add throw.
            dicVals = New Dictionary(Of Integer, CMFSelectedValueListItem)
            If Not IsNothing(oValue) Then
                For Each valListItem In CType(oValue, IEnumerable)
                    If Not IsNothing(valListItem) Then
                        dicVals.Add(valListItem.ValueListItemID, valListItem)
                    End If
                Next
            End If

            ' now compare the two collections and find all the items added or deleted
            dicDeletedVals = New Dictionary(Of Integer, CMFSelectedValueListItem)
            ' For example, previous {1, 2} and new {2, 3} give removed {1} and added {3}.
            For Each valItem As KeyValuePair(Of Integer, CMFSelectedValueListItem) In dicPrevVals
                If Not dicVals.ContainsKey(valItem.Key) Then
                    dicDeletedVals.Add(valItem.Key, valItem.Value)
                End If
            Next

            dicNewVals = New Dictionary(Of Integer, CMFSelectedValueListItem)
            For Each valItem As KeyValuePair(Of Integer, CMFSelectedValueListItem) In dicVals
                If Not dicPrevVals.ContainsKey(valItem.Key) Then
                    dicNewVals.Add(valItem.Key, valItem.Value)
                End If
            Next
            ' The new value is the baseline of the next call.
            m_arrPreviousValue = dicVals.Values.ToArray()
            ' Permissions are updated only after the baseline has been replaced.
            Me.SelectedItemsChanged(dicNewVals, dicDeletedVals)
        End If
    End Sub

End Class
