' Provides shared sorting support for document listings and a case-insensitive comparer for list
' items. The abstract listing comparer stores the sort column, direction, session and listing
' condition when it is built. It then asks the helper for the view's visible property columns and
' whether size and state are shown. From that it numbers the columns in order: title, version, the
' dynamic property columns, then size and status when present. Derived classes get null-aware
' typed comparison, lookup of a dynamic column's property value and file size text. The list item
' comparer orders ListItems by their text, ignoring case.
Option Strict Off

Imports MFilesAPI
Imports System.Web.UI.WebControls

Public MustInherit Class CMFListingComparer
    ''' <summary>
    ''' Sort column index in the layout the constructor numbers; -1 until it is set.
    ''' </summary>
    Private m_iColumn As Integer = -1
    Private m_oSession As Web.SessionState.HttpSessionState
    Private m_arrDynamicColumns() As Long
    Private m_oObjectProperties As ObjectProperties
    Private m_oCaseInsensitiveComparer As New Collections.CaseInsensitiveComparer
    Private m_bDescending As Boolean
    Private m_oListingCondition As CMFListingCondition
    ''' <summary>
    ''' Indexes of the size and status columns, left at -1 when the view hides them.
    ''' </summary>
    Private m_iColumnSize As Integer = -1
    Private m_iColumnStatus As Integer = -1

    ''' <summary>
    ''' Fixed column positions; dynamic property columns always start at index 2.
    ''' </summary>
    Public Shared COLUMN_TITLE As Integer = 0
    Public Shared COLUMN_VERSION As Integer = 1
    Public Shared COLUMN_FIRST_DYNAMIC As Integer = 2

    Public Sub New(ByVal iColumn As Integer, ByVal bDescending As Boolean, _
        ByRef oSession As Web.SessionState.HttpSessionState, _
        ByRef oObjectProperties As ObjectProperties, _
        ByRef oListingCondition As CMFListingCondition)
        Dim iNextColumn As Integer

        Me.m_iColumn = iColumn
        Me.m_oSession = oSession
        Me.m_oObjectProperties = oObjectProperties
        Me.m_bDescending = bDescending
        Me.m_oListingCondition = oListingCondition

        ' The listing condition must already be stored at this point, because VisibleColumns,
        ' ShowSize and ShowState all read its view through Me.ListingCondition.
        Me.m_arrDynamicColumns = Me.VisibleColumns

        ' Size and status columns follow the dynamic ones. Example: with three visible property
        ' columns and both extras shown, size is 5 and status is 6; with size hidden, status
        ' becomes 5.
        iNextColumn = COLUMN_FIRST_DYNAMIC + Me.m_arrDynamicColumns.Length
        If Me.ShowSize Then
            Me.m_iColumnSize = iNextColumn
            iNextColumn += 1
        End If
        If Me.ShowState Then
            Me.m_iColumnStatus = iNextColumn
            iNextColumn += 1
        End If
    End Sub

    Protected Function CaseInsensitiveComparison(ByRef szLeft As String, ByRef szRight As String) As Integer
        CaseInsensitiveComparison = Me.m_oCaseInsensitiveComparer.Compare(szLeft, szRight)
    End Function

    Protected ReadOnly Property Column() As Integer
        Get
            Column = Me.m_iColumn
        End Get
    End Property

    ''' <summary>
    ''' Nothing sorts before any value. Strings compare case-insensitively using the current
    ''' culture, Long and Integer compare numerically, and ITypedValue pairs use CompareTo. Pairs of
    ''' differing types, such as a Long against an Integer, match no branch and compare equal. The
    ''' sort direction is not applied here.
    ''' </summary>
    Protected Function CompareProtected(ByRef oLeftObject As Object, ByRef oRightObject As Object) As Integer
        Dim iResult As Integer = 0
        If IsNothing(oLeftObject) And IsNothing(oRightObject) Then
            iResult = 0
        ElseIf IsNothing(oLeftObject) Then
            iResult = -1
        ElseIf IsNothing(oRightObject) Then
            iResult = 1

        ElseIf TypeOf (oLeftObject) Is String And TypeOf (oRightObject) Is String Then
            iResult = Me.CaseInsensitiveComparison(CStr(oLeftObject), CStr(oRightObject))

        ElseIf TypeOf (oLeftObject) Is Long And TypeOf (oRightObject) Is Long Then
            Dim lLeft As Long
            Dim lRight As Long
            lLeft = oLeftObject
            lRight = oRightObject
            If lLeft < lRight Then
                iResult = -1
            ElseIf lLeft > lRight Then
                iResult = 1
            Else
                iResult = 0
            End If

        ElseIf TypeOf (oLeftObject) Is Integer And TypeOf (oRightObject) Is Integer Then
            Dim iLeft As Integer
            Dim iRight As Integer
            iLeft = oLeftObject
            iRight = oRightObject
            If iLeft < iRight Then
                iResult = -1
            ElseIf iLeft > iRight Then
                iResult = 1
            Else
                iResult = 0
            End If

        ElseIf TypeOf oLeftObject Is ITypedValue And TypeOf oRightObject Is ITypedValue Then
            Dim oTValueLeft As ITypedValue
            Dim oTValueRight As ITypedValue
            oTValueLeft = oLeftObject
            oTValueRight = oRightObject

            iResult = oTValueLeft.CompareTo(oTValueRight)
        End If
        CompareProtected = iResult
    End Function

    Protected ReadOnly Property IsDescending() As Boolean
        Get
            IsDescending = Me.m_bDescending
        End Get
    End Property

    Protected Function GetFormattedFileSize(ByVal oFile As ObjectFile) As String
        Dim szResult As String

        szResult = ""
        ' The division is floating-point and CLng rounds to the nearest whole number with ties to
        ' even, so 1536 bytes gives 2 KB and 2560 bytes also gives 2 KB.
        szResult = CStr(CLng(oFile.LogicalSize / 1024))
        Dim iIndex As Integer = 0
        Dim szTempSize As String = szResult
        szResult = ""
        ' A space goes before each group of three digits, counted from the end. Example: 1264640
        ' bytes is 1235 and shows "1 235 KB". 123456 shows "123 456".
        For iIndex = Len(szTempSize) - 1 To 0 Step -1
            szResult = szTempSize.Chars(iIndex) & szResult
            ' A space is added once the count of digits taken from the right is a multiple of
            ' three and more digits remain to the left, so no space ever leads the result.
            If (Len(szTempSize) - iIndex) Mod 3 = 0 And iIndex <> 0 Then
                szResult = " " & szResult
            End If
        Next iIndex
        szResult = szResult & " KB"
        GetFormattedFileSize = szResult
    End Function

    Protected Function GetPropertyValueOfDynamicColumn(ByVal iColumn As Integer, ByRef oDocVerData As ObjectVersion) As IPropertyValue
        Dim lPropertyID As Long
        ' Dynamic columns start at index 2, so column 4 reads element 2 of the visible property
        ' IDs; only dynamic column indexes fall inside the array.
        lPropertyID = Me.m_arrDynamicColumns(iColumn - COLUMN_FIRST_DYNAMIC)
        GetPropertyValueOfDynamicColumn = Me.m_oObjectProperties.GetPropertyOfObject(oDocVerData.ObjVer, lPropertyID)

    End Function

    Protected ReadOnly Property ListingCondition() As CMFListingCondition
        Get
            ListingCondition = Me.m_oListingCondition
        End Get
    End Property

    Protected ReadOnly Property SizeColumnIndex() As Integer
        Get
            SizeColumnIndex = Me.m_iColumnSize
        End Get
    End Property

    Protected ReadOnly Property StatusColumnIndex() As Integer
        Get
            StatusColumnIndex = Me.m_iColumnStatus
        End Get
    End Property

    Protected ReadOnly Property Session() As Web.SessionState.HttpSessionState
        Get
            Session = Me.m_oSession
        End Get
    End Property

    ''' <summary>
    ''' Each access calls the helper again with the session and current view; the constructor reads
    ''' these once and keeps the results.
    ''' </summary>
    Protected ReadOnly Property VisibleColumns() As Long()
        Get
            VisibleColumns = Helper.GetVisibleColumns(Me.Session, Me.ListingCondition.View)
        End Get
    End Property

    Protected ReadOnly Property ShowState() As Boolean
        Get
            ShowState = Helper.GetShowState(Me.Session, Me.ListingCondition.View)
        End Get
    End Property

    Protected ReadOnly Property ShowSize() As Boolean
        Get
            ShowSize = Helper.GetShowSize(Me.Session, Me.ListingCondition.View)
        End Get
    End Property

End Class

''' <summary>
''' Orders ListItems by their Text with a case-insensitive, culture-aware String.Compare; the Value
''' is not consulted.
''' </summary>
Public Class CMFListItemComparer
    Inherits Collections.Generic.Comparer(Of ListItem)

    Public Sub New()
    End Sub

    Public Overloads Overrides Function Compare(ByVal x As ListItem, ByVal y As ListItem) As Integer
        Dim szTextLeft, szTextRight As String
        szTextLeft = x.Text
        szTextRight = y.Text

        Compare = String.Compare(szTextLeft, szTextRight, True)
    End Function

End Class
