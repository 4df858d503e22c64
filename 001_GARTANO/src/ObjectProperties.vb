''' <summary>
''' Caches property values per object version, using ObjectVersionComparer so that separate ObjVer
''' instances with equal type, ID and version find the same entry. AddProperties fills the cache,
''' and the getters read back the whole set, one property, or its display text. A version or
''' property that is not found yields Nothing, or an empty string from GetValueOfPropertyAsString.
''' </summary>
Public Class ObjectProperties
    Private m_dicObjectProperties As IDictionary

    Public Sub New()
        m_dicObjectProperties = New Hashtable(New ObjectVersionComparer())
    End Sub

    Public Function GetProperties(ByVal oObjVer As MFilesAPI.ObjVer) As MFilesAPI.PropertyValues
        Return DirectCast(m_dicObjectProperties.Item(oObjVer), MFilesAPI.PropertyValues)
    End Function

    Public Sub AddProperties(ByVal oObjectVersion As MFilesAPI.ObjectVersion, ByRef oPropertyValues As MFilesAPI.PropertyValues)
        ' Hashtable.Add throws if the same type, ID and version were already added, so each
        ' version can be cached only once.
        m_dicObjectProperties.Add(oObjectVersion.ObjVer, oPropertyValues)
    End Sub

    Public Function GetPropertyOfObject(ByRef oObjVer As MFilesAPI.ObjVer, ByVal iPropID As Integer) As MFilesAPI.PropertyValue
        Dim oProperties As MFilesAPI.PropertyValues = GetProperties(oObjVer)
        Dim oPropertyValue As MFilesAPI.PropertyValue = Nothing
        If Not oProperties Is Nothing Then
            Try
                ' Any exception from the lookup is swallowed, so an absent property returns
                ' Nothing instead of failing.
                oPropertyValue = oProperties.SearchForProperty(iPropID)
            Catch
            End Try
        End If

        Return oPropertyValue
    End Function

    Public Function GetValueOfPropertyAsString(ByRef oObjVer As MFilesAPI.ObjVer, ByVal iPropID As Integer) As String
        Dim oPropertyValue As MFilesAPI.PropertyValue = GetPropertyOfObject(oObjVer, iPropID)
        Dim szReturn As String = ""
        If Not IsNothing(oPropertyValue) Then
            szReturn = oPropertyValue.GetValueAsText(True, True, True, False, True, False)
        End If
        GetValueOfPropertyAsString = szReturn
    End Function
End Class
