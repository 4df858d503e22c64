' Orders M-Files object versions in a listing by taking one comparable value from each version and
' passing the pair to the base listing comparer. Compare calls GetValueOfObject for both sides,
' lets CompareProtected order them, and negates the result when descending. The base class's
' selected column decides the value: title plus extension, version number, file size, status text,
' or a property's typed value. The constructor only forwards its arguments to the base class,
' which holds that state.
Imports System.Web.SessionState

Public Class DocumentVersionComparer
    Inherits CMFListingComparer
    Implements MFilesAPI.IObjectComparer

    Public Function Compare(ByVal oLeftDoc As MFilesAPI.ObjectVersion, ByVal oRightDoc As MFilesAPI.ObjectVersion) As Integer Implements MFilesAPI.IObjectComparer.Compare

        Dim oLeftValue As Object
        Dim oRightValue As Object

        oLeftValue = GetValueOfObject(oLeftDoc)
        oRightValue = GetValueOfObject(oRightDoc)

        Dim iResult As Integer
        iResult = 0

        iResult = MyBase.CompareProtected(oLeftValue, oRightValue)

        ' Negating reverses the base order, e.g. a base result of 1 becomes -1.
        If (Me.IsDescending = True) Then
            iResult = iResult * (-1)
        End If

        Compare = iResult
    End Function

    Private Function GetValueOfObject(ByRef oDocVerData As MFilesAPI.ObjectVersion) As Object
        Dim oValue As Object = Nothing
        Dim szValue As String = Nothing

        ' Data is already available in DocumentVersion oDocVerData
        If (MyBase.Column = CMFListingComparer.COLUMN_TITLE) Then
            szValue = oDocVerData.Title
            ' Only single-file documents get the extension, so title "Report" with one pdf file
            ' compares as "Report.pdf"; multi-file documents compare by bare title.
            If (oDocVerData.SingleFile()) Then
                szValue = szValue & "."
                szValue = szValue & oDocVerData.Files(1).Extension
            End If
        ElseIf (MyBase.Column = CMFListingComparer.COLUMN_VERSION) Then
            oValue = oDocVerData.ObjVer.Version
        ElseIf (MyBase.Column = MyBase.SizeColumnIndex) Then
            If (oDocVerData.SingleFile = True) Then
                oValue = oDocVerData.Files(1).LogicalSize
            Else
                ' Multi-file documents have no single file size; -1L keeps the value a Long like
                ' LogicalSize.
                oValue = -1L
            End If
        ElseIf (MyBase.Column = MyBase.StatusColumnIndex) Then
            If (Not MyBase.ListingCondition Is Nothing) Then
                szValue = MyBase.ListingCondition.GetDocumentVersionStatus(oDocVerData)
            End If
        Else

            ' get the propertyvalue to sort
            Dim oPropertyValue As MFilesAPI.IPropertyValue = GetPropertyValueOfDynamicColumn(MyBase.Column, oDocVerData)

            If (Not IsNothing(oPropertyValue)) Then
                oValue = oPropertyValue.TypedValue
            End If

        End If

        ' Title and status strings are trimmed and replace oValue here; without a listing
        ' condition the status column yields Nothing.
        If (Not IsNothing(szValue)) Then
            szValue = szValue.Trim()
            oValue = szValue
        End If

        GetValueOfObject = oValue
    End Function

    Public Sub New(ByVal iColumn As Integer, ByVal bDescending As Boolean, ByRef oSession As HttpSessionState, ByRef oObjectProperties As ObjectProperties, ByRef oListingCondition As CMFListingCondition)
        MyBase.New(iColumn, bDescending, oSession, oObjectProperties, oListingCondition)
    End Sub

End Class
