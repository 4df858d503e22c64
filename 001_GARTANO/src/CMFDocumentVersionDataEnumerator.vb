Public Class CMFDocumentVersionDataEnumerator
  Inherits CMFDocEnumerator

  Private m_oDocumentVersions As MFilesAPI.ObjectVersions
  Private m_oDocumentVersionData As MFilesAPI.ObjectVersion
  Private m_oDocumentFiles As MFilesAPI.ObjectFiles
  Private m_bSingleDocument As Boolean = False
  Private m_bEmpty As Boolean = False
  Private m_iIndex As Int32 = 0

  Public Sub New()
    m_bEmpty = True
    m_bSingleDocument = False
  End Sub

  Public Sub New(ByVal oDocumentVersions As MFilesAPI.ObjectVersions)
    m_oDocumentVersions = oDocumentVersions
    m_bSingleDocument = False
  End Sub
  Public Sub New(ByVal oDocumentVersionsData As MFilesAPI.ObjectVersion, ByVal oDocumentFiles As MFilesAPI.ObjectFiles)
    If (IsNothing(oDocumentVersionsData)) Then
      Throw New NullReferenceException
    End If

    If (IsNothing(oDocumentFiles)) Then
      Throw New NullReferenceException
    End If

    m_oDocumentVersionData = oDocumentVersionsData
    m_oDocumentFiles = oDocumentFiles
    m_bSingleDocument = True
  End Sub
  Public Overrides ReadOnly Property CheckedOutVersion() As Integer
    Get
      If (m_bEmpty) Then
        Throw New InvalidOperationException
      End If

      If (m_bSingleDocument) Then
        Return m_oDocumentVersionData.CheckedOutVersion
      Else
        If (m_iIndex <= m_oDocumentVersions.Count) Then
          Return m_oDocumentVersions(m_iIndex).CheckedOutVersion
        Else
          Throw New InvalidOperationException
        End If
      End If
    End Get
  End Property
  Public Overrides ReadOnly Property Current() As Object
    Get
      If (m_bEmpty) Then
        Throw New InvalidOperationException
      End If

      If (m_bSingleDocument) Then
        Return m_oDocumentVersionData
      Else
        If (m_iIndex <= m_oDocumentVersions.Count) Then
          Return m_oDocumentVersions(m_iIndex)
        Else
          Throw New InvalidOperationException
        End If
      End If
    End Get
  End Property
  Public Overrides ReadOnly Property Document() As MFilesAPI.ObjectVersion
    Get
      Return CType(Me.Current, MFilesAPI.ObjectVersion)
    End Get
  End Property
  Public Overrides Function GetDocumentFilesEnumerator() As CMFDocumentFileEnumerator
    Dim oDocumentVersionData As MFilesAPI.ObjectVersion = CType(Me.Current, MFilesAPI.ObjectVersion)
    Dim cDocumentFileEnumerator As CMFDocumentFileEnumerator

    If (m_bSingleDocument) Then
      cDocumentFileEnumerator = New CMFDocumentFileEnumerator(m_oDocumentFiles, oDocumentVersionData)
    Else
      cDocumentFileEnumerator = New CMFDocumentFileEnumerator(oDocumentVersionData.Files, oDocumentVersionData)
    End If

    Return cDocumentFileEnumerator
  End Function
  Public Function GetProperties(ByRef oVault As MFilesAPI.Vault) As Array
    If (m_bEmpty) Then
      Throw New InvalidOperationException
    End If

    If (m_bSingleDocument) Then
      Dim aobjProperties(0) As Object
      Dim oProperties As MFilesAPI.PropertyValues = oVault.ObjectPropertyOperations.GetProperties(m_oDocumentVersionData.ObjVer, False)
      aobjProperties(0) = oProperties
      Return aobjProperties
    Else
      Dim oProperties As MFilesAPI.PropertyValuesOfMultipleObjects = oVault.ObjectPropertyOperations.GetPropertiesOfMultipleObjects(m_oDocumentVersions.GetAsObjVers)
      Dim apropvalsProperties(oProperties.Count - 1) As MFilesAPI.PropertyValues
      For i As Int32 = 1 To oProperties.Count
        apropvalsProperties(i - 1) = oProperties(i)
      Next
      Return apropvalsProperties
    End If
  End Function
  Public Overrides ReadOnly Property IsDocument() As Boolean
    Get
      Return True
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
    m_iIndex += 1
    If (m_bEmpty) Then
      bValue = False
    ElseIf ((m_bSingleDocument And m_iIndex = 1)) Then
      bValue = True
    ElseIf (Not (m_bSingleDocument) AndAlso (m_iIndex <= m_oDocumentVersions.Count)) Then
      bValue = True
    End If
    Return bValue
  End Function
  Public Overrides Sub Reset()
    m_iIndex = 0
  End Sub
  Public Overrides ReadOnly Property ObjVersion() As MFilesAPI.ObjVer
    Get
      If (m_bEmpty) Then
        Throw New InvalidOperationException
      End If

      If (m_bSingleDocument) Then
        Return m_oDocumentVersionData.ObjVer
      Else
        If (m_iIndex <= m_oDocumentVersions.Count) Then
          Return m_oDocumentVersions(m_iIndex).ObjVer
        Else
          Throw New InvalidOperationException
        End If
      End If
    End Get
  End Property
End Class
