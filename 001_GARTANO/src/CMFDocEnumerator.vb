''' <summary>
''' Defines an abstract enumerator over vault objects. Besides the standard IEnumerator members, it
''' exposes the current item's ObjectVersion and ObjVer, whether it is a document, whether it is the
''' latest version, its checked-out version, and an enumerator over its files.
''' </summary>
Public MustInherit Class CMFDocEnumerator
    Implements IEnumerator

    Public MustOverride ReadOnly Property Document() As MFilesAPI.ObjectVersion
    Public MustOverride ReadOnly Property IsDocument() As Boolean
    Public MustOverride ReadOnly Property IsCurrentLatestVersion() As Boolean
    Public MustOverride ReadOnly Property CheckedOutVersion() As Integer
    Public MustOverride Function MoveNext() As Boolean Implements IEnumerator.MoveNext
    Public MustOverride Sub Reset() Implements IEnumerator.Reset
    Public MustOverride ReadOnly Property Current() As Object Implements IEnumerator.Current
    Public MustOverride ReadOnly Property ObjVersion() As MFilesAPI.ObjVer
    Public MustOverride Function GetDocumentFilesEnumerator() As CMFDocumentFileEnumerator
End Class
