' Orders the files of one document version by a chosen listing column. Compare builds a sort key
' for each file through GetValueOfObject, passes both keys to the inherited CompareProtected, and
' flips the sign when the listing is descending. Title and size keys come from each file. Version,
' status and property-column keys come from the one document version given to the constructor, so
' under those columns every file gets the same key.
Imports MFilesAPI

Public Class CMFObjectFileComparer
       Inherits CMFListingComparer
       Implements IObjectFileComparer

       ''' <summary>
       ''' The version whose files are sorted, shared by every comparison this instance makes.
       ''' </summary>
       Private m_oDocVerData As ObjectVersion

       Public Sub New(ByVal iColumn As Integer, ByVal bDescending As Boolean, ByRef oDocVerData As ObjectVersion, _
                     ByRef oSession As System.Web.SessionState.HttpSessionState, _
                     ByRef oObjectProperties As ObjectProperties, _
                     ByRef oListingCondition As CMFListingCondition)
              MyBase.New(iColumn, bDescending, oSession, oObjectProperties, oListingCondition)
              m_oDocVerData = oDocVerData
       End Sub

       Public Function Compare(ByVal oLeftDoc As ObjectFile, ByVal oRightDoc As ObjectFile) As Integer Implements IObjectFileComparer.Compare
              Dim oLeftValue As Object = GetValueOfObject(oLeftDoc)
              Dim oRightValue As Object = GetValueOfObject(oRightDoc)
              Dim iCompare As Integer = 0

              iCompare = CompareProtected(oLeftValue, oRightValue)

              If (IsDescending) Then
                     ' Negating the ascending result reverses the order without a second
                     ' comparison routine.
                     iCompare = -iCompare
              End If

              Compare = iCompare
       End Function

       Private Function GetValueOfObject(ByRef oDocFile As ObjectFile) As Object
              Dim objectValue As Object = Nothing
              Dim szValue As String = Nothing

              If Column = COLUMN_TITLE Then

                     ' 获得标题
                     szValue = oDocFile.Title
                     ' Title and extension are joined so that files sharing a title but differing
                     ' in type sort apart, e.g. "Plan" and "xlsx" give "Plan.xlsx".
                     szValue += "."
                     szValue += oDocFile.Extension

              ElseIf Column = COLUMN_VERSION Then

                     objectValue = m_oDocVerData.ObjVer.Version

              ElseIf Column = SizeColumnIndex Then

                     objectValue = oDocFile.LogicalSize

              ElseIf Column = StatusColumnIndex Then

                     ' With no listing condition the status key stays Nothing.
                     If (ListingCondition IsNot Nothing) Then
                            szValue = ListingCondition.GetDocumentVersionStatus(m_oDocVerData)
                     End If

              Else

                     ' 如果IsNothing(propertyValue) = False 那么我们取这个
                     Dim propertyValue As PropertyValue = GetPropertyValueOfDynamicColumn(Column, m_oDocVerData)
                     ' A property column with no value on this version leaves the key Nothing.
                     If (Not IsNothing(propertyValue)) Then
                            objectValue = propertyValue.TypedValue
                     End If

              End If

              ' String keys are trimmed, so leading or trailing spaces do not change the order.
              If (Not IsNothing(szValue)) Then
                     szValue = szValue.Trim
                     objectValue = szValue
              End If

              GetValueOfObject = objectValue
       End Function


End Class
