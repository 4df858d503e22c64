''' <summary>
''' Holds display options for one view, identified by a view ID where -1 marks the defaults. The
''' options are whether to show object state and size, both on at first, and a list of extra column
''' property IDs. The list object is created once and never replaced: the setter clears it and
''' copies the given items in. As a result, Clone produces an independent list, while callers of the
''' getter edit the stored list directly.
''' </summary>
Public Class ViewSettings
  Public Const DEFAULT_VIEW_SETTINGS As Integer = -1
  Private m_iViewID As Integer = DEFAULT_VIEW_SETTINGS
  Private m_bShowObjectSize As Boolean = True
  Private m_bShowObjectState As Boolean = True
  Private m_listAdditionalVisibleColumns As List(Of Int64) = New List(Of Int64)

  Public Sub New()
    m_iViewID = DEFAULT_VIEW_SETTINGS
  End Sub

  Public Sub New(ByVal iID As Integer)
    m_iViewID = iID
  End Sub

  Public ReadOnly Property ViewID() As Integer
    Get
      Return m_iViewID
    End Get
  End Property
  Public Property ShowObjectState() As Boolean
    Get
      Return m_bShowObjectState
    End Get
    Set(ByVal value As Boolean)
      m_bShowObjectState = value
    End Set
  End Property
  Public Property ShowObjectSize() As Boolean
    Get
      Return m_bShowObjectSize
    End Get
    Set(ByVal value As Boolean)
      m_bShowObjectSize = value
    End Set
  End Property
  Public Property AdditionalVisibleColumns() As List(Of Int64)
    Get
      Return m_listAdditionalVisibleColumns
    End Get
    Set(ByVal value As List(Of Int64))
      m_listAdditionalVisibleColumns.Clear()
      m_listAdditionalVisibleColumns.AddRange(value)
    End Set
  End Property
  Public Function Clone() As ViewSettings
    Dim viewsettingsCopy As ViewSettings = New ViewSettings(m_iViewID)
    viewsettingsCopy.ShowObjectState = Me.ShowObjectState
    viewsettingsCopy.ShowObjectSize = Me.ShowObjectSize
    viewsettingsCopy.AdditionalVisibleColumns = Me.AdditionalVisibleColumns
    Return viewsettingsCopy
  End Function
End Class
