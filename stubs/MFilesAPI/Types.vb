' Stand-in for the document server's COM API (namespace MFilesAPI): values, collections and the
' data objects the server hands out. Collections are 1-based; Add(-1, x) appends, Add(n, x) inserts
' at position n counted from 0 (so Add(0, x) puts x first).
Imports System.Globalization
Imports System.IO

Namespace MFilesAPI

    Public Class MFList(Of T)
        Implements IEnumerable(Of T)
        Friend L As New List(Of T)
        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Integer) As T
            Get
                Return L(Index - 1)
            End Get
        End Property
        Public Sub Add(Index As Integer, Item As T)
            If Index < 0 OrElse Index >= L.Count Then L.Add(Item) Else L.Insert(Index, Item)
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return L.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.GetEnumerator()
        End Function
        Friend Sub New()
        End Sub
        Friend Sub New(items As IEnumerable(Of T))
            L.AddRange(items)
        End Sub
    End Class

    Public Class VaultsOnServer : Inherits MFList(Of VaultOnServer) : End Class
    Public Class ObjTypes : Inherits MFList(Of ObjType) : End Class
    Public Class IDs : Inherits MFList(Of Integer) : End Class
    Public Class ObjectClasses : Inherits MFList(Of ObjectClass) : End Class
    Public Class ClassGroups : Inherits MFList(Of ClassGroup) : End Class
    Public Class ValueListItems : Inherits MFList(Of ValueListItem) : End Class
    Public Class ValueListItemSearchResults : Inherits MFList(Of ValueListItem) : End Class
    Public Class States : Inherits MFList(Of State) : End Class
    Public Class NamedACLs : Inherits MFList(Of NamedACL) : End Class
    Public Class KeyNamePairs : Inherits MFList(Of KeyNamePair) : End Class
    Public Class ExpressionExs : Inherits MFList(Of ExpressionEx) : End Class
    Public Class Views : Inherits MFList(Of View) : End Class
    Public Class TraditionalFolders : Inherits MFList(Of TraditionalFolder) : End Class
    Public Class PropertyDefs : Inherits MFList(Of PropertyDef) : End Class
    Public Class PropertyValuesForDisplay : Inherits MFList(Of PropertyValueForDisplay) : End Class
    Public Class PropertyValuesOfMultipleObjects : Inherits MFList(Of PropertyValues) : End Class
    Public Class VersionComments : Inherits MFList(Of VersionComment) : End Class
    Public Class ObjVers : Inherits MFList(Of ObjVer) : End Class
    Public Class SourceObjectFiles : Inherits MFList(Of String)
        Public Sub New()
        End Sub
    End Class

    Public Class AssociatedPropertyDefs : Inherits MFList(Of AssociatedPropertyDef)
        Public Sub New()
        End Sub
    End Class

    Public Class SearchConditions : Inherits MFList(Of SearchCondition)
        Public Sub New()
        End Sub
        Public Function Clone() As SearchConditions
            Dim c As New SearchConditions
            c.L.AddRange(L)
            Return c
        End Function
    End Class

    Public Class PropertyValues : Inherits MFList(Of PropertyValue)
        Public Sub New()
        End Sub
        Public Function SearchForProperty(PropertyDef As Integer) As PropertyValue
            Dim p = L.FirstOrDefault(Function(x) x.PropertyDef = PropertyDef)
            If p Is Nothing Then Throw New Runtime.InteropServices.COMException("Property " & PropertyDef & " not found.", &H8004000B)
            Return p
        End Function
    End Class

    Public Class ObjectVersions : Inherits MFList(Of ObjectVersion)
        Public Sub Sort(ObjectComparer As IObjectComparer)
            L = L.OrderBy(Function(x) x, Comparer(Of ObjectVersion).Create(AddressOf ObjectComparer.Compare)).ToList()
        End Sub
        Public Function GetAsObjVers() As ObjVers
            Return New ObjVers With {.L = L.Select(Function(v) v.ObjVer).ToList()}
        End Function
    End Class

    Public Class ObjectFiles : Inherits MFList(Of ObjectFile)
        Public Sub Sort(ObjectFileComparer As IObjectFileComparer)
            L = L.OrderBy(Function(x) x, Comparer(Of ObjectFile).Create(AddressOf ObjectFileComparer.Compare)).ToList()
        End Sub
    End Class

    Public Class FolderNameListing : Inherits MFList(Of TypedValue)
        Public Sub SortWithExpression(Expression As Expression)
            L = L.OrderBy(Function(t) t.GetValueAsTextWithExpression(Expression), StringComparer.CurrentCultureIgnoreCase).ToList()
        End Sub
    End Class

    ' ---------------------------------------------------------------- identities

    Public Class ObjID
        Public Property Type As Integer
        Public Property ID As Integer
    End Class

    Public Class ObjVer
        Public Property Type As Integer
        Public Property ID As Integer
        Public Property Version As Integer
        Public ReadOnly Property ObjID As ObjID
            Get
                Return New ObjID With {.Type = Type, .ID = ID}
            End Get
        End Property
        Public Sub SetIDs(ObjType As Integer, ID As Integer, Version As Integer)
            Me.Type = ObjType : Me.ID = ID : Me.Version = Version
        End Sub
        Public Function Clone() As ObjVer
            Return New ObjVer With {.Type = Type, .ID = ID, .Version = Version}
        End Function
        Public Function Serialize() As Byte()
            Return Text.Encoding.ASCII.GetBytes(Type & "," & ID & "," & Version)
        End Function
        Public Sub Unserialize(Bytes As Object)
            Dim p = Text.Encoding.ASCII.GetString(CType(Bytes, Byte())).Split(","c)
            SetIDs(CInt(p(0)), CInt(p(1)), CInt(p(2)))
        End Sub
    End Class

    Public Class ObjVerClass : Inherits ObjVer : End Class

    Public Class FileVer
        Public Property ID As Integer = -1
        Public Property Version As Integer = -1
    End Class

    ' ---------------------------------------------------------------- values

    Public Class TypedValue
        Implements ITypedValue
        Private m_type As MFDataType
        Private m_value As Object ' Nothing = NULL; lookups hold an Object(rows, 3) array

        Public ReadOnly Property DataType As MFDataType
            Get
                Return m_type
            End Get
        End Property

        Public Property Value As Object
            Get
                Return m_value
            End Get
            Set(v As Object)
                SetValue(m_type, v)
            End Set
        End Property

        Public Function IsNULL() As Boolean
            Return m_value Is Nothing
        End Function

        Public Sub SetValueToNULL(DataType As MFDataType)
            m_type = DataType : m_value = Nothing
        End Sub

        Public Sub SetValue(DataType As MFDataType, Value As Object)
            m_type = DataType
            m_value = Nothing
            If Value Is Nothing OrElse IsDBNull(Value) Then Return
            Select Case DataType
                Case MFDataType.MFDatatypeLookup, MFDataType.MFDatatypeMultiSelectLookup
                    Dim rows As New List(Of Object())
                    Dim a = TryCast(Value, Array)
                    If a Is Nothing Then
                        rows.Add({CInt(Value), "", -1, False})
                    ElseIf a.Rank = 2 Then
                        For r = 0 To a.GetUpperBound(0)
                            rows.Add({CInt(a.GetValue(r, 0)), CStr(a.GetValue(r, 1)), CInt(a.GetValue(r, 2)), CBool(a.GetValue(r, 3))})
                        Next
                    ElseIf DataType = MFDataType.MFDatatypeLookup AndAlso a.Length = 4 Then
                        rows.Add({CInt(a.GetValue(0)), CStr(a.GetValue(1)), CInt(a.GetValue(2)), CBool(a.GetValue(3))})
                    Else
                        For Each o In a
                            rows.Add({CInt(o), "", -1, False})
                        Next
                    End If
                    SetRows(rows)
                Case MFDataType.MFDatatypeInteger : m_value = CInt(Value)
                Case MFDataType.MFDatatypeInteger64, MFDataType.MFDatatypeFILETIME : m_value = CLng(Value)
                Case MFDataType.MFDatatypeFloating : m_value = CDbl(Value)
                Case MFDataType.MFDatatypeBoolean : m_value = CBool(Value)
                Case MFDataType.MFDatatypeDate : m_value = CDate(Value).Date
                Case MFDataType.MFDatatypeTimestamp : m_value = New Date(CDate(Value).Ticks - CDate(Value).Ticks Mod TimeSpan.TicksPerSecond)
                Case MFDataType.MFDatatypeTime : m_value = Date.MinValue.Add(CDate(Value).TimeOfDay)
                Case Else : m_value = CStr(Value)
            End Select
        End Sub

        Friend Sub SetRows(rows As List(Of Object()))
            If rows.Count = 0 Then m_value = Nothing : Return
            Dim arr(rows.Count - 1, 3) As Object
            For r = 0 To rows.Count - 1
                For c = 0 To 3
                    arr(r, c) = rows(r)(c)
                Next
            Next
            m_value = arr
        End Sub

        ''' <summary>Item ids of a lookup value (empty when NULL or not a lookup).</summary>
        Friend Function LookupIDs() As List(Of Integer)
            Dim ids As New List(Of Integer)
            Dim a = TryCast(m_value, Object(,))
            If a IsNot Nothing Then
                For r = 0 To a.GetUpperBound(0)
                    ids.Add(CInt(a(r, 0)))
                Next
            End If
            Return ids
        End Function

        Friend ReadOnly Property IsLookup As Boolean
            Get
                Return m_type = MFDataType.MFDatatypeLookup OrElse m_type = MFDataType.MFDatatypeMultiSelectLookup
            End Get
        End Property

        Public ReadOnly Property DisplayValue As String
            Get
                ' Dates, times and timestamps are written in fixed invariant patterns while floats
                ' follow the current culture, and booleans are always Yes or No; the M-Files API
                ' formats these values by locale.
                If m_value Is Nothing Then Return ""
                Dim inv = CultureInfo.InvariantCulture
                Select Case m_type
                    Case MFDataType.MFDatatypeLookup, MFDataType.MFDatatypeMultiSelectLookup
                        Dim a = CType(m_value, Object(,))
                        Dim names As New List(Of String)
                        For r = 0 To a.GetUpperBound(0)
                            names.Add(CStr(a(r, 1)))
                        Next
                        Return String.Join("; ", names)
                    Case MFDataType.MFDatatypeBoolean : Return If(CBool(m_value), "Yes", "No")
                    Case MFDataType.MFDatatypeDate : Return CDate(m_value).ToString("M/d/yyyy", inv)
                    Case MFDataType.MFDatatypeTime : Return CDate(m_value).ToString("HH:mm:ss", inv)
                    Case MFDataType.MFDatatypeTimestamp : Return CDate(m_value).ToString("M/d/yyyy HH:mm:ss", inv)
                    Case MFDataType.MFDatatypeFloating : Return CDbl(m_value).ToString(CultureInfo.CurrentCulture)
                    Case Else : Return Convert.ToString(m_value, inv)
                End Select
            End Get
        End Property

        Public Function GetValueAsTextWithExpression(Expression As Expression, Optional ExpandValueFlags As MFExpandValueFlags = MFExpandValueFlags.MFExpandValueFlagNone) As String
            ' Both the expression and the expand flags are ignored here and the plain DisplayValue
            ' comes back, whereas the M-Files API formats the value through the expression, for
            ' example applying its data function.
            Return DisplayValue
        End Function

        Public Function Clone() As TypedValue
            Dim t As New TypedValue With {.m_type = m_type, .m_value = m_value}
            If TypeOf m_value Is Array Then t.m_value = CType(m_value, Array).Clone()
            Return t
        End Function

        Public Function CompareTo(TypedValue As ITypedValue) As Integer Implements ITypedValue.CompareTo
            Dim o = CType(TypedValue, TypedValue)
            Dim mine = If(TypeOf m_value Is String AndAlso CStr(m_value) = "", Nothing, m_value), other = If(TypeOf o.m_value Is String AndAlso CStr(o.m_value) = "", Nothing, o.m_value)
            If mine Is Nothing OrElse other Is Nothing Then Return If(mine Is Nothing, 0, 1) - If(other Is Nothing, 0, 1)
            If IsLookup AndAlso o.IsLookup Then
                If LookupIDs.SequenceEqual(o.LookupIDs) Then Return 0
                Return String.Compare(DisplayValue, o.DisplayValue, StringComparison.CurrentCultureIgnoreCase)
            End If
            If TypeOf m_value Is String OrElse TypeOf o.m_value Is String Then
                Return String.Compare(CStr(m_value), CStr(o.m_value), StringComparison.CurrentCultureIgnoreCase)
            End If
            Return Comparer.Default.Compare(m_value, Convert.ChangeType(o.m_value, m_value.GetType()))
        End Function

        Public Function Serialize() As Byte()
            ' The layout written here (type, a has-value flag, then rows, ticks or invariant text)
            ' is this stub's own, so only bytes made by this Serialize can be read back by
            ' Unserialize below.
            Dim ms As New MemoryStream
            Dim w As New BinaryWriter(ms)
            w.Write(CInt(m_type))
            w.Write(m_value IsNot Nothing)
            If m_value IsNot Nothing Then
                If IsLookup Then
                    Dim a = CType(m_value, Object(,))
                    w.Write(a.GetLength(0))
                    For r = 0 To a.GetUpperBound(0)
                        w.Write(CInt(a(r, 0))) : w.Write(CStr(a(r, 1))) : w.Write(CInt(a(r, 2))) : w.Write(CBool(a(r, 3)))
                    Next
                ElseIf TypeOf m_value Is Date Then
                    w.Write(CDate(m_value).Ticks)
                Else
                    w.Write(Convert.ToString(m_value, CultureInfo.InvariantCulture))
                End If
            End If
            Return ms.ToArray()
        End Function

        Public Sub Unserialize(Bytes As Object, Optional ReadFromOldSerializingFormat As Boolean = False)
            ' ReadFromOldSerializingFormat is ignored; every call reads the layout written by this
            ' stub's Serialize, unlike the M-Files API, where the flag selects an older format.
            Dim r As New BinaryReader(New MemoryStream(CType(Bytes, Byte())))
            m_type = CType(r.ReadInt32(), MFDataType)
            m_value = Nothing
            If Not r.ReadBoolean() Then Return
            Select Case m_type
                Case MFDataType.MFDatatypeLookup, MFDataType.MFDatatypeMultiSelectLookup
                    Dim rows As New List(Of Object())
                    For i = 1 To r.ReadInt32()
                        rows.Add({r.ReadInt32(), r.ReadString(), r.ReadInt32(), r.ReadBoolean()})
                    Next
                    SetRows(rows)
                Case MFDataType.MFDatatypeDate, MFDataType.MFDatatypeTime, MFDataType.MFDatatypeTimestamp
                    m_value = New Date(r.ReadInt64())
                Case MFDataType.MFDatatypeFloating
                    m_value = Double.Parse(r.ReadString(), CultureInfo.InvariantCulture)
                Case Else
                    SetValue(m_type, r.ReadString())
            End Select
        End Sub
    End Class

    Public Class TypedValueClass : Inherits TypedValue : End Class

    Public Class PropertyValue
        Implements IPropertyValue
        Public Property PropertyDef As Integer
        Public Property TypedValue As TypedValue = New TypedValue Implements IPropertyValue.TypedValue
        Public Function GetValueAsText(Localized As Boolean, NULLAsEmptyString As Boolean, EmptyLookupDisplayValuesAsHidden As Boolean, LongDateFormat As Boolean, NoSeconds As Boolean, NumericValueAsKilobytes As Boolean) As String
            ' All six formatting flags are ignored and the display text is returned as is, unlike
            ' the M-Files API, which applies them when producing the text.
            Return TypedValue.DisplayValue
        End Function
        Friend Function Clone() As PropertyValue
            Return New PropertyValue With {.PropertyDef = PropertyDef, .TypedValue = TypedValue.Clone()}
        End Function
    End Class

    Public Class PropertyValueForDisplay
        Public Property PropertyDef As Integer
        Public Property PropertyDefName As String
        Public Property DisplayValue As String
        Public Property DataType As MFDataType
        Public Property ContentType As MFContentType
        Public Property PropertyValue As PropertyValue
    End Class

    Public Class ObjectVersionWorkflowState
        Public ReadOnly Property Workflow As New PropertyValue With {.PropertyDef = 38}
        Public ReadOnly Property State As New PropertyValue With {.PropertyDef = 39}
        Public ReadOnly Property VersionComment As New PropertyValue With {.PropertyDef = 33}
        Public Sub New()
            Workflow.TypedValue.SetValueToNULL(MFDataType.MFDatatypeLookup)
            State.TypedValue.SetValueToNULL(MFDataType.MFDatatypeLookup)
            VersionComment.TypedValue.SetValueToNULL(MFDataType.MFDatatypeMultiLineText)
        End Sub
    End Class

    Public Class VersionComment
        Public Property VersionComment As PropertyValue
        Public Property LastModifiedBy As PropertyValue
        Public Property StatusChanged As PropertyValue
    End Class

    ' ---------------------------------------------------------------- search conditions

    Public Class Expression
        Friend Kind As MFExpressionType
        Friend PropertyDef As Integer
        Friend StatusType As MFStatusType
        Friend ValueList As Integer
        Friend FullTextFlags As MFFullTextSearchFlags

        Public ReadOnly Property Type As MFExpressionType
            Get
                Return Kind
            End Get
        End Property
        Public Property DataPropertyValuePropertyDef As Integer
            Get
                Return PropertyDef
            End Get
            Set(v As Integer)
                Kind = MFExpressionType.MFExpressionTypePropertyValue : PropertyDef = v
            End Set
        End Property
        Public Property DataStatusValueType As MFStatusType
            Get
                Return StatusType
            End Get
            Set(v As MFStatusType)
                Kind = MFExpressionType.MFExpressionTypeStatusValue : StatusType = v
            End Set
        End Property
        Public Property DataStatusValueDataFunction As MFDataFunction
        Public Property DataTypedValueValueList As Integer
            Get
                Return ValueList
            End Get
            Set(v As Integer)
                Kind = MFExpressionType.MFExpressionTypeTypedValue : ValueList = v
            End Set
        End Property
        Public Property DataTypedValueDatatype As MFDataType
        Public Sub SetAnyFieldExpression(FullTextSearchFlags As MFFullTextSearchFlags)
            Kind = MFExpressionType.MFExpressionTypeAnyField : FullTextFlags = FullTextSearchFlags
        End Sub
        Public Sub SetPropertyValueExpression(PropertyDef As Integer, ParentChildBehavior As MFParentChildBehavior, Optional DataFunctionCall As DataFunctionCall = Nothing)
            ' ParentChildBehavior and DataFunctionCall are dropped; only the property definition
            ' is stored, whereas the M-Files API keeps both on the expression.
            DataPropertyValuePropertyDef = PropertyDef
        End Sub
        Public Sub SetValueListItemExpression(PropertyDef As MFValueListItemPropertyDef, ParentChildBehavior As MFParentChildBehavior, Optional DataFunctionCall As DataFunctionCall = Nothing)
            ' The behavior and data function call are dropped here too, which the M-Files API
            ' keeps.
            DataPropertyValuePropertyDef = PropertyDef
        End Sub
    End Class

    Public Class SearchCondition
        Public Property Expression As Expression = New Expression
        Public Property ConditionType As MFConditionType = MFConditionType.MFConditionTypeEqual
        Public Property TypedValue As TypedValue = New TypedValue
    End Class

    Public Class ExpressionEx
        Public Property Expression As Expression
        Public Property Conditions As SearchConditions = New SearchConditions
        Public Property FilterLevel As Integer
    End Class

    ' ---------------------------------------------------------------- structure objects

    Public Class AccessControlList
        ''' <summary>Ids of the users who may edit; Nothing means everyone.</summary>
        Friend Editors As List(Of Integer)
        Friend NamedACLID As Integer
        ''' <summary>
        ''' Only editor ids and a named ACL id are kept, so equality compares editor sets ignoring
        ''' order, with Nothing equal only to Nothing; the M-Files API's ACL carries full permission
        ''' components that this comparison does not model.
        ''' </summary>
        Public Function EqualTo(AccessControlList As AccessControlList) As Boolean
            If AccessControlList Is Nothing Then Return False
            If Editors Is Nothing OrElse AccessControlList.Editors Is Nothing Then Return Editors Is AccessControlList.Editors
            Return Editors.OrderBy(Function(i) i).SequenceEqual(AccessControlList.Editors.OrderBy(Function(i) i))
        End Function
        Friend Function Allows(user As Integer) As Boolean
            Return Editors Is Nothing OrElse Editors.Contains(user)
        End Function
    End Class

    Public Class NamedACL
        Public Property ID As Integer
        Public Property Name As String
        Public Property AccessControlList As AccessControlList
    End Class

    Public Class ObjectVersionPermissions
        Public Property CustomACL As Boolean
        Public Property NamedACL As NamedACL
        Public Property AccessControlList As AccessControlList
    End Class

    Public Class KeyNamePair
        Public Property Key As Integer
        Public Property Name As String
    End Class

    Public Class OwnerPropertyDef
        Public Property ID As Integer
        Public Property IsRelationFiltering As Boolean
    End Class

    Public Class PropertyDef
        Public Property ID As Integer
        Public Property Name As String
        Public Property DataType As MFDataType
        Public Property BasedOnValueList As Boolean
        Public Property ValueList As Integer
        Public Property UpdateType As MFUpdateType
        Public Property OwnerPropertyDef As New OwnerPropertyDef
        Public Property AccessControlList As AccessControlList = New AccessControlList
        Public Property AutomaticValueType As MFAutomaticValueType
        Public Property AutomaticValue As String = ""
        Friend ContentType As MFContentType
    End Class

    Public Class ObjType
        Public Property ID As Integer
        Public Property NameSingular As String
        Friend NamePlural As String
        Public Property RealObjectType As Boolean
        Public Property Hierarchical As Boolean
        Public Property HasOwnerType As Boolean
        Public Property OwnerType As Integer
        Public Property OwnerPropertyDef As Integer
        Public Property CanHaveFiles As Boolean
        Public Property AllowAdding As Boolean = True
        Public Property AccessControlList As AccessControlList = New AccessControlList
        Public Property ReadOnlyPropertiesDuringInsert As New IDs
        Public Property ReadOnlyPropertiesDuringUpdate As New IDs
        Friend IconColor, Builtin As String
        Friend Items As New List(Of ValueListItem)
        Public Function GetIconAsPNG(Width As Integer, Height As Integer) As Byte()
            Return MakeIcon(IconColor, Width, Height)
        End Function
    End Class

    Public Class AssociatedPropertyDef
        Public Property PropertyDef As Integer
        Public Property Required As Boolean
    End Class

    Public Class ObjectClass
        Public Property ID As Integer
        Public Property Name As String
        Public Property NamePropertyDef As Integer
        Public Property AssociatedPropertyDefs As New AssociatedPropertyDefs
        Public Property ACLForObjects As AccessControlList
        Public Property Workflow As Integer
        Friend ObjectType As Integer
        Friend Function Copy() As ObjectClass
            Dim c = CType(MemberwiseClone(), ObjectClass)
            c.AssociatedPropertyDefs = New AssociatedPropertyDefs
            For Each a In AssociatedPropertyDefs
                c.AssociatedPropertyDefs.Add(-1, New AssociatedPropertyDef With {.PropertyDef = a.PropertyDef, .Required = a.Required})
            Next
            Return c
        End Function
    End Class

    Public Class ClassGroup
        Public Property Name As String
        Public Property Members As New IDs
        Friend ObjectType As Integer
    End Class

    Public Class ValueListItem
        Public Property ID As Integer
        Public Property Name As String
        Public Property ValueListID As Integer
        Public Property HasOwner As Boolean
        Public Property HasParent As Boolean
        Public Property OwnerID As Integer
        Public Property ACLForObjects As AccessControlList
        Friend Deleted As Boolean
        Friend Obj As ObjRec
    End Class

    Public Class State
        Public Property ID As Integer
        Public Property Name As String
        Public Property Selectable As Boolean
    End Class

    Public Class View
        Public Property ID As Integer
        Public Property Name As String
        Public Property Common As Boolean = True
        Public Property Visible As Boolean = True
        Public Property ViewType As MFViewType
        Public Property SearchFlags As MFSearchFlags
        Public Property SearchConditions As New SearchConditions
        Public Property Levels As New ExpressionExs
        Public Property HasParent As Boolean
        Public Property Parent As Integer
        Friend Owner As Integer
    End Class

    Public Class TraditionalFolder
        Public Property ID As Integer
        Public Property Name As String
        Public Property HasChildren As Boolean
    End Class

    Public Class TraditionalFolderContents
        Public Property TraditionalFolders As New TraditionalFolders
        Public Property ObjectVersions As New ObjectVersions
    End Class

    ' ---------------------------------------------------------------- objects and files

    Public Class ObjectFile
        Public Property ID As Integer
        Public Property Version As Integer
        Public Property Title As String
        Public Property Extension As String
        Public Property LogicalSize As Long
        Public Property ChangeTimeUtc As Date
        Public ReadOnly Property FileVer As FileVer
            Get
                Return New FileVer With {.ID = ID, .Version = Version}
            End Get
        End Property
    End Class

    Public Class ObjectVersion
        Public ReadOnly Property ObjVer As New ObjVer
        Public Property Title As String = ""
        Public Property DisplayID As String = ""
        Public Property SingleFile As Boolean
        Public Property Files As New ObjectFiles
        Public ReadOnly Property FilesCount As Integer
            Get
                Return Files.Count
            End Get
        End Property
        Public Property CheckedOutTo As Integer
        Public Property CheckedOutToUserName As String = ""
        Public Property CheckedOutToHostName As String = ""
        Public Property CheckedOutVersion As Integer
        Public Property LatestCheckedInVersion As Integer
        Public Property ObjectCheckedOut As Boolean
        Public Property ObjectCheckedOutToThisUser As Boolean
        Public Property ThisVersionCheckedOut As Boolean
        Public Property ThisVersionLatestToThisUser As Boolean
        Public Property LatestCheckedInVersionOrCheckedOutVersion As Boolean
        Public Property HasRelationshipsFromThis As Boolean
        Public Property HasRelationshipsToThis As Boolean
    End Class

    Public Class ObjectVersionAndProperties
        Public Property VersionData As ObjectVersion
        Public Property Properties As PropertyValues
        Public ReadOnly Property ObjVer As ObjVer
            Get
                Return VersionData.ObjVer
            End Get
        End Property
    End Class

    Public Class ObjectSearchResults
        Public Property MoreResults As Boolean
        Public Property ObjectVersions As New ObjectVersions
    End Class

    Public Class XMLSearchResult
        Public Property SearchResult As String
    End Class

    Public Class FileDownloadSession
        Public Property DownloadID As Integer
        Public Property FileSize As Long
    End Class

End Namespace
