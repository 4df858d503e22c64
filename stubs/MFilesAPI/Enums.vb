' Stand-in for the document server's COM API (namespace MFilesAPI): enumerations and interfaces.
Namespace MFilesAPI

    Public Enum MFAuthType
        MFAuthTypeUnknown = 0
        MFAuthTypeLoggedOnWindowsUser = 1
        MFAuthTypeSpecificWindowsUser = 2
        MFAuthTypeSpecificMFilesUser = 3
    End Enum

    Public Enum MFServerConnection
        MFServerConnectionNone = 0
        MFServerConnectionAuthenticated = 1
        MFServerConnectionAnonymous = 2
    End Enum

    Public Enum MFProductMode
        MFProductModeFull = 0
        MFProductModeExpress = 1
    End Enum

    Public Enum MFBuiltInObjectType
        MFBuiltInObjectTypeDocument = 0
        MFBuiltInObjectTypeDocumentCollection = 9
    End Enum

    Public Enum MFBuiltInPropertyDef
        MFBuiltInPropertyDefNameOrTitle = 0
        MFBuiltInPropertyDefCreated = 20
        MFBuiltInPropertyDefLastModified = 21
        MFBuiltInPropertyDefSingleFileObject = 22
        MFBuiltInPropertyDefCreatedBy = 25
        MFBuiltInPropertyDefClass = 100
    End Enum

    Public Enum MFDataType
        MFDatatypeUninitialized = 0
        MFDatatypeText = 1
        MFDatatypeInteger = 2
        MFDatatypeFloating = 3
        MFDatatypeDate = 5
        MFDatatypeTime = 6
        MFDatatypeTimestamp = 7
        MFDatatypeBoolean = 8
        MFDatatypeLookup = 9
        MFDatatypeMultiSelectLookup = 10
        MFDatatypeInteger64 = 11
        MFDatatypeFILETIME = 12
        MFDatatypeMultiLineText = 13
    End Enum

    Public Enum MFConditionType
        MFConditionTypeEqual = 1
        MFConditionTypeContains = 7
        MFConditionTypeMatchesWildcardPattern = 11
    End Enum

    Public Enum MFStatusType
        MFStatusTypeCheckedOut = 0
        MFStatusTypeCheckedOutTo = 1
        MFStatusTypeObjectID = 3
        MFStatusTypeObjectVersionID = 4
        MFStatusTypeDeleted = 5
        MFStatusTypeObjectTypeID = 6
        MFStatusTypeIsLatestCheckedInVersion = 7
        MFStatusTypeLatestOrSpecific = 9
    End Enum

    Public Enum MFExpressionType
        MFExpressionTypeUninitialized = 0
        MFExpressionTypePropertyValue = 1
        MFExpressionTypeStatusValue = 3
        MFExpressionTypeTypedValue = 5
        MFExpressionTypeAnyField = 6
    End Enum

    Public Enum MFDataFunction
        ''' <summary>
        ''' Only MFDataFunctionNoFunction exists in this stub, while the real MFDataFunction also
        ''' has date functions. Code using any other member will not compile against it.
        ''' </summary>
        MFDataFunctionNoFunction = 0
    End Enum

    Public Enum MFParentChildBehavior
        MFParentChildBehaviorNone = 0
    End Enum

    <Flags> Public Enum MFFullTextSearchFlags
        MFFullTextSearchFlagsNone = 0
        MFFullTextSearchFlagsStemming = 4
        MFFullTextSearchFlagsTypeAllWords = 131072
        MFFullTextSearchFlagsLookInMetaData = 268435456
        MFFullTextSearchFlagsLookInFileData = 536870912
    End Enum

    <Flags> Public Enum MFSearchFlags
        ''' <summary>
        ''' Only MFSearchFlagNone exists in this stub, while the real MFSearchFlags has further
        ''' flags. Code setting one of them will not compile against it.
        ''' </summary>
        MFSearchFlagNone = 0
    End Enum

    Public Enum MFRelationshipsMode
        MFRelationshipsModeFromThisObject = 1
        MFRelationshipsModeToThisObject = 2
        MFRelationshipsModeAll = 3
    End Enum

    Public Enum MFUpdateType
        MFUpdateTypeNone = 0
        MFUpdateTypeNormal = 0
        MFUpdateTypeServerAuto = 1
    End Enum

    Public Enum MFExternalDBRefreshType
        MFExternalDBRefreshTypeNone = 0
        MFExternalDBRefreshTypeQuick = 1
        MFExternalDBRefreshTypeFull = 2
    End Enum

    Public Enum MFObjectTypeAccess
        MFObjectTypeAccessNone = 0
        MFObjectTypeAccessAdd = 2
        MFObjectTypeAccessCreate = 2
    End Enum

    Public Enum MFPropertyDefAccess
        MFPropertyDefAccessNone = 0
        MFPropertyDefAccessEdit = 2
    End Enum

    Public Enum MFValueListItemPropertyDef
        MFValueListItemPropertyDefID = 1
        MFValueListItemPropertyDefName = 2
        MFValueListItemPropertyDefOwner = 3
        MFValueListItemPropertyDefDeleted = 5
    End Enum

    Public Enum MFViewCategory
        MFViewCategoryNormal = 0
    End Enum

    Public Enum MFViewType
        MFViewTypeListing = 0
        MFViewTypeFolder = 1
    End Enum

    Public Enum MFContentType
        MFContentTypeGeneric = 0
        MFContentTypeEMail = 1
        MFContentTypeHyperlink = 2
    End Enum

    Public Enum MFExpandValueFlags
        MFExpandValueFlagNone = 0
    End Enum

    Public Enum MFAutomaticValueType
        MFAutomaticValueTypeNone = 0
        MFAutomaticValueTypeCalculatedWithPlaceholders = 1
        MFAutomaticValueTypeAutoNumberSimple = 3
    End Enum

    Public Interface ITypedValue
        Function CompareTo(TypedValue As ITypedValue) As Integer
    End Interface

    Public Interface IPropertyValue
        Property TypedValue As TypedValue
    End Interface

    Public Interface IObjectComparer
        Function Compare(Left As ObjectVersion, Right As ObjectVersion) As Integer
    End Interface

    Public Interface IObjectFileComparer
        Function Compare(Left As ObjectFile, Right As ObjectFile) As Integer
    End Interface

    Public Interface IVaultObjectOperations
        Function GetObjectInfo(ObjVer As ObjVer, Optional LatestVersion As Boolean = False, Optional UpdateFromServer As Boolean = False) As ObjectVersion
    End Interface

    Public Interface IVaultObjectPropertyOperations
        Function GetProperties(ObjVer As ObjVer, Optional UpdateFromServer As Boolean = False) As PropertyValues
        Function GetPropertiesForDisplay(ObjVer As ObjVer, Optional UpdateFromServer As Boolean = False) As PropertyValuesForDisplay
    End Interface

    ''' <summary>Never used by callers beyond being passed as Nothing.</summary>
    Public Class DataFunctionCall
    End Class

End Namespace
