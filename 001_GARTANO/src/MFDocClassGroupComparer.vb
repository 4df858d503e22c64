''' <summary>
''' Orders objects case-insensitively by their Name values, for use with sorts that accept an
''' IComparer.
''' </summary>
Public Class MFDocClassGroupComparer
    Implements System.Collections.IComparer
    Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim ciStringComparer As System.Collections.CaseInsensitiveComparer = New System.Collections.CaseInsensitiveComparer()
        Return ciStringComparer.Compare(x.Name(), y.Name())
    End Function
End Class
