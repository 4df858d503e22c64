Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports MFilesAPI

''' -----------------------------------------------------------------------------
''' Compares two traditional folders
''' -----------------------------------------------------------------------------
Public Class CMFTraditionalFolderComparer
    Implements IComparer(Of TraditionalFolder)

    Public Function Compare(ByVal left As TraditionalFolder, _
        ByVal right As TraditionalFolder) As Integer Implements System.Collections.Generic.IComparer(Of TraditionalFolder).Compare
        ' The folders are sorted by name
        Dim leftName As String = left.Name
        Dim rightName As String = right.Name

        ' Names are compared case-insensitively with the invariant culture, so "alpha" and
        ' "Alpha" compare equal. A List.Sort leaves such folders in no fixed order.
        Compare = String.Compare(leftName, rightName, StringComparison.InvariantCultureIgnoreCase)

    End Function

End Class

''' <summary>
''' This class implements a comparer for ObjID objects
'''
''' It is used to assist in text-pathing and other functions within the web 
''' application
''' </summary>
Public Class ObjIDComparer
    Implements IEqualityComparer(Of ObjID)

    ''' <summary>
    ''' Two IDs are equal only when both Type and ID match. GetHashCode reads the same two
    ''' fields, so equal IDs always hash alike.
    ''' </summary>
    Public Function Equals(ByVal x As MFilesAPI.ObjID, ByVal y As MFilesAPI.ObjID) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of MFilesAPI.ObjID).Equals

        Dim bResult As Boolean
        Dim id1 As ObjID = x
        Dim id2 As ObjID = y
        bResult = False
        ' NOTE: Since type belongs in the most significant bits, I don't mask
        ' them here.  The masking allows GetHashCode to just OR two ints
        ' together.
        If id1.Type = id2.Type Then bResult = True
        If bResult = True Then
            bResult = (id1.ID = id2.ID)
        End If
        Return bResult
    End Function

    Public Function GetHashCode(ByVal obj As MFilesAPI.ObjID) As Integer Implements System.Collections.Generic.IEqualityComparer(Of MFilesAPI.ObjID).GetHashCode

        Dim iTypeHash As Integer
        Dim iIDHash As Integer

        Dim id As ObjID = obj

        ' NOTE: I'm worried that these multiplications are not quite right.
        iTypeHash = id.Type
        iTypeHash = iTypeHash And 8
        ' And 8 keeps only bit 3, giving 0 or 8. 8 × 134217728 = 1073741824.
        iTypeHash = CInt(iTypeHash * 134217728.0)

        ' NOTE: Since this dude will only work up to 2G objects and the obvjid might be larger,
        ' I might need to do more masking here.  Is it necessary to do so?
        iIDHash = id.ID
        iIDHash = iIDHash And 2097151
        ' This keeps the low 21 bits and shifts them left 7, so ID 5 gives 640, and the
        ' largest is 268435328. Added to 1073741824, the sum stays within Integer.
        iIDHash = CInt(iIDHash * 128.0)

        GetHashCode = iTypeHash + iIDHash
    End Function

End Class
