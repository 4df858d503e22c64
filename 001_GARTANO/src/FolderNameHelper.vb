''' <summary>
''' Builds M-Files search input for a multi-level view: the folder-name listing for one level and
''' the search conditions for the objects at the final level. Both public functions gather the
''' view's own conditions, climb its parent views through the vault for theirs, and turn values
''' chosen at earlier levels into equality conditions. Those values are read by level number from
''' dicTypedValues. Levels are numbered from 1, and each level's FilterLevel decides which earlier
''' selections apply. The three private collectors walk downward from the level before the target,
''' each picking levels by a different FilterLevel test, and
''' ExtractDynamicSearchConditionsForFolders deserializes one selection or skips it for
''' latest-or-specific status expressions.
''' </summary>
Friend Module FolderNameHelper

    ''' <summary>
    ''' Lookup item ID that blocks a level's selection from becoming a condition when it is the
    ''' selection one level above an object-version-ID level; see
    ''' ExtractDynamicSearchConditionsForFolders.
    ''' </summary>
    Private VALUELISTITEM_LATESTORSPECIFIC_LATEST As Integer = 1

    ''' <summary>
    ''' Returns the folder names for level iLevel. Filter conditions from GetConditions go onto that
    ''' level's own expression. The condition collection passed to the listing call carries view,
    ''' parent-view and earlier-result conditions, plus object-type and latest-version conditions
    ''' when the level has a FilterLevel.
    ''' </summary>
    Public Function GetFolderNameListing( _
        ByVal view As MFilesAPI.View, _
        ByVal iLevel As Integer, _
        ByVal vault As MFilesAPI.Vault, _
        ByVal dicTypedValues As CDSSerializedTypedValue _
    ) As MFilesAPI.FolderNameListing

        Dim oListingLevelConditionsForFilter As MFilesAPI.SearchConditions
        Dim oLevelResultConditions As MFilesAPI.SearchConditions
        Dim iNextLevelWithLimit As Integer
        Dim eSearchFlags As MFilesAPI.MFSearchFlags
        Dim oExpressionLevels As MFilesAPI.ExpressionExs
        Dim oTargetExpressionEx As MFilesAPI.ExpressionEx
        Dim oSearchConditions As MFilesAPI.SearchConditions
        Dim oCondition As MFilesAPI.SearchCondition
        Dim oCurrentView As MFilesAPI.View
        Dim oNewView As MFilesAPI.View

        Dim oExpressionEx As MFilesAPI.ExpressionEx
        Dim oDynValueCondition As MFilesAPI.SearchCondition
        Dim oConditionForListing As MFilesAPI.SearchCondition
        Dim iValueListID As Integer

        oExpressionLevels = view.Levels
        oTargetExpressionEx = Nothing
        oSearchConditions = New MFilesAPI.SearchConditions
        iNextLevelWithLimit = 0
        eSearchFlags = view.SearchFlags
        ' With no levels the target expression stays Nothing and only the view's conditions are
        ' used. GetConditions then returns an empty set, because level 0 is out of range, so the
        ' per-level loop below adds nothing.
        If (oExpressionLevels.Count > 0) Then
            oTargetExpressionEx = oExpressionLevels(iLevel)
            ' A nonzero FilterLevel suppresses the parent-view walk below and chooses which level
            ' supplies the value list for the object-type condition.
            iNextLevelWithLimit = oTargetExpressionEx.FilterLevel
            ' Only an unfiltered level starts from the view's own conditions; a filtered one
            ' starts from the empty collection created above.
            If (oTargetExpressionEx.FilterLevel = 0) Then
                oSearchConditions = view.SearchConditions
            End If
        Else
            oSearchConditions = view.SearchConditions
        End If

        oListingLevelConditionsForFilter = GetConditions(dicTypedValues, oExpressionLevels, iLevel)

        '// Add the per-level conditions for the level we are to list
        For Each oCondition In oListingLevelConditionsForFilter
            ' Index -1 appends. These conditions go on the level expression itself rather than the
            ' search conditions, so they shape which folder names the expression yields.
            oTargetExpressionEx.Conditions.Add(-1, oCondition)
        Next

        '// Check the parent view for conditions at the root level
        oCurrentView = view
        ' Parent conditions are collected only for unfiltered levels, fetching each parent from
        ' the vault until a view without a parent is reached.
        While (oCurrentView.HasParent And iNextLevelWithLimit = 0)

            oNewView = vault.ViewOperations.GetView(oCurrentView.Parent)

            For Each oCondition In oNewView.SearchConditions
                oSearchConditions.Add(-1, oCondition)
            Next

            oCurrentView = oNewView

        End While

        '// Add the constraints from the result set in previous levels
        oLevelResultConditions = GetFolderLevelResultConditions(dicTypedValues, oExpressionLevels, iLevel)

        For Each oCondition In oLevelResultConditions
            oSearchConditions.Add(-1, oCondition)
        Next

        If Not iNextLevelWithLimit = 0 Then

            ' The level after the filter level supplies the value list. For FilterLevel 2,
            ' levels(3) is read, and its DataTypedValueValueList becomes the object type matched
            ' below.
            oExpressionEx = oExpressionLevels(iNextLevelWithLimit + 1)

            oDynValueCondition = New MFilesAPI.SearchCondition

            iValueListID = oExpressionEx.Expression.DataTypedValueValueList

            With oDynValueCondition
                .Expression.DataStatusValueType = MFilesAPI.MFStatusType.MFStatusTypeObjectTypeID
                .Expression.DataStatusValueDataFunction = MFilesAPI.MFDataFunction.MFDataFunctionNoFunction
                .ConditionType = MFilesAPI.MFConditionType.MFConditionTypeEqual
                .TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeLookup, iValueListID)
            End With

            oSearchConditions.Add(-1, oDynValueCondition)

            ' A filtered listing is also restricted to latest checked-in versions.
            oConditionForListing = New MFilesAPI.SearchCondition

            With oConditionForListing
                .Expression.DataStatusValueType = MFilesAPI.MFStatusType.MFStatusTypeIsLatestCheckedInVersion
                .Expression.DataStatusValueDataFunction = MFilesAPI.MFDataFunction.MFDataFunctionNoFunction
                .ConditionType = MFilesAPI.MFConditionType.MFConditionTypeEqual
                .TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeBoolean, True)
            End With

            oSearchConditions.Add(-1, oConditionForListing)

        End If

        Return vault.ViewOperations.GetFolderNameListing(oTargetExpressionEx, oSearchConditions, eSearchFlags, False)

    End Function

    ''' <summary>
    ''' Builds the conditions for objects at level iLevel. These are the view's own conditions,
    ''' every ancestor view's conditions whatever the FilterLevel, and equality conditions for
    ''' values chosen at earlier levels with FilterLevel 0.
    ''' </summary>
    Public Function GetFinalLevelSearchConditions( _
        ByVal view As MFilesAPI.View, _
        ByVal iLevel As Integer, _
        ByVal dicTypedValues As CDSSerializedTypedValue, _
        ByVal vault As MFilesAPI.Vault _
    ) As MFilesAPI.SearchConditions

        Dim oSearchConditions As MFilesAPI.SearchConditions
        Dim oCondition As MFilesAPI.SearchCondition
        Dim oNewView As MFilesAPI.View
        Dim oCurrentView As MFilesAPI.View
        Dim oFinalLevelResultConditions As MFilesAPI.SearchConditions
        Dim oTargetExpressionEx As MFilesAPI.ExpressionEx

        oCurrentView = view
        oTargetExpressionEx = view.Levels(iLevel)
        oSearchConditions = New MFilesAPI.SearchConditions

        '// Build dynamic search condition from current view (not parent) - NOTE the consumer will need to check all conditions
        For Each oCondition In view.SearchConditions
            oSearchConditions.Add(-1, oCondition)
        Next

        '// Compile dynamic search conditions from the parents
        While oCurrentView.HasParent

            oNewView = vault.ViewOperations.GetView(oCurrentView.Parent)
            For Each oCondition In oNewView.SearchConditions
                oSearchConditions.Add(-1, oCondition)
            Next

            oCurrentView = oNewView
        End While

        oFinalLevelResultConditions = GetFinalFolderLevelResultConditions(dicTypedValues, view.Levels, iLevel)

        For Each oCondition In oFinalLevelResultConditions
            oSearchConditions.Add(-1, oCondition)
        Next

        Return oSearchConditions

    End Function

    ''' <summary>
    ''' Collects filter conditions for level iTargetViewLevel from earlier levels whose FilterLevel
    ''' plus one equals it. Example: for target 3, a level 2 with FilterLevel 2 gives 2 + 1 = 3.
    ''' Level 2's selection, with level 1's as its parent value, is then passed to
    ''' ExtractDynamicSearchConditionsForFolders.
    ''' </summary>
    Private Function GetConditions( _
        ByRef dicTypedValues As CDSSerializedTypedValue, _
        ByRef oExpressionExs As MFilesAPI.ExpressionExs, _
        ByVal iTargetViewLevel As Integer _
    ) As MFilesAPI.SearchConditions

        Dim oExpressionEx As MFilesAPI.ExpressionEx
        Dim oTargetExpressionEx As MFilesAPI.ExpressionEx
        Dim oSearchConditions As MFilesAPI.SearchConditions

        oTargetExpressionEx = Nothing
        ' A target below 1 or above the level count is reset to 1. The loop then starts at 0,
        ' never runs, and an empty collection is returned.
        If (iTargetViewLevel <= oExpressionExs.Count And iTargetViewLevel > 0) Then
            oTargetExpressionEx = oExpressionExs(iTargetViewLevel)
        Else
            iTargetViewLevel = 1
        End If

        Dim iLevel As Integer = iTargetViewLevel - 1

        oSearchConditions = New MFilesAPI.SearchConditions

        While iLevel > 0

            oExpressionEx = oExpressionExs(iLevel)

            If (oExpressionEx.FilterLevel + 1 = iTargetViewLevel) Then

                Dim szSerializedTypedValue As String = dicTypedValues.GetSerializedTypedValue(iLevel)
                Dim szSerializedTypedValueParent As String = Nothing
                ' Level 1 has no earlier level, so its parent value stays Nothing and the
                ' object-version-ID check cannot apply.
                If iLevel > 1 Then
                    szSerializedTypedValueParent = dicTypedValues.GetSerializedTypedValue(iLevel - 1)
                End If

                ExtractDynamicSearchConditionsForFolders(szSerializedTypedValue, szSerializedTypedValueParent, oExpressionEx, oSearchConditions)

            End If

            iLevel -= 1

        End While

        Return oSearchConditions

    End Function

    ''' <summary>
    ''' Adds an equality condition for one level's selected value. Nothing is added if the level
    ''' expression is a latest-or-specific status, or an object-version-ID status whose parent
    ''' selection is the lookup item VALUELISTITEM_LATESTORSPECIFIC_LATEST.
    ''' </summary>
    Private Sub ExtractDynamicSearchConditionsForFolders( _
    ByVal szSerializedTypedValue As String, _
    ByRef szSerializedTypedValueParent As String, _
    ByRef oExpressionEx As MFilesAPI.ExpressionEx, _
    ByRef oSearchConditions As MFilesAPI.SearchConditions _
    )

        Dim aBytes As Byte()
        Dim oTypedValue As MFilesAPI.TypedValue
        Dim oSearchCondition As MFilesAPI.SearchCondition
        Dim oConditionExpression As MFilesAPI.Expression
        Dim bSearchForItemsInSpecificOrLatest As Boolean = False

        '// Take the expression associated with this level
        oConditionExpression = oExpressionEx.Expression

        If (oConditionExpression.Type = MFilesAPI.MFExpressionType.MFExpressionTypeStatusValue) Then
            If (oConditionExpression.DataStatusValueType = MFilesAPI.MFStatusType.MFStatusTypeLatestOrSpecific) Then
                bSearchForItemsInSpecificOrLatest = True
            ElseIf (oConditionExpression.DataStatusValueType = MFilesAPI.MFStatusType.MFStatusTypeObjectVersionID And Not IsNothing(szSerializedTypedValueParent)) Then
                Dim aBytesParent As Byte()
                aBytesParent = Helper.UnserializeByteArray(szSerializedTypedValueParent)
                Dim oTypedValueParent As New MFilesAPI.TypedValue
                oTypedValueParent.Unserialize(aBytesParent, False)
                If (oTypedValueParent.DataType = MFilesAPI.MFDataType.MFDatatypeLookup) Then
                    If (CType(oTypedValueParent.Value, Integer) = VALUELISTITEM_LATESTORSPECIFIC_LATEST) Then
                        ' The value is reference a value list that contains latest or specific so always search for all folders as they change.
                        bSearchForItemsInSpecificOrLatest = True
                    End If
                End If
            End If
        End If

        If (Not bSearchForItemsInSpecificOrLatest) Then
            '// Add a basic search condition based on the typed value
            aBytes = Helper.UnserializeByteArray(szSerializedTypedValue)
            oTypedValue = New MFilesAPI.TypedValue
            oTypedValue.Unserialize(aBytes, False)
            oSearchCondition = New MFilesAPI.SearchCondition

            '// Set the condition
            With oSearchCondition
                .Expression = oConditionExpression
                .ConditionType = MFilesAPI.MFConditionType.MFConditionTypeEqual
                .TypedValue = oTypedValue
            End With
            oSearchConditions.Add(-1, oSearchCondition)
        End If
    End Sub
    ''' <summary>
    ''' Turns earlier selections into equality conditions for levels sharing the target level's
    ''' FilterLevel, walking from the level before the target down to 1. Example: a target 4 with
    ''' FilterLevel 0 picks every earlier level whose FilterLevel is also 0.
    ''' </summary>
    Private Function GetFolderLevelResultConditions( _
        ByVal dicTypedValues As CDSSerializedTypedValue, _
        ByRef oExpressionExs As MFilesAPI.ExpressionExs, _
        ByVal iTargetViewLevel As Integer _
    ) As MFilesAPI.SearchConditions

        Dim oExpressionEx As MFilesAPI.ExpressionEx
        Dim oTargetExpressionEx As MFilesAPI.ExpressionEx
        Dim oSearchConditions As MFilesAPI.SearchConditions

        oTargetExpressionEx = Nothing
        ' An out-of-range target leaves oTargetExpressionEx as Nothing. It also sets the loop
        ' start to 0, so the FilterLevel comparison below is never reached.
        If (iTargetViewLevel <= oExpressionExs.Count And iTargetViewLevel > 0) Then
            oTargetExpressionEx = oExpressionExs(iTargetViewLevel)
        Else
            iTargetViewLevel = 1
        End If

        Dim iLevel As Integer = iTargetViewLevel - 1

        oSearchConditions = New MFilesAPI.SearchConditions

        While iLevel > 0

            oExpressionEx = oExpressionExs(iLevel)

            If oExpressionEx.FilterLevel = oTargetExpressionEx.FilterLevel Then

                Dim aBytes As Byte()
                Dim oSearchCondition As MFilesAPI.SearchCondition

                Dim szSerializedTypedValue As String = dicTypedValues.GetSerializedTypedValue(iLevel)
                aBytes = Helper.UnserializeByteArray(szSerializedTypedValue)
                oSearchCondition = New MFilesAPI.SearchCondition

                With oSearchCondition
                    .Expression = oExpressionEx.Expression
                    .ConditionType = MFilesAPI.MFConditionType.MFConditionTypeEqual
                    ' The selection is deserialized straight into the new condition's TypedValue
                    ' instead of a separate object.
                    .TypedValue.Unserialize(aBytes, False)
                End With
                oSearchConditions.Add(-1, oSearchCondition)

            End If

            iLevel -= 1

        End While

        Return oSearchConditions

    End Function
    ''' <summary>
    ''' Same walk as GetFolderLevelResultConditions, but it keeps only earlier levels with
    ''' FilterLevel 0, whatever the target's own FilterLevel; GetFinalLevelSearchConditions uses it.
    ''' </summary>
    Private Function GetFinalFolderLevelResultConditions( _
        ByVal dicTypedValues As CDSSerializedTypedValue, _
        ByRef oExpressionExs As MFilesAPI.ExpressionExs, _
        ByVal iTargetViewLevel As Integer _
    ) As MFilesAPI.SearchConditions

        Dim oExpressionEx As MFilesAPI.ExpressionEx
        Dim oTargetExpressionEx As MFilesAPI.ExpressionEx
        Dim oSearchConditions As MFilesAPI.SearchConditions

        oTargetExpressionEx = Nothing
        If (iTargetViewLevel <= oExpressionExs.Count And iTargetViewLevel > 0) Then
            oTargetExpressionEx = oExpressionExs(iTargetViewLevel)
        Else
            iTargetViewLevel = 1
        End If

        Dim iLevel As Integer = iTargetViewLevel - 1

        oSearchConditions = New MFilesAPI.SearchConditions

        While iLevel > 0

            oExpressionEx = oExpressionExs(iLevel)

            ' Levels with a nonzero FilterLevel are left out here; in listings their selections
            ' arrive only through GetConditions.
            If (oExpressionEx.FilterLevel = 0) Then

                Dim aBytes As Byte()
                Dim oSearchCondition As MFilesAPI.SearchCondition
                Dim szSerializedTypedValue As String

                szSerializedTypedValue = dicTypedValues.GetSerializedTypedValue(iLevel)
                aBytes = Helper.UnserializeByteArray(szSerializedTypedValue)

                oSearchCondition = New MFilesAPI.SearchCondition

                With oSearchCondition
                    .Expression = oExpressionEx.Expression
                    .ConditionType = MFilesAPI.MFConditionType.MFConditionTypeEqual
                    .TypedValue.Unserialize(aBytes, False)
                End With
                oSearchConditions.Add(-1, oSearchCondition)

            End If

            iLevel -= 1

        End While

        Return oSearchConditions

    End Function

End Module
