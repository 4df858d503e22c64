Imports Microsoft.VisualBasic
Imports MFilesAPI

''' <summary>
''' Purpose of this class is to have a private dictionary with property
''' definitions, which is used to get the property definitions by id.
''' Because this is not allowed in Mfiles.API
''' </summary>
Public Class PropertyListing
    ''' <summary>
    ''' Maps property definition id to name, filled from all property definitions of the vault.
    ''' </summary>
    Private m_dicProperties As Dictionary(Of Long, String)

    Public Sub New(ByRef oVault As MFilesAPI.Vault)
        MyBase.New()

        m_dicProperties = New Dictionary(Of Long, String)

        Dim PDefs As MFilesAPI.PropertyDefs
        PDefs = oVault.PropertyDefOperations.GetPropertyDefs

        Dim pdef As MFilesAPI.PropertyDef
        For Each pdef In PDefs
            m_dicProperties.Add(pdef.ID, pdef.Name)
        Next
    End Sub

    ''' <summary>
    ''' A duplicate id is ignored and the name already stored is kept.
    ''' </summary>
    Public Sub AddNewProperty(ByVal lID As Long, ByVal szName As String)
        Try
            m_dicProperties.Add(lID, szName)
        Catch ex As ArgumentException
            ' Entry already exists
        End Try
    End Sub

    Public Function GetPropertyName(ByVal lID As Long) As String
        ' Item throws KeyNotFoundException for an id that was never added.
        Return m_dicProperties.Item(lID)
    End Function

End Class
