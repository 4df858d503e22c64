Public Class CMFProperties
    Public Sub New(ByRef oSession As Object)
        MyBase.New()

        ' Initialize local variables.
        m_oObjVer.SetIDs(-1, -1, -1)
        ' An empty array rather than Nothing lets UBound return -1, so every loop over the
        ' properties is skipped instead of failing.
        m_arrProperties = New CMFProperty() {}
        m_oSession = oSession

    End Sub

    Public Sub InitNewDoc(ByVal iObjectType As Integer, ByRef oVault As MFilesAPI.Vault)

        CreatePropertyDefCache(oVault)

        ' At this point we create a new document.
        m_bNewDocument = True

        ' Fill in the object type part of the ObjVer structure.
        m_oObjVer.SetIDs(iObjectType, -1, -1)

        ' Documents are single file objects by default.
        Dim bSingleFile As Boolean = False
        ' Only the built-in Document type starts as a single-file object. Every other type starts
        ' with False.
        If iObjectType = MFilesAPI.MFBuiltInObjectType.MFBuiltInObjectTypeDocument Then
            bSingleFile = True
        End If

        ' Initialize the permissions.
        m_bPermissionDefined = False

        ' Initialize the propertyvalues to add.
        Dim oPVs As MFilesAPI.PropertyValues
        oPVs = New MFilesAPI.PropertyValues
        Dim oPV As MFilesAPI.PropertyValue

        ' Set Name
        oPV = New MFilesAPI.PropertyValue
        oPV.PropertyDef = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefNameOrTitle
        oPV.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeText, "")
        oPVs.Add(0, oPV)

        ' Set Created
        oPV = New MFilesAPI.PropertyValue
        oPV.PropertyDef = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefCreated
        ' Created and Last modified share this one timestamp.
        Dim vtDate As DateTime = Now()
        oPV.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeTimestamp, vtDate)
        oPVs.Add(0, oPV)

        ' Set Modified
        oPV = New MFilesAPI.PropertyValue
        oPV.PropertyDef = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefLastModified
        oPV.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeTimestamp, vtDate)
        oPVs.Add(0, oPV)

        ' Set CreatedBy
        oPV = New MFilesAPI.PropertyValue
        oPV.PropertyDef = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefCreatedBy
        oPV.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeLookup, -1)
        oPVs.Add(0, oPV)

        ' Set Class
        oPV = New MFilesAPI.PropertyValue
        oPV.PropertyDef = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefClass
        oPV.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeLookup, -1)
        oPVs.Add(0, oPV)

        ' Set SingleFileObject
        oPV = New MFilesAPI.PropertyValue
        oPV.PropertyDef = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefSingleFileObject
        oPV.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeBoolean, bSingleFile)
        oPVs.Add(0, oPV)

        ' Initialize the object type and add the owner property if the type has an owner.
        m_objtype = oVault.ObjectTypeOperations.GetObjectType(iObjectType)
        ' Only object types with an owner type get an owner property. It starts as a null lookup.
        If m_objtype.HasOwnerType Then
            m_oOwnerObject = oVault.ObjectTypeOperations.GetObjectType(m_objtype.OwnerType)
            oPV = New MFilesAPI.PropertyValue
            oPV.PropertyDef = m_oOwnerObject.OwnerPropertyDef
            oPV.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeLookup, Nothing)
            oPVs.Add(0, oPV)
        End If

        ' Convert the property values.
        m_arrProperties = ConvertProperties(m_oSelectedClass, oPVs, oVault)

        ' Initialize workflow
        SetWorkflowID(-1)
        ' This must follow SetWorkflowID. Together they leave a new object with no workflow, no
        ' state, an empty comment and no defined permission.
        SetPermission(False, False, -1, Nothing)

        'Initialize the document to checked out.
        m_bCheckedOut = True

    End Sub

    Public Sub InitExistingDoc(ByRef oObjVer As MFilesAPI.ObjVer, ByRef oVault As MFilesAPI.Vault)

        CreatePropertyDefCache(oVault)

        ' At this point we have an existing document.
        m_bNewDocument = False

        ' Store the container values.
        m_oObjVer = oObjVer

        ' Initialize the object type and its owner type if any.
        m_objtype = oVault.ObjectTypeOperations.GetObjectType(oObjVer.Type)
        If m_objtype.HasOwnerType Then
            m_oOwnerObject = oVault.ObjectTypeOperations.GetObjectType(m_objtype.OwnerType)
        End If

        ' Get the properties of the object.
        Dim oPVs As MFilesAPI.PropertyValues
        Dim oPropsForDisplay As MFilesAPI.PropertyValuesForDisplay
        oPropsForDisplay = oVault.ObjectPropertyOperations.GetPropertiesForDisplay(m_oObjVer, False)
        Dim iIndex As Integer = 1
        Dim oClassValue As MFilesAPI.TypedValue = Nothing
        'Create the PropertyValues collection
        'thus making the search for the required property values easier and independent of get order.
        oPVs = New MFilesAPI.PropertyValues
        For iIndex = 1 To oPropsForDisplay.Count

            ' Get the class into a temporary variable.
            If (oPropsForDisplay.Item(iIndex).PropertyDef = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefClass) Then
                oClassValue = oPropsForDisplay.Item(iIndex).PropertyValue.TypedValue
            End If
            oPVs.Add(-1, oPropsForDisplay.Item(iIndex).PropertyValue)
        Next
        Dim oPV As MFilesAPI.PropertyValue
        oPV = oVault.ObjectPropertyOperations.GetProperty(oObjVer, MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefSingleFileObject)
        ' SingleFileObject is fetched on its own and appended, so the converted list and the
        ' initial-value cache always hold it. IsSingleFile depends on it being present.
        oPVs.Add(-1, oPV)

        m_oSelectedClass = New CMFClass(oClassValue, oVault)

        'Find out if the class is hidden or deleted.
        If (m_oSelectedClass.Hidden = True) Or (m_oSelectedClass.Deleted = True) Then
            m_oHiddenOrDeletedClass = m_oSelectedClass
        End If

        'Cache the property values.
        For Each oPV In oPVs
            ' Dictionary.Add throws on a duplicate key, so each PropertyDef may appear only once
            ' in oPVs. This includes the SingleFileObject value appended above.
            m_mapInitialProperties.Add(oPV.PropertyDef, oPV)
        Next oPV

        Dim oObjInfo As MFilesAPI.ObjectVersion
        oObjInfo = oVault.ObjectOperations.GetObjectInfo(m_oObjVer, False, False)

        'Determine if the document is checked out to this user.
        m_bCheckedOut = oObjInfo.ObjectCheckedOutToThisUser

        ' Convert the property values.
        m_arrProperties = ConvertProperties(m_oSelectedClass, oPVs, oVault)
        UpdateSelectedOwnerItems()

        ' Get the extension of selected files. This is 
        ' used at least if a single file is added
        ' to a multiple file document.
        If (oObjInfo.FilesCount = 1) Then
            ' The extension is stored only when there is exactly one file. Otherwise it keeps its
            ' earlier value.
            m_szSfdExtension = oObjInfo.Files.Item(1).Extension
        End If

        ' An object is the current version if it has not been checked out and has the latest version number
        ' or if this version is the checked out one.
        If Not oObjInfo.ObjectCheckedOut And (oObjInfo.LatestCheckedInVersion = oObjInfo.ObjVer.Version) Or oObjInfo.ThisVersionCheckedOut Then
            m_bOldVersion = False
        Else
            m_bOldVersion = True
        End If

        ' Get the applicable permissions.
        Dim oObjPermissions As MFilesAPI.ObjectVersionPermissions
        oObjPermissions = oVault.ObjectOperations.GetObjectPermissions(m_oObjVer)
        m_aclPermissions = oObjPermissions.AccessControlList
        If oObjPermissions.CustomACL = True Then
            ' Custom permission is used.
            m_bPermissionDefined = True
            m_bPermissionCustomValue = True
        Else

            ' One of the named permissions is used.
            m_bPermissionDefined = True
            m_bPermissionCustomValue = False
            m_iPermissionNamedACL = oObjPermissions.NamedACL.ID
        End If

        ' Determine which workflow and state was selected if any (this is done after the properties
        ' have been created since it modifies some of the properties used).
        Dim oWS As MFilesAPI.ObjectVersionWorkflowState
        Dim aWorkflow As System.Array
        Dim aState As System.Array
        Dim iWF As Integer
        Dim iState As Integer

        oWS = oVault.ObjectPropertyOperations.GetWorkflowState(m_oObjVer, False)

        iWF = -1
        iState = -1

        If Not oWS.Workflow.TypedValue.IsNULL Then
            aWorkflow = oWS.Workflow.TypedValue.Value
            ' The lookup value is read as a two-dimensional array, and its (0,0) cell is taken as
            ' the workflow ID. A null value leaves -1.
            iWF = CInt(aWorkflow.GetValue(0, 0))
        End If
        ' The ID goes straight into the field rather than through SetWorkflowID, because that call
        ' would reset the state and comment just read from the vault and then pick the first state
        ' of the workflow.
        m_iWorkflowID = iWF
        If Not oWS.State.TypedValue.IsNULL Then
            aState = oWS.State.TypedValue.Value
            iState = CInt(aState.GetValue(0, 0))
        End If
        m_iWorkflowStateID = iState

        ' Initialize workflow comment.
        m_szWorkflowComment = ""

    End Sub

    Private Sub MFGetRequiredAndOptionalPropsOfClass( _
              ByRef oClass As CMFClass, _
              ByRef oVault As MFilesAPI.Vault, _
              ByRef arrRequired() As Integer, _
              ByRef arrOptional() As Integer _
                                                    )

        Dim oAssociatedPropertyDefs As MFilesAPI.AssociatedPropertyDefs
        Dim oAssociatedPropertyDef As MFilesAPI.AssociatedPropertyDef

        Dim arrRequiredPropDefIDs() As Integer
        Dim arrOptionalPropDefIDs() As Integer

        ' ReDim to -1 gives an empty array whose UBound is -1. The first ReDim Preserve to UBound
        ' + 1 then creates index 0, and loops over an empty array run zero times.
        ReDim arrRequiredPropDefIDs(-1)
        ReDim arrOptionalPropDefIDs(-1)

        Dim iOwnerPropDef As Integer

        Dim bOwnerPropDefIncluded As Boolean

        iOwnerPropDef = -1
        bOwnerPropDefIncluded = False

        ' Check if owner exists.
        If Not IsNothing(m_oOwnerObject) Then
            iOwnerPropDef = m_oOwnerObject.OwnerPropertyDef
        End If

        ' If no class has been specified, then the default required properties are used.
        If Not oClass.Valid Then
            ' We cannot access the class related information so use the defaults.
            ReDim arrRequiredPropDefIDs(2)

            ' Do not ReDim the optional array. It has already been initialized to null length.
            arrRequiredPropDefIDs(0) = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefClass
            arrRequiredPropDefIDs(1) = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefSingleFileObject
            arrRequiredPropDefIDs(2) = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefNameOrTitle
            If iOwnerPropDef <> -1 Then
                ReDim Preserve arrRequiredPropDefIDs(UBound(arrRequiredPropDefIDs) + 1)
                arrRequiredPropDefIDs(UBound(arrRequiredPropDefIDs)) = iOwnerPropDef
                bOwnerPropDefIncluded = True
            End If
        Else
            ' The class was specified in the sub.
            oAssociatedPropertyDefs = oClass.AssociatedPropertyDefs

            ' Check the required flag of each AssociatedPropertyDef.
            For Each oAssociatedPropertyDef In oAssociatedPropertyDefs
                If oAssociatedPropertyDef.Required Then
                    ReDim Preserve arrRequiredPropDefIDs(UBound(arrRequiredPropDefIDs) + 1)
                    arrRequiredPropDefIDs(UBound(arrRequiredPropDefIDs)) = oAssociatedPropertyDef.PropertyDef
                    ' Remembers whether the class itself already requires the owner property, so
                    ' it is not appended a second time below.
                    If (oAssociatedPropertyDef.PropertyDef = iOwnerPropDef) Then
                        bOwnerPropDefIncluded = True
                    End If
                Else
                    ReDim Preserve arrOptionalPropDefIDs(UBound(arrOptionalPropDefIDs) + 1)
                    arrOptionalPropDefIDs(UBound(arrOptionalPropDefIDs)) = oAssociatedPropertyDef.PropertyDef
                End If
            Next oAssociatedPropertyDef

            ' The class property is always required.
            ReDim Preserve arrRequiredPropDefIDs(UBound(arrRequiredPropDefIDs) + 1)
            arrRequiredPropDefIDs(UBound(arrRequiredPropDefIDs)) = MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefClass

            ' The owner property is required if it is not already set as a required property of the class.
            If ((Not iOwnerPropDef = -1) And (Not bOwnerPropDefIncluded)) Then
                ReDim Preserve arrRequiredPropDefIDs(UBound(arrRequiredPropDefIDs) + 1)
                arrRequiredPropDefIDs(UBound(arrRequiredPropDefIDs)) = iOwnerPropDef
            End If
        End If

        ' Copy the values to the call argument arrays.
        arrRequired = arrRequiredPropDefIDs
        arrOptional = arrOptionalPropDefIDs

    End Sub

    ' This function converts the property values to a list of CMFProperty objects.
    Private Function ConvertProperties(ByRef oClass As CMFClass, ByRef oProps As MFilesAPI.PropertyValues, ByRef oVault As MFilesAPI.Vault) As CMFProperty()

        Dim arrRequired() As Integer
        Dim arrOptional() As Integer
        ReDim arrRequired(-1)
        ReDim arrOptional(-1)

        ' Get the required and optional PropertyDefs associated to the Class specified by the parameter.

        MFGetRequiredAndOptionalPropsOfClass(oClass, oVault, arrRequired, arrOptional)

        Dim bShouldNameOrTitlePropDefBeHandledManually As Boolean

        ' Returns 0 if not applicable.
        Dim iNamePropertyDefOfSelectedClass As Integer

        iNamePropertyDefOfSelectedClass = 0
        bShouldNameOrTitlePropDefBeHandledManually = False

        ' If the class is valid, get the name property def of the class.
        If oClass.Valid Then

            iNamePropertyDefOfSelectedClass = oClass.NamePropertyDef

            If Not (iNamePropertyDefOfSelectedClass = 0) Then
                bShouldNameOrTitlePropDefBeHandledManually = True
            End If

        End If

        ' Create a CMFProperty list with length equal to the number of properties handled.

        Dim arrProps(oProps.Count - 1) As CMFProperty

        Dim oPropertyDefs As MFilesAPI.PropertyDefs
        oPropertyDefs = oVault.PropertyDefOperations.GetPropertyDefs

        ' Increment the index each time a property is added to the array.

        Dim iArrIndex As Integer
        ' The index is 1-based while the array is 0-based, so each property is stored at iArrIndex
        ' - 1.
        iArrIndex = 1

        ' Loop through the properties and fill the list.
        Dim oProp As MFilesAPI.PropertyValue
        For Each oProp In oProps

            ' Get the name and data type of the PropertyDef.
            Dim szPDName As String
            szPDName = "Undefined"
            Dim iValueListID As Integer
            iValueListID = -1
            Dim iOwnerPropDefID As Integer
            iOwnerPropDefID = -1

            ' Is this property required.
            Dim bRequired As Boolean
            bRequired = False

            ' Is this property manually added.
            Dim bManuallyAdded As Boolean
            bManuallyAdded = True

            ' Get the M-Files update type.
            Dim eUpdateType As MFilesAPI.MFUpdateType
            ' An update type of 0 is also kept when the PropertyDef is not found. Such properties
            ' are then returned by GetClientPropertyValues.
            eUpdateType = MFilesAPI.MFUpdateType.MFUpdateTypeNormal

            ' Get the PropertyDef of the property.
            Dim oPropertyDef As MFilesAPI.PropertyDef
            ' This reads the cache built by CreatePropertyDefCache, so the cache must be filled
            ' before conversion. InitNewDoc, InitExistingDoc and AddNewProperty build it.
            ' ChangeClass relies on an earlier build.
            oPropertyDef = GetPropertyDef(oProp.PropertyDef)

            ' Read the name and details of the PropertyDef if it was found.
            If Not IsNothing(oPropertyDef) Then
                szPDName = oPropertyDef.Name
                eUpdateType = oPropertyDef.UpdateType
                If oPropertyDef.BasedOnValueList Then
                    iValueListID = oPropertyDef.ValueList
                End If

                ' Store the OwnerPropertyDef 
                If oPropertyDef.OwnerPropertyDef.IsRelationFiltering Then
                    iOwnerPropDefID = oPropertyDef.OwnerPropertyDef.ID
                End If

            End If

            Dim iRequiredIndex As Integer
            iRequiredIndex = 0
            ' The required list is searched first. A property in neither the required nor the
            ' optional list counts as manually added.
            For iRequiredIndex = 0 To UBound(arrRequired)
                If arrRequired(iRequiredIndex) = oProp.PropertyDef Then
                    bRequired = True
                    ' This property was not manually added.
                    bManuallyAdded = False
                    Exit For
                End If
            Next iRequiredIndex

            ' If a property is not required, then it is possible that it is optional.
            If Not bRequired Then
                Dim iOptionalIndex As Integer
                iOptionalIndex = 0
                ' It is defined whether it is optional.
                For iOptionalIndex = 0 To UBound(arrOptional)
                    If arrOptional(iOptionalIndex) = oProp.PropertyDef Then
                        ' This property was not manually added.
                        bManuallyAdded = False
                        Exit For
                    End If
                Next iOptionalIndex
            End If

            ' Add the property to the list.
            If Not (iNamePropertyDefOfSelectedClass = 0) Or Not bShouldNameOrTitlePropDefBeHandledManually Then
                Dim oProperty As CMFProperty
                oProperty = CreateOneCMFProperty(oVault, False, szPDName, oProp, bRequired, eUpdateType, iValueListID, bManuallyAdded, iOwnerPropDefID, oPropertyDef)
                arrProps(iArrIndex - 1) = oProperty
                iArrIndex = iArrIndex + 1
            Else
                ' Do not populate the array.
                iArrIndex = iArrIndex + 1
                ' Adjust iArrIndex to point to an empty place (rather than position greater by one than the last item).
                iArrIndex = iArrIndex - 1
            End If

        Next oProp

        Return arrProps

    End Function

    ' This function creates and initializes one CMFProperty.
    Private Function CreateOneCMFProperty( _
          ByRef oVault As MFilesAPI.Vault, _
          ByVal bManualProperty As Boolean, _
          ByRef szPropDefName As String, _
          ByRef oProp As MFilesAPI.PropertyValue, _
          ByVal bRequired As Boolean, _
          ByVal eUpdateType As MFilesAPI.MFUpdateType, _
          ByVal iValueListID As Integer, _
          ByVal bAddedByUser As Boolean, _
          ByVal iOwnerPropDefID As Integer, _
          ByRef oPropertyDef As MFilesAPI.PropertyDef) As CMFProperty

        Dim oReturn As CMFProperty
        oReturn = Nothing

        ' Get the value lists of the vault.
        Dim oValueLists As MFilesAPI.ObjTypes = oVault.ValueListOperations.GetValueLists

        Select Case oProp.TypedValue.DataType
            Case MFilesAPI.MFDataType.MFDatatypeBoolean
                oReturn = New CMFPropertyBoolean(szPropDefName, oProp, bRequired, eUpdateType, bAddedByUser, Me, iOwnerPropDefID)
            Case MFilesAPI.MFDataType.MFDatatypeDate
                oReturn = New CMFPropertyDate(szPropDefName, oProp, bRequired, eUpdateType, bAddedByUser, Me, iOwnerPropDefID)
            Case MFilesAPI.MFDataType.MFDatatypeTime
                oReturn = New CMFPropertyTime(szPropDefName, oProp, bRequired, eUpdateType, bAddedByUser, Me, iOwnerPropDefID)
            Case MFilesAPI.MFDataType.MFDatatypeTimestamp
                oReturn = New CMFPropertyTimeStamp(szPropDefName, oProp, bRequired, eUpdateType, bAddedByUser, Me, iOwnerPropDefID)
            Case MFilesAPI.MFDataType.MFDatatypeInteger
                oReturn = New CMFPropertyInteger(szPropDefName, oProp, bRequired, eUpdateType, bAddedByUser, Me, iOwnerPropDefID)
            Case MFilesAPI.MFDataType.MFDatatypeInteger64
                oReturn = New CMFPropertyInteger64(szPropDefName, oProp, bRequired, eUpdateType, bAddedByUser, Me, iOwnerPropDefID)
            Case MFilesAPI.MFDataType.MFDatatypeFILETIME
                oReturn = New CMFPropertyFILETIME(szPropDefName, oProp, bRequired, eUpdateType, bAddedByUser, Me, iOwnerPropDefID)
            Case MFilesAPI.MFDataType.MFDatatypeFloating
                oReturn = New CMFPropertyFloat(szPropDefName, oProp, bRequired, eUpdateType, bAddedByUser, Me, iOwnerPropDefID)
            Case MFilesAPI.MFDataType.MFDatatypeLookup
                Dim bCreatableObjTypeExists As Boolean
                Dim bRealObjectType As Boolean
                bCreatableObjTypeExists = False
                bRealObjectType = False
                For Each ovl As MFilesAPI.ObjType In oValueLists
                    If ovl.ID = iValueListID Then
                        Dim bAccessToValueList As Boolean
                        bAccessToValueList = oVault.SessionInfo.CheckObjectTypeAccess(ovl.AccessControlList, MFilesAPI.MFObjectTypeAccess.MFObjectTypeAccessCreate)
                        ' A lookup can offer new entries only if its list allows adding, is not a
                        ' real object type, is not hierarchical, and the session has create access
                        ' to it.
                        If ovl.AllowAdding And Not ovl.RealObjectType And Not ovl.Hierarchical And bAccessToValueList Then
                            ' Creatable value list exists in the vault (but owner restrictions may limit it).
                            bCreatableObjTypeExists = True
                        End If
                        ' If no value list matches the ID, both flags stay False.
                        bRealObjectType = ovl.RealObjectType
                        Exit For
                    End If
                Next ovl

                oReturn = New CMFPropertyLookup(szPropDefName, oProp, bRequired, iValueListID, bCreatableObjTypeExists, eUpdateType, bAddedByUser, Me, iOwnerPropDefID, bRealObjectType)

                Exit Select
            Case MFilesAPI.MFDataType.MFDatatypeMultiSelectLookup
                Dim bCreatableObjTypeExists As Boolean
                Dim bRealObjectType As Boolean
                bCreatableObjTypeExists = False
                bRealObjectType = False
                For Each ovl As MFilesAPI.ObjType In oValueLists
                    If ovl.ID = iValueListID Then
                        Dim bAccessToValueList As Boolean
                        bAccessToValueList = oVault.SessionInfo.CheckObjectTypeAccess(ovl.AccessControlList, MFilesAPI.MFObjectTypeAccess.MFObjectTypeAccessCreate)
                        If ovl.AllowAdding And Not ovl.RealObjectType And Not ovl.Hierarchical And bAccessToValueList Then
                            ' Creatable value list exists in the vault (but owner restrictions may limit it).
                            bCreatableObjTypeExists = True
                        End If
                        bRealObjectType = ovl.RealObjectType
                        Exit For
                    End If
                Next ovl

                oReturn = New CMFPropertyMultiSelectLookup(szPropDefName, oProp, bRequired, iValueListID, bCreatableObjTypeExists, eUpdateType, bAddedByUser, Me, iOwnerPropDefID, bRealObjectType)
                Exit Select
            Case MFilesAPI.MFDataType.MFDatatypeText
                oReturn = New CMFPropertyText(szPropDefName, oProp, bRequired, eUpdateType, bAddedByUser, Me, iOwnerPropDefID)
            Case MFilesAPI.MFDataType.MFDatatypeMultiLineText
                oReturn = New CMFPropertyMultiLineText(szPropDefName, oProp, bRequired, eUpdateType, bAddedByUser, Me, iOwnerPropDefID)
            Case Else
                'Error should never happen.
                Err.Raise(513, "GARTANO", "Undefined data type")
        End Select

        ' Check if the property has an automatic value.
        Dim bAutoValueExists As Boolean
        bAutoValueExists = False

        Dim szAutoValueParam As String
        szAutoValueParam = ""

        If Not IsNothing(oPropertyDef) Then
            ' Any non-zero automatic value type marks the property as having an automatic value.
            ' The parameter is passed on even when the type is 0.
            If oPropertyDef.AutomaticValueType <> MFilesAPI.MFAutomaticValueType.MFAutomaticValueTypeNone Then
                bAutoValueExists = True
            End If
            szAutoValueParam = oPropertyDef.AutomaticValue
        End If

        ' Initialize the CMFProperty object.
        oReturn.Initialize(bAutoValueExists, szAutoValueParam, bManualProperty, m_bNewDocument)

        Return oReturn

    End Function

    Private Sub UpdateSelectedOwnerItems()
        Dim iIndex As Integer
        For iIndex = 0 To UBound(m_arrProperties)
            m_arrProperties(iIndex).UpdateSelectedOwnerItems()
        Next iIndex
    End Sub

    Public Function GetClassID() As Integer

        Dim iClassID As Integer
        iClassID = -1
        Dim arrSels() As CMFSelectedValueListItem

        ' The class property is single valued, so only the first
        ' selected item is used.
        arrSels = GetProperty(MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefClass).GetValue()
        If Not IsNothing(arrSels) Then
            iClassID = arrSels(0).ValueListItemID
        End If

        GetClassID = iClassID

    End Function

    Public Function GetClass() As CMFClass
        GetClass = m_oSelectedClass
    End Function

    Public Function GetTitle() As String
        Dim iPropDefNameOrTitle As Integer
        iPropDefNameOrTitle = 0
        If m_oSelectedClass.Valid Then
            iPropDefNameOrTitle = m_oSelectedClass.NamePropertyDef
        End If
        ' With no valid class, PropertyDef 0 is used as the title property.
        GetTitle = GetProperty(iPropDefNameOrTitle).GetValue()
    End Function

    Public Sub SetTitle(ByRef szTitle As String)
        Dim iPropDefNameOrTitle As Integer
        iPropDefNameOrTitle = 0
        If m_oSelectedClass.Valid Then
            iPropDefNameOrTitle = m_oSelectedClass.NamePropertyDef
        End If
        If iPropDefNameOrTitle = 0 Then
            GetProperty(iPropDefNameOrTitle).SetValue(szTitle)
        End If
    End Sub

    Public Function GetProperty(ByVal iPropDef As Integer) As CMFProperty

        Dim iIndex As Integer
        Dim oReturnProp As CMFProperty
        oReturnProp = Nothing

        For iIndex = 0 To UBound(m_arrProperties)

            If m_arrProperties(iIndex).GetPropDefID() = iPropDef Then
                oReturnProp = m_arrProperties(iIndex)
                Exit For
            End If

        Next iIndex

        GetProperty = oReturnProp

    End Function

    Public Function ExistProperty(ByVal iPropDef As Integer) As Boolean

        ExistProperty = False

        Dim iIndex As Integer
        For iIndex = 0 To UBound(m_arrProperties)

            If m_arrProperties(iIndex).GetPropDefID() = iPropDef Then
                ExistProperty = True
                Exit For
            End If

        Next iIndex

    End Function


    Public Sub ChangeClass(ByVal iClassID As Integer, ByRef oVault As MFilesAPI.Vault, ByRef dd_workflow As System.Web.UI.WebControls.DropDownList)

        Dim iIndex As Integer

        Dim iOwnerPropDefID As Integer

        If iClassID = -1 Then
            ' A class was not selected.
            GetProperty(MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefClass).SetValue(Nothing)

            m_oSelectedClass = New CMFClass
        Else

            ' Set the new value in the property.
            Dim arrSels(0) As CMFSelectedValueListItem
            arrSels(0) = New CMFSelectedValueListItem(iClassID, "", -1, False, 0, False)
            GetProperty(MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefClass).SetValue(arrSels)

            ' Check whether a hidden or deleted class is selected.
            If Not IsNothing(m_oHiddenOrDeletedClass) Then
                If m_oHiddenOrDeletedClass.ID = iClassID Then
                    ' First check the hidden or deleted class.
                    m_oSelectedClass = m_oHiddenOrDeletedClass
                Else
                    ' The selected class is not the hidden or deleted one.
                    m_oSelectedClass = New CMFClass(oVault.ClassOperations.GetObjectClass(iClassID))
                End If
            Else
                ' A hidden or deleted class was not selected prior to this selection at all.
                m_oSelectedClass = New CMFClass(oVault.ClassOperations.GetObjectClass(iClassID))
            End If
        End If

        iOwnerPropDefID = -1

        ' Check if owner exists.
        If Not IsNothing(m_oOwnerObject) Then
            iOwnerPropDefID = m_oOwnerObject.OwnerPropertyDef
        End If

        ' Create the properties associated to the class.
        Dim arrNewProp() As CMFProperty
        ' The new list starts with the class's properties. Retained extras from the old list are
        ' appended after them in their old order.
        arrNewProp = GetPropsAssociatedToClass(oVault)

        Dim iNumOfNewProps As Integer
        iNumOfNewProps = UBound(arrNewProp)

        Dim bFound As Boolean
        Dim iFoundIndex As Integer
        ' Values are carried over by PropertyDef ID from the old list into the freshly built class
        ' properties. Properties of the new class that had no counterpart stay empty.
        For iIndex = 0 To UBound(m_arrProperties)
            iFoundIndex = 0
            bFound = False
            For iFoundIndex = 0 To iNumOfNewProps
                If arrNewProp(iFoundIndex).GetPropDefID() = m_arrProperties(iIndex).GetPropDefID() Then
                    arrNewProp(iFoundIndex).SetValue(m_arrProperties(iIndex).GetValue)

                    bFound = True
                    Exit For
                End If
            Next iFoundIndex

            ' Keep the properties which are not part of the class
            ' if they have a value or are the owner property.
            If Not bFound Then

                ' A property outside the new class survives only if it holds a value or is the
                ' owner property. Empty extras are dropped.
                If Not (m_arrProperties(iIndex).IsNULL = True) Or (m_arrProperties(iIndex).GetPropDefID() = iOwnerPropDefID) Then
                    ' Increase the array with a new element
                    ReDim Preserve arrNewProp(UBound(arrNewProp) + 1)
                    ' If the ownerPropDef is -1 then
                    If iOwnerPropDefID = -1 Then
                        m_arrProperties(iIndex).SetAddedByUserFlag(True)
                    Else
                        m_arrProperties(iIndex).SetAddedByUserFlag(False)
                    End If

                    arrNewProp(UBound(arrNewProp)) = m_arrProperties(iIndex)
                End If

            End If

        Next iIndex

        If (Not (iClassID = -1)) And m_oSelectedClass.Valid Then
            ' Set the object permission based on the ACL set for objects of the selected class.
            Dim aclPermission As MFilesAPI.AccessControlList
            aclPermission = m_oSelectedClass.ACLForObjects
            ' A class without an ACL for objects leaves the current permission unchanged.
            If Not IsNothing(aclPermission) Then
                SetPermission(aclPermission)
            End If

            ' Default workflow based on document class if new document.
            If IsNewDocument() Then
                Dim iWorkflowID As Integer
                iWorkflowID = m_oSelectedClass.Workflow
                ' A default workflow is applied only to new objects, and only when the class names
                ' one (non-zero) and the drop-down offers that ID.
                If (Not (iWorkflowID = 0)) And (Not IsNothing(dd_workflow.Items.FindByValue(iWorkflowID))) Then
                    dd_workflow.SelectedValue = iWorkflowID
                End If
            End If

        End If

        ' Let the arrNewProp replace the properties exactly as they are in
        ' the property list class
        m_arrProperties = arrNewProp
    End Sub

    Private Function GetPropsAssociatedToClass(ByRef oVault As MFilesAPI.Vault) As CMFProperty()

        Dim oAssociatedPropertyDefs As New MFilesAPI.AssociatedPropertyDefs

        ' With no valid class, Name or title is required and Created, Last modified, Created by
        ' and Class are optional.
        If Not m_oSelectedClass.Valid Then
            Dim oAssociatedPropertyDef As MFilesAPI.AssociatedPropertyDef

            ' Initialize the default properties when no class is selected.

            oAssociatedPropertyDef = New MFilesAPI.AssociatedPropertyDef
            oAssociatedPropertyDef.PropertyDef = Global.MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefNameOrTitle
            oAssociatedPropertyDef.Required = True
            oAssociatedPropertyDefs.Add(-1, oAssociatedPropertyDef)

            oAssociatedPropertyDef = New MFilesAPI.AssociatedPropertyDef
            oAssociatedPropertyDef.PropertyDef = Global.MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefCreated
            oAssociatedPropertyDef.Required = False
            oAssociatedPropertyDefs.Add(-1, oAssociatedPropertyDef)

            oAssociatedPropertyDef = New MFilesAPI.AssociatedPropertyDef
            oAssociatedPropertyDef.PropertyDef = Global.MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefLastModified
            oAssociatedPropertyDef.Required = False
            oAssociatedPropertyDefs.Add(-1, oAssociatedPropertyDef)

            oAssociatedPropertyDef = New MFilesAPI.AssociatedPropertyDef
            oAssociatedPropertyDef.PropertyDef = Global.MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefCreatedBy
            oAssociatedPropertyDef.Required = False
            oAssociatedPropertyDefs.Add(-1, oAssociatedPropertyDef)

            oAssociatedPropertyDef = New MFilesAPI.AssociatedPropertyDef
            oAssociatedPropertyDef.PropertyDef = Global.MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefClass
            oAssociatedPropertyDef.Required = False
            oAssociatedPropertyDefs.Add(-1, oAssociatedPropertyDef)
        Else
            ' Class was selected.
            oAssociatedPropertyDefs = m_oSelectedClass.AssociatedPropertyDefs

            Dim oAssociatedPropertyDef As MFilesAPI.AssociatedPropertyDef
            oAssociatedPropertyDef = New MFilesAPI.AssociatedPropertyDef
            oAssociatedPropertyDef.PropertyDef = Global.MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefClass
            ' Class is appended here as optional, but ConvertProperties recomputes the required
            ' flag and always treats Class as required for a valid class.
            oAssociatedPropertyDef.Required = False
            oAssociatedPropertyDefs.Add(-1, oAssociatedPropertyDef)
        End If

        Dim ePropDefValueDataType As Global.MFilesAPI.MFDataType
        Dim iIndex As Integer
        Dim oPropertyDefs As MFilesAPI.PropertyDefs
        oPropertyDefs = oVault.PropertyDefOperations.GetPropertyDefs

        Dim oPVs As New MFilesAPI.PropertyValues
        Dim oAssociatedPropDef As Global.MFilesAPI.AssociatedPropertyDef
        For Each oAssociatedPropDef In oAssociatedPropertyDefs
            'Determine the data type of the PropDef.
            For iIndex = 1 To oPropertyDefs.Count
                Dim oPropertyDef As Global.MFilesAPI.PropertyDef
                oPropertyDef = oPropertyDefs.Item(iIndex)
                If oPropertyDef.ID = oAssociatedPropDef.PropertyDef Then
                    ePropDefValueDataType = oPropertyDef.DataType
                    Exit For
                End If
            Next

            Dim oPV As New MFilesAPI.PropertyValue
            oPV.PropertyDef = oAssociatedPropDef.PropertyDef
            ' Each value starts null, typed with the data type of the matching PropertyDef.
            oPV.TypedValue.SetValue(ePropDefValueDataType, Nothing)

            oPVs.Add(0, oPV)
        Next

        GetPropsAssociatedToClass = ConvertProperties(m_oSelectedClass, oPVs, oVault)

    End Function

    Public Function GetProperties() As CMFProperty()
        Return m_arrProperties
    End Function

    Public Function IsNewDocument() As Boolean

        Dim bIsNewDocument As Boolean
        bIsNewDocument = False

        ' This tests the stored ObjVer ID, not m_bNewDocument. InitNewDoc leaves the ID at -1.
        If m_oObjVer.ID = -1 Then
            bIsNewDocument = True
        End If

        Return bIsNewDocument

    End Function

    Public Function GetObjVer() As MFilesAPI.ObjVer
        GetObjVer = m_oObjVer
    End Function

    Public Function GetSingularObjectTypeName() As String
        Dim oVault As MFilesAPI.Vault
        oVault = GetVault()
        Dim oObjType As MFilesAPI.ObjType
        oObjType = oVault.ObjectTypeOperations.GetObjectType(GetObjVer().Type)
        Return oObjType.NameSingular
    End Function

    Public Function IsSingleFile() As Boolean

        Dim bIsSingleFile As Boolean
        bIsSingleFile = False

        If CBool(GetProperty(MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefSingleFileObject).GetValue()) Then
            bIsSingleFile = True
        End If

        Return bIsSingleFile

    End Function

    Public Sub SetSingleFile(ByVal bSingleFile As Boolean)
        GetProperty(MFilesAPI.MFBuiltInPropertyDef.MFBuiltInPropertyDefSingleFileObject).SetValue(If(bSingleFile, 1, 0))
    End Sub

    Public Function IsObjectTypeDocument() As Boolean

        Dim bIsObjectTypeDocument As Boolean
        bIsObjectTypeDocument = False

        If GetObjVer().Type = MFilesAPI.MFBuiltInObjectType.MFBuiltInObjectTypeDocument Then
            bIsObjectTypeDocument = True
        End If

        Return bIsObjectTypeDocument

    End Function

    Public Function GetSfdExtension() As String
        GetSfdExtension = m_szSfdExtension
    End Function
    Public Sub SetSfdExtension(ByVal szExt As String)
        m_szSfdExtension = szExt
    End Sub

    Public Function ValidateRequired(ByRef szFieldName As String) As Boolean

        ValidateRequired = True
        szFieldName = ""

        Dim iIndex As Integer

        ' The loop stops at the first failing property and returns its name. On success the name
        ' is an empty string.
        For iIndex = 0 To UBound(m_arrProperties)

            ' Find out if the property is included and is required.
            If Not m_arrProperties(iIndex).ValidateRequired() Then
                ValidateRequired = False
                szFieldName = m_arrProperties(iIndex).GetPropDefName()
                Exit For
            End If

        Next iIndex

    End Function

    Public Function ValidateValues(ByRef szFieldName As String) As Boolean

        ValidateValues = True
        szFieldName = ""

        Dim iIndex As Integer

        ' The loop stops at the first property whose value fails validation and returns its name.
        For iIndex = 0 To UBound(m_arrProperties)

            ' Find out if the values of all the properties satisfy the specified validation rule.
            If Not m_arrProperties(iIndex).ValidateValue() Then
                ValidateValues = False
                szFieldName = m_arrProperties(iIndex).GetPropDefName()
                Exit For
            End If

        Next iIndex

    End Function

    ''' <summary>
    ''' Not binds tighter than And. The result is False only when a workflow is selected but no
    ''' state is, for example when SetWorkflowID found no selectable first state.
    ''' </summary>
    Public Function HasPermissionToWorkflow() As Boolean

        ' Assume that the permission is allowed.
        HasPermissionToWorkflow = True

        ' If the user has selected a workflow then a workflow state is also required.
        If Not (m_iWorkflowID = -1) And (m_iWorkflowStateID = -1) Then
            HasPermissionToWorkflow = False
        End If

    End Function

    Public Function GetClientPropertyValues() As MFilesAPI.PropertyValues

        Dim iIndex As Integer

        Dim oReturnPropVals As New MFilesAPI.PropertyValues
        Dim oPropVal As MFilesAPI.PropertyValue

        For iIndex = 0 To UBound(m_arrProperties)

            ' Only properties whose update type is 0 are sent back.
            If m_arrProperties(iIndex).GetUpdateType() = MFilesAPI.MFUpdateType.MFUpdateTypeNormal Then
                ' Get the property value 
                ' and add it to the output propvals.
                oPropVal = m_arrProperties(iIndex).GetMFAPIPropertyValue()
                oReturnPropVals.Add(0, oPropVal)
            End If

        Next iIndex

        GetClientPropertyValues = oReturnPropVals

    End Function

    Public Function GetChild(ByVal iOwnerPropDefID As Integer) As Integer

        Dim iIndex As Integer

        Dim iReturnChild As Integer
        iReturnChild = -1

        For iIndex = 0 To UBound(m_arrProperties)

            ' The first property owned by the given PropertyDef is returned. The result is -1 when
            ' there is none.
            If m_arrProperties(iIndex).GetOwner() = iOwnerPropDefID Then
                iReturnChild = m_arrProperties(iIndex).GetPropDefID()
                ' There can be only one child.
                Exit For
            End If

        Next iIndex

        GetChild = iReturnChild

    End Function

    Public Sub RemoveProperty(ByVal iPropDefID As Integer)

        Dim oPropertyToBeRemoved As CMFProperty
        oPropertyToBeRemoved = GetProperty(iPropDefID)

        ' Nothing is removed when the property is not editable. A child whose own removal is
        ' refused stays in the list.
        If oPropertyToBeRemoved.EditAccess Then

            ' Remove the child property first if there is one.
            Dim iChildPropDefID As Integer
            iChildPropDefID = GetChild(iPropDefID)
            If iChildPropDefID <> -1 Then
                RemoveProperty(iChildPropDefID)
            End If

            Dim iIndex As Integer
            iIndex = 0

            Dim tNewProps() As CMFProperty
            ReDim tNewProps(-1)
            For iIndex = 0 To UBound(m_arrProperties)
                ' Every entry with this ID is dropped, not just the first.
                If m_arrProperties(iIndex).GetPropDefID() <> iPropDefID Then
                    ReDim Preserve tNewProps(UBound(tNewProps) + 1)
                    tNewProps(UBound(tNewProps)) = m_arrProperties(iIndex)
                End If
            Next iIndex
            m_arrProperties = tNewProps
        End If
    End Sub

    Public Sub AddNewProperty(ByVal iPropID As Integer, ByRef oVault As MFilesAPI.Vault)
        CreatePropertyDefCache(oVault)

        Dim oProp As MFilesAPI.PropertyValue

        Dim szPDName As String
        szPDName = ""

        Dim iValueListID As Integer
        iValueListID = -1

        Dim eUpdateType As MFilesAPI.MFUpdateType
        Dim eDataType As MFilesAPI.MFDataType

        Dim iOwnerPropDefID As Integer
        iOwnerPropDefID = -1

        Dim bIsOwnerRelationFiltering As Boolean
        bIsOwnerRelationFiltering = False

        ' Validate if property found.
        Dim bPropertyDefOK As Boolean
        bPropertyDefOK = False

        Dim iIndex As Integer
        iIndex = 0

        Dim oPropertyDef As MFilesAPI.PropertyDef

        ' The cache was rebuilt just above, so a PropertyDef created in the vault since the last
        ' load is found here.
        oPropertyDef = GetPropertyDef(iPropID)
        ' Check if the PropertyDef is nothing.
        If (Not IsNothing(oPropertyDef)) Then
            szPDName = oPropertyDef.Name
            iValueListID = oPropertyDef.ValueList
            eUpdateType = oPropertyDef.UpdateType
            eDataType = oPropertyDef.DataType

            ' Read the filtering flag from the PropDef itself to a variable.
            bIsOwnerRelationFiltering = oPropertyDef.OwnerPropertyDef.IsRelationFiltering

            If bIsOwnerRelationFiltering Then
                ' Set iOwnerPropDefID to the ID of the filtering owner.
                iOwnerPropDefID = oPropertyDef.OwnerPropertyDef.ID
            End If
            bPropertyDefOK = True
        End If

        ' Error 514 is raised when the PropertyDef ID is not in the cache. Nothing is added in
        ' that case.
        If Not bPropertyDefOK Then
            Err.Raise(514, "GARTANO", "Not found")
        End If

        ' If the property is child in a filtering relation
        ' then add the parent property to the current list first
        ' for proper handling of the new property.
        If Not (iOwnerPropDefID = -1) And Not (iOwnerPropDefID = PSEUDOPROPERTYDEF_AUTO) Then
            AddNewProperty(iOwnerPropDefID, oVault)
        End If

        ' Check if the property is new or it already exists.
        If Not ExistProperty(iPropID) Then

            oProp = New MFilesAPI.PropertyValue
            oProp.PropertyDef = iPropID
            oProp.TypedValue.SetValue(eDataType, Nothing)

            Dim oNewProperty As CMFProperty
            oNewProperty = CreateOneCMFProperty(oVault, True, szPDName, oProp, False, eUpdateType, iValueListID, True, iOwnerPropDefID, oPropertyDef)

            ' Check whether the new property has a child property.
            Dim iChildPropDefID As Integer
            ' The new property is not yet in the list. This finds a property already present whose
            ' owner is the new one, so the new property can be placed before it.
            iChildPropDefID = GetChild(oNewProperty.GetPropDefID())

            ' If the property to be added is child of a filtering relation 
            ' it is placed right after its parent.
            If (bIsOwnerRelationFiltering) And Not (iOwnerPropDefID = PSEUDOPROPERTYDEF_AUTO) Then

                Dim arrPropTemp() As CMFProperty
                ReDim arrPropTemp(-1)

                Dim bAdded As Boolean
                bAdded = False

                For iIndex = 0 To UBound(m_arrProperties)

                    ReDim Preserve arrPropTemp(UBound(arrPropTemp) + 1)
                    arrPropTemp(UBound(arrPropTemp)) = m_arrProperties(iIndex)

                    If m_arrProperties(iIndex).GetPropDefID = iOwnerPropDefID Then
                        ReDim Preserve arrPropTemp(UBound(arrPropTemp) + 1)
                        arrPropTemp(UBound(arrPropTemp)) = oNewProperty
                        bAdded = True
                    End If
                Next iIndex

                m_arrProperties = arrPropTemp

                ' The parent must have been found.
                If Not bAdded Then
                    Err.Raise(514, "GARTANO", "Not found")
                End If

            Else
                ' If the property has a child, add it before the child.
                If Not (iChildPropDefID = -1) Then

                    Dim arrPropTemp() As CMFProperty
                    ' The temporary array is one slot longer than the current list so there is
                    ' room for the inserted property. The new property lands just before the
                    ' child, and the rest keeps its order.
                    ReDim arrPropTemp(UBound(m_arrProperties) + 1)

                    Dim iIndex2 As Integer
                    iIndex2 = 0

                    Dim bAdded As Boolean
                    bAdded = False

                    For iIndex = 0 To UBound(m_arrProperties)
                        If m_arrProperties(iIndex).GetPropDefID() = iChildPropDefID Then
                            arrPropTemp(iIndex2) = oNewProperty
                            iIndex2 = iIndex2 + 1
                            bAdded = True
                        End If
                        arrPropTemp(iIndex2) = m_arrProperties(iIndex)
                        iIndex2 = iIndex2 + 1
                    Next iIndex

                    m_arrProperties = arrPropTemp

                    ' The child must have been found.
                    If Not bAdded Then
                        Err.Raise(514, "GARTANO", "Not found")
                    End If

                Else

                    ' Increase the array with a new element
                    ReDim Preserve m_arrProperties(UBound(m_arrProperties) + 1)

                    ' Set new value.
                    m_arrProperties(UBound(m_arrProperties)) = oNewProperty

                End If
            End If

            ' Update the list of the selectable children.
            oNewProperty.UpdateSelectedOwnerItems()

        End If
    End Sub

    Public Function GetSession() As System.Web.SessionState.HttpSessionState
        Return m_oSession
    End Function

    ''' <summary>
    ''' The permission state comes back through the ByRef arguments. The ACL itself is the return
    ''' value.
    ''' </summary>
    Public Function GetPermission(ByRef bPermissionDefined As Boolean, ByRef bPermissionCustomValue As Boolean, ByRef iPermissionNamedACL As Integer) As MFilesAPI.AccessControlList
        bPermissionDefined = m_bPermissionDefined
        bPermissionCustomValue = m_bPermissionCustomValue
        iPermissionNamedACL = m_iPermissionNamedACL
        GetPermission = m_aclPermissions
    End Function

    Public Sub SetPermission(ByVal bPermissionDefined As Boolean, ByVal bPermissionCustomValue As Boolean, ByVal iPermissionNamedACL As Integer, ByRef aclPermissions As MFilesAPI.AccessControlList)
        m_bPermissionDefined = bPermissionDefined
        m_bPermissionCustomValue = bPermissionCustomValue
        m_iPermissionNamedACL = iPermissionNamedACL
        m_aclPermissions = aclPermissions
    End Sub

    Public Sub SetPermission(ByVal aclPermissions As MFilesAPI.AccessControlList)

        If Not IsNothing(aclPermissions) Then
            Dim oFoundNamedACL As MFilesAPI.NamedACL
            oFoundNamedACL = Nothing

            ' Find if this standard ACL exist as Named ACL.
            For Each oNamedACL As MFilesAPI.NamedACL In NamedACLs
                If (oNamedACL.AccessControlList.EqualTo(aclPermissions)) Then
                    ' Found the identical named ACL.
                    oFoundNamedACL = oNamedACL
                    Exit For
                End If
            Next

            If Not IsNothing(oFoundNamedACL) Then
                ' Found the identical named ACL.
                Dim aclNamed As MFilesAPI.AccessControlList = oFoundNamedACL.AccessControlList
                ' On a match, the named ACL's own list is stored together with its ID, not the
                ' list that was passed in.
                SetPermission(True, False, oFoundNamedACL.ID, aclNamed)
            Else
                ' Not a named ACL. Use a custom ACL.
                SetPermission(True, True, -1, aclPermissions)
            End If

        Else
            ' No permission set.
            SetPermission(False, False, -1, aclPermissions)
        End If

    End Sub

    Public Function GetObjectType(ByVal iObjectTypeID As Integer) As MFilesAPI.ObjType
        Dim oVault As MFilesAPI.Vault
        oVault = GetVault()
        ' The object type is fetched through the value list operations by its ID.
        Return oVault.ValueListOperations.GetValueList(iObjectTypeID)
    End Function


    Public Function GetObjType() As MFilesAPI.ObjType
        Return m_objtype
    End Function

    Public Function GetWorkflow() As MFilesAPI.ObjectVersionWorkflowState

        Dim oReturnWorkFlow As New MFilesAPI.ObjectVersionWorkflowState

        If Not (m_iWorkflowID = -1) Then
            oReturnWorkFlow.Workflow.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeLookup, m_iWorkflowID)
        End If

        If Not (m_iWorkflowStateID = -1) Then
            oReturnWorkFlow.State.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeLookup, m_iWorkflowStateID)
        End If

        If Not (m_szWorkflowComment = "") Then
            oReturnWorkFlow.VersionComment.TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeMultiLineText, m_szWorkflowComment)
        End If

        GetWorkflow = oReturnWorkFlow

    End Function

    Public Function GetWorkflowID() As Integer
        GetWorkflowID = m_iWorkflowID
    End Function

    Public Sub SetWorkflowID(ByVal iID As Integer)

        ' Was a change done in the workflow setting.
        Dim bWasWorkflowSettingChanged As Boolean
        bWasWorkflowSettingChanged = False

        ' Was a workflow redefined?
        If Not (m_iWorkflowID = iID) Then

            bWasWorkflowSettingChanged = True
        End If

        ' Set the workflow value.
        m_iWorkflowID = iID

        ' If the workflow changed then the state and comment are initialized.
        If bWasWorkflowSettingChanged Then
            m_iWorkflowStateID = -1
            m_szWorkflowComment = ""
        End If

        ' Initialize the state if a workflow is selected and the workflow was changed.
        If Not (m_iWorkflowID = -1) And bWasWorkflowSettingChanged Then

            Dim oVault As MFilesAPI.Vault
            oVault = GetVault()

            Dim oStates As MFilesAPI.States
            Dim oInitState As MFilesAPI.TypedValue
            oInitState = New MFilesAPI.TypedValue
            oInitState.SetValue(MFilesAPI.MFDataType.MFDatatypeLookup, Nothing)

            ' An empty lookup is passed as the current state, so the call returns the states that
            ' can be entered from no state.
            oStates = oVault.WorkflowOperations.GetWorkflowStates(m_iWorkflowID, oInitState)

            Dim iFirstSelectableState As Integer
            iFirstSelectableState = -1

            Dim bFirstSelectableState As Boolean
            bFirstSelectableState = False
            If oStates.Count > 0 Then
                bFirstSelectableState = oStates.Item(1).Selectable
            End If

            ' Check only the first state.
            If bFirstSelectableState Then
                iFirstSelectableState = oStates.Item(1).ID
            End If

            m_iWorkflowStateID = iFirstSelectableState

        End If

    End Sub

    Public Function GetValueListItem(ByVal iItem As Integer, ByVal iValueList As Integer) As MFilesAPI.ValueListItem

        Dim oSearchCondition As MFilesAPI.SearchCondition
        oSearchCondition = New MFilesAPI.SearchCondition

        ' Add the search conditions to the expression.
        With oSearchCondition
            .Expression.SetValueListItemExpression(MFilesAPI.MFValueListItemPropertyDef.MFValueListItemPropertyDefID, MFilesAPI.MFParentChildBehavior.MFParentChildBehaviorNone, Nothing)
            .ConditionType = MFilesAPI.MFConditionType.MFConditionTypeEqual
            .TypedValue.SetValue(MFilesAPI.MFDataType.MFDatatypeLookup, iItem)
        End With

        Dim oSearchConds As MFilesAPI.SearchConditions
        oSearchConds = New MFilesAPI.SearchConditions
        oSearchConds.Add(-1, oSearchCondition)

        ' Only one value exists - therefore one value is returned.
        Dim oVLISRs As MFilesAPI.ValueListItemSearchResults
        ' The item is matched on its ID within the given value list. The first result is returned,
        ' or Nothing when no item matches.
        oVLISRs = GetVault().ValueListItemOperations.SearchForValueListItems(iValueList, oSearchConds, False, MFilesAPI.MFExternalDBRefreshType.MFExternalDBRefreshTypeNone)
        If oVLISRs.Count > 0 Then
            Return oVLISRs.Item(1)
        Else
            Return Nothing
        End If

    End Function

    Public Function GetPropertyDef(ByVal oPropDefID As Integer) As MFilesAPI.PropertyDef
        Dim oPropertyDef As MFilesAPI.PropertyDef = Nothing
        ' TryGetValue leaves Nothing for an unknown ID, and callers test for that.
        m_dicPropertyDefs.TryGetValue(oPropDefID, oPropertyDef)
        Return oPropertyDef
    End Function

    Public Function GetVault() As MFilesAPI.Vault

        Dim oSession As System.Web.SessionState.HttpSessionState
        oSession = GetSession()
        ' The vault is read from the session key "oVault". The session passed to the constructor
        ' must be an HttpSessionState holding it.
        Return oSession("oVault")

    End Function

    Public ReadOnly Property CheckedOut() As Boolean
        Get
            Return m_bCheckedOut
        End Get
    End Property

    Public ReadOnly Property OldVersion() As Boolean
        Get
            Return m_bOldVersion
        End Get
    End Property

    Public Property NamedACLs() As MFilesAPI.NamedACLs
        Get
            Return m_namedACLs
        End Get

        Set(ByVal value As MFilesAPI.NamedACLs)
            m_namedACLs = value
        End Set

    End Property


    'Has any changes been done to any of the property values.
    Public ReadOnly Property PropertyValuesChanged() As Boolean
        Get
            Dim oInitialValue As MFilesAPI.PropertyValue
            Dim oCurrentProperty As CMFProperty
            Dim oCurrentValue As MFilesAPI.PropertyValue
            Dim iPropDefID As Integer
            PropertyValuesChanged = False
            For Each oCurrentProperty In m_arrProperties
                iPropDefID = oCurrentProperty.GetPropDefID()
                If m_mapInitialProperties.ContainsKey(iPropDefID) Then
                    'Compare the property values.
                    oInitialValue = m_mapInitialProperties.Item(iPropDefID)
                    oCurrentValue = oCurrentProperty.GetMFAPIPropertyValue()
                    If Not oCurrentValue.TypedValue.CompareTo(oInitialValue.TypedValue) = 0 Then
                        PropertyValuesChanged = True
                    End If
                Else
                    ' A property with no initial value counts as a change, whatever it holds.
                    PropertyValuesChanged = True
                End If
            Next

            'Both collections must have the same number of property values.
            If Not m_arrProperties.GetLength(0) = m_mapInitialProperties.Count Then
                PropertyValuesChanged = True
            End If

        End Get
    End Property

    Private Sub CreatePropertyDefCache(ByRef oVault As MFilesAPI.Vault)
        ' The cache is cleared and refilled from the vault on every call, so the IDs reflect the
        ' vault at that moment.
        m_dicPropertyDefs.Clear()
        Dim oPropDefs As MFilesAPI.PropertyDefs

        oPropDefs = oVault.PropertyDefOperations.GetPropertyDefs()

        'Loop through all property defs and add them.
        For Each oPropDef As MFilesAPI.PropertyDef In oPropDefs
            m_dicPropertyDefs.Add(oPropDef.ID, oPropDef)
        Next
    End Sub

    Public PSEUDOPROPERTYDEF_AUTO As Integer = -106
    Private m_oObjVer As MFilesAPI.ObjVer = New MFilesAPI.ObjVer
    Private m_objtype As MFilesAPI.ObjType
    Private m_arrProperties() As CMFProperty = New CMFProperty() {}

    'Maps a PropertyDef.ID to a PropertyValue which is present in the document when opening the 
    'browser edit dialog.
    Private m_mapInitialProperties As New Dictionary(Of Integer, MFilesAPI.PropertyValue)
    Private m_szSfdExtension As String

    Private m_oSession As Object

    ' Document may include a workflow and selection of workflow state.
    Private m_iWorkflowID As Integer
    Private m_iWorkflowStateID As Integer
    Private m_szWorkflowComment As String

    ' Owner type of the selected object type if any 
    Private m_oOwnerObject As MFilesAPI.ObjType = Nothing

    ' Selected class
    Private m_oSelectedClass As New CMFClass
    Private m_oHiddenOrDeletedClass As CMFClass = Nothing

    ' Document permission can be determined sometimes before check-in.
    ' In that case the properties have to be stored to be written once
    ' check-in takes the control.
    Private m_bPermissionDefined As Boolean
    Private m_bPermissionCustomValue As Boolean
    Private m_iPermissionNamedACL As Integer
    Private m_aclPermissions As MFilesAPI.AccessControlList = Nothing

    'Cache all property definitions.
    Private m_dicPropertyDefs As New Dictionary(Of Integer, MFilesAPI.PropertyDef)

    ' Is this used to create a new document? True if yes.
    Private m_bNewDocument As Boolean
    Private m_bCheckedOut As Boolean
    'Is this an old version object.
    Private m_bOldVersion As Boolean = False

    ' Common named ACLs for conversion of Permissions
    Private m_namedACLs As MFilesAPI.NamedACLs

End Class
