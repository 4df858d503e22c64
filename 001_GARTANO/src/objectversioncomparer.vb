Option Strict On
Imports System.Collections
Imports System.Collections.Generic

Imports MFilesAPI

''' <summary>
''' Orders ObjVer values by type, then ID, then version. It also serves as the key comparer for the
''' property cache.
''' </summary>
Public Class ObjectVersionComparer
    Implements IEqualityComparer
    Implements IComparer


    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        ' Create comparable object versions
        Dim oLeftObjVer As ObjVer = DirectCast(x, ObjVer)
        Dim oRightObjVer As ObjVer = DirectCast(y, ObjVer)
        Dim iResult As Integer

        ' Compare by object type
        If oLeftObjVer.Type < oRightObjVer.Type Then
            iResult = -1
        ElseIf oLeftObjVer.Type = oRightObjVer.Type Then
            iResult = 0
        Else
            iResult = 1
        End If

        ' Compare by object ID
        If iResult = 0 Then
            If oLeftObjVer.ID < oRightObjVer.ID Then
                iResult = -1
            ElseIf oLeftObjVer.ID = oRightObjVer.ID Then
                iResult = 0
            Else
                iResult = 1
            End If
        End If

        ' Compare by object version
        If iResult = 0 Then
            If oLeftObjVer.Version < oRightObjVer.Version Then
                iResult = -1
            ElseIf oLeftObjVer.Version = oRightObjVer.Version Then
                iResult = 0
            Else
                iResult = 1
            End If
        End If
        Compare = iResult

    End Function

    Public Overloads Function Equals(ByVal x As Object, ByVal y As Object) As Boolean Implements System.Collections.IEqualityComparer.Equals

        ' True only when type, ID and version all match, which keeps it consistent with Compare.
        Dim iResult As Integer = Compare(x, y)
        Equals = False

        If iResult = 0 Then
            Equals = True
        End If

    End Function

    'In our definition, equal hash codes do NOT imply equal items, so don't override GetHashcode).
    Public Overloads Function GetHashCode(ByVal obj As Object) As Integer Implements System.Collections.IEqualityComparer.GetHashCode
        Dim oObjVer As ObjVer = DirectCast(obj, ObjVer)

        'Example of how to construct a hashcode for the object id
        Dim ObjType As Integer = oObjVer.Type 'Object type
        ' Only bit 3 of the type is kept, so many types share this part. Equals still separates
        ' them.
        ObjType = ObjType And 8
        ObjType = CInt(ObjType * 2 ^ 27)

        Dim ObjId As Integer = oObjVer.ID 'Object id
        ' Keeps the low 21 bits of the ID. The total stays below Int32.MaxValue: at most
        ' 1073741824 + 268435328 + 255.
        ObjId = ObjId And 2097151
        ObjId = CInt(ObjId * 2 ^ 7)

        Dim ObjVersion As Integer = oObjVer.Version 'Object version
        ObjVersion = ObjVersion And 255

        ' Example: type 8, ID 5, version 2 gives 1073741824 + 640 + 2 = 1073742466.
        GetHashCode = ObjType + ObjId + ObjVersion

    End Function

    Public Sub New()

    End Sub
End Class
