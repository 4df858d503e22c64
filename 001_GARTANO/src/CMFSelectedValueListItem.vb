' Holds one selected value list item, built either from one row of a lookup TypedValue or from
' explicit values. Both TypedValue constructors chain into the explicit-value constructor, which
' is the only place the fields are set, so the object cannot change once built. The value list ID
' and the hidden flag always come from the caller rather than from the TypedValue.
Imports Microsoft.VisualBasic
Imports MFilesAPI

''' <summary>
''' Provides access to a single value list item.
''' </summary>
''' <remarks></remarks>
Partial Public Class CMFSelectedValueListItem
    Private m_lValueListItemID As Integer
    Private m_bHidden As Boolean
    Private m_lTargetVersion As Integer
    Private m_bDeleted As Boolean
    Private m_szDisplayName As String
    Private m_iValueListID As Integer

    Public Sub New(ByRef oTypedValue As TypedValue, _
        ByVal iValueListID As Integer, _
        ByVal bHidden As Boolean)
        ' This reads row 0.
        Me.New(0, oTypedValue, iValueListID, bHidden)
    End Sub

    ''' <summary>
    ''' Reads row iRow of a lookup value: item ID, display name, target version and deleted flag.
    ''' </summary>
    Public Sub New(ByVal iRow As Integer, ByRef oTypedValue As TypedValue, _
        ByVal iValueListID As Integer, _
        ByVal bHidden As Boolean)
        ' Columns 0 to 3 of the row are converted with CInt, CStr, CInt and CBool before the main
        ' constructor runs, so a cell that cannot be converted throws InvalidCastException and no
        ' object is built.
        Me.New(CInt(oTypedValue.Value(iRow, 0)), CStr(oTypedValue.Value(iRow, 1)), CInt(oTypedValue.Value(iRow, 2)), CBool(oTypedValue.Value(iRow, 3)), iValueListID, bHidden)
    End Sub

    Public Sub New(ByVal lValueListItemID As Integer, ByVal szDisplayName As String, _
        ByVal lTargetVersion As Integer, _
        ByVal bDeleted As Boolean, _
        ByVal iValueListID As Integer, _
        ByVal bHidden As Boolean)

        m_lValueListItemID = lValueListItemID
        m_szDisplayName = szDisplayName
        m_bHidden = bHidden
        m_lTargetVersion = lTargetVersion
        m_bDeleted = bDeleted
        m_iValueListID = iValueListID
        ' The check runs only after every field has been assigned, and Err.Raise throws, so error
        ' 514 stops construction instead of handing back a half-checked object.
        If IsNothing(m_lValueListItemID) Or IsNothing(m_szDisplayName) Or IsNothing(m_lTargetVersion) Or IsNothing(m_bDeleted) Then
            Err.Raise(514, Me, "Null pointer exception.")
        End If
    End Sub

    Public ReadOnly Property Deleted() As Boolean
        Get
            Return m_bDeleted
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String
        Get
            Return m_szDisplayName
        End Get
    End Property

    ''' <summary>
    ''' The ID is stored as an Integer but returned as text, so value list 12 reads as "12".
    ''' </summary>
    Public ReadOnly Property ValueListID() As String
        Get
            Return CStr(m_iValueListID)
        End Get
    End Property

    Public ReadOnly Property Hidden() As Boolean
        Get
            Return m_bHidden
        End Get
    End Property

    Public ReadOnly Property TargetVersion() As Integer
        Get
            Return m_lTargetVersion
        End Get
    End Property

    Public ReadOnly Property ValueListItemID() As Integer
        Get
            Return m_lValueListItemID
        End Get
    End Property

End Class
