''' <summary>
''' Steps through the files of one object version, carrying that version along so callers can read
''' its ObjVer, checked-out version and latest-version flag while walking the files. The index
''' starts at 0 and MoveNext increments it before comparing with Count, so successive calls visit
''' positions 1 through Count. For example, with two files, the third call returns False. Reset
''' returns the index to 0 for another pass. The two-argument constructor throws
''' NullReferenceException for a Nothing argument. With the parameterless constructor both fields
''' stay unset, so the version accessors and Current throw InvalidOperationException and MoveNext
''' returns False. GetDocumentFilesEnumerator returns a new enumerator over the same files that
''' starts from index 0, whatever this one's position. IsDocument is False here.
''' </summary>
Public Class CMFDocumentFileEnumerator
  Inherits CMFDocEnumerator

  Private m_oDocumentVersionData As MFilesAPI.ObjectVersion
  Private m_oDocumentFiles As MFilesAPI.ObjectFiles
  Private m_iIndex As Int32 = 0

  Public Sub New()
  End Sub

  Public Sub New(ByVal oDocumentFiles As MFilesAPI.ObjectFiles, ByVal oDocumentVersionData As MFilesAPI.ObjectVersion)
    If (IsNothing(oDocumentFiles)) Then
      Throw New NullReferenceException
    End If

    If (IsNothing(oDocumentVersionData)) Then
      Throw New NullReferenceException
    End If

    m_oDocumentFiles = oDocumentFiles
    m_oDocumentVersionData = oDocumentVersionData
  End Sub
  Public Overrides ReadOnly Property CheckedOutVersion() As Integer
    Get
      If (Not (IsNothing(m_oDocumentVersionData))) Then
        Return m_oDocumentVersionData.CheckedOutVersion
      Else
        Throw New InvalidOperationException
      End If
    End Get
  End Property
  Public Overrides ReadOnly Property Current() As Object
    Get
      If (Not (IsNothing(m_oDocumentFiles))) Then
        If (m_iIndex <= m_oDocumentFiles.Count) Then
          Return m_oDocumentFiles(m_iIndex)
        Else
          Return Nothing
        End If
      Else
        Throw New InvalidOperationException
      End If
    End Get
  End Property
  Public Overrides ReadOnly Property Document() As MFilesAPI.ObjectVersion
    Get
      If (Not (IsNothing(m_oDocumentVersionData))) Then
        Return m_oDocumentVersionData
      Else
        Throw New InvalidOperationException
      End If
    End Get
  End Property
  Public Overrides Function GetDocumentFilesEnumerator() As CMFDocumentFileEnumerator
    Return New CMFDocumentFileEnumerator(m_oDocumentFiles, m_oDocumentVersionData)
  End Function
  Public Overrides ReadOnly Property IsDocument() As Boolean
    Get
      Return False
    End Get
  End Property
  Public Overrides ReadOnly Property IsCurrentLatestVersion() As Boolean
    Get
      Dim bValue As Boolean = True
      If (Not (IsNothing(Document))) Then
        bValue = Document.LatestCheckedInVersionOrCheckedOutVersion
      End If
      Return bValue
    End Get
  End Property
  Public Overrides Function MoveNext() As Boolean
    Dim bValue As Boolean = False
    If (Not (IsNothing(m_oDocumentFiles))) Then
      m_iIndex += 1
      If (m_iIndex <= m_oDocumentFiles.Count) Then
        bValue = True
      End If
    End If
    Return bValue
  End Function
  Public Overrides Sub Reset()
    m_iIndex = 0
  End Sub
  Public Overrides ReadOnly Property ObjVersion() As MFilesAPI.ObjVer
    Get
      If (Not (IsNothing(m_oDocumentVersionData))) Then
        Return m_oDocumentVersionData.ObjVer
      Else
        Throw New InvalidOperationException
      End If
    End Get
  End Property
End Class
