Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports MFilesAPI

''' ----------------------------------------------------------------------------
''' Provides a collection of object types and indicates which object types are 
''' subtypes of other types.
''' 
''' Although this is an inefficient way of providing this information, it is 
''' a convenient for testing, use, and maintenance.
''' ----------------------------------------------------------------------------
Public Class CMFObjectTypeCache
    Private m_vault As Vault
    ''' <summary>
    ''' Every type the vault returns is listed here, keyed by ID. Subtypes are grouped below by
    ''' owner ID, and an owner gets an entry only when it has at least one subtype.
    ''' </summary>
    Private m_dicObjectTypes As New Dictionary(Of Integer, ObjType)
    Private m_dicSubtypes As New Dictionary(Of Integer, Dictionary(Of Integer, ObjType))

    Public Sub New(ByVal vault As Vault)
        m_vault = vault
        ' The vault is queried during construction, so a failure to read object types is
        ' raised from New.
        RefreshCache()
    End Sub

    ''' <summary>
    ''' Indicates whether an object type can be a subtype.
    ''' </summary>
    ''' <param name="iOwner"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasSubtypes(ByVal iOwner As Integer) As Boolean
        'Retrieve without error handling because we want the error to be thrown to
        'the caller.
        If (Not m_dicObjectTypes.ContainsKey(iOwner)) Then
            ' Better to check if the object type is valid here so we 
            ' don't have to expose M-Files Objects in our function header
            RefreshCache()
        End If

        ' An ID still unknown after the refresh returns False instead of raising. Each call
        ' with such an ID reloads the whole cache again.
        Return m_dicSubtypes.ContainsKey(iOwner)
    End Function

    ''' <summary>
    ''' Retrieves an M-Files.ObjType object that represents the object type
    ''' requested by the caller.
    ''' It may be easier to encapsulate the return value before releasing this 
    ''' code.
    ''' </summary>
    ''' <param name="iObjType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetObjectType(ByVal iObjType As Integer) As MFilesAPI.ObjType
        ' There is no refresh here. An ID not in the cache raises KeyNotFoundException.
        Return m_dicObjectTypes(iObjType)
    End Function

    ''' <summary>
    ''' Ensures that the cache is up to date.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RefreshCache()
        ' Both maps are emptied first so that types removed from the vault disappear. A
        ' duplicate ID from the vault would make Add raise and leave the cache partly filled.
        m_dicObjectTypes.Clear()
        m_dicSubtypes.Clear()

        Dim objecttypes As MFilesAPI.ObjTypes = m_vault.ObjectTypeOperations.GetObjectTypes
        For Each objecttype As MFilesAPI.ObjType In objecttypes
            m_dicObjectTypes.Add(objecttype.ID, objecttype)
            If (objecttype.HasOwnerType) Then
                AddAsSubtype(objecttype)
            End If
        Next objecttype
    End Sub

    ''' <summary>
    ''' The owner ID is used as a key even if the owner itself is not among the listed types.
    ''' </summary>
    Private Sub AddAsSubtype(ByVal objtype As ObjType)
        Dim iOwner As Integer = objtype.OwnerType

        If (m_dicSubtypes.ContainsKey(iOwner)) Then
            Dim dicSubtypes As Dictionary(Of Integer, ObjType) = m_dicSubtypes(iOwner)

            dicSubtypes.Add(objtype.ID, objtype)

        Else
            Dim dicSubtypes As New Dictionary(Of Integer, ObjType)
            dicSubtypes.Add(objtype.ID, objtype)
            m_dicSubtypes.Add(iOwner, dicSubtypes)
        End If
    End Sub

End Class
