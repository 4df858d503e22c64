' Handles an M-Files time-of-day property on a web form, keeping the value as the text the user
' typed. ValidateValue checks that the text parses with CDate. GetValueForMFilesAPIPropertyValue
' re-parses it and sends only the time portion, formatted with the current culture's long time
' pattern, as an MFDatatypeTime value. Empty text is treated as NULL throughout.
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports MFilesAPI
Imports System
Public Class CMFPropertyTime
    Inherits CMFProperty
    Public Sub New(ByRef szPropDefName As String, _
        ByRef oProp As PropertyValue, _
        ByVal bRequired As Boolean, _
        ByVal eUpdateType As MFilesAPI.MFUpdateType, _
        ByVal bAddedByUser As Boolean, _
        ByRef oOwner As CMFProperties, _
        ByVal iOwnerPropDefID As Integer)
        MyBase.New(szPropDefName, oProp.PropertyDef, bRequired, eUpdateType, bAddedByUser, oOwner, iOwnerPropDefID)
        SetInitialValue(Nothing, oProp.TypedValue)
    End Sub
    Protected Overrides Function GetValueForMFilesAPIPropertyValue() As MFilesAPI.TypedValue
        Dim tv As MFilesAPI.TypedValue = New MFilesAPI.TypedValueClass
        Dim sz As Object = Nothing
        If Not Me.IsNULL Then
            ' The date part is dropped here: text such as "14:05", or a date followed by 14:05,
            ' reduces to the long time string for 14:05:00, and the exact layout depends on the
            ' server culture.
            sz = CDate(Me.Value).ToLongTimeString
            tv.SetValue(MFilesAPI.MFDataType.MFDatatypeTime, sz)
        Else
            tv.SetValueToNULL(MFilesAPI.MFDataType.MFDatatypeTime)
        End If
        Return tv
    End Function
    Public Overrides Function ValidateValue() As Boolean
        Dim bRet As Boolean = True
        ' Both operands of And are evaluated. Empty values and automatic-value properties skip the
        ' parse and count as valid.
        If Not Me.IsNULL And Not AutomaticValueType Then
            ' On Error Resume Next turns a failed CDate into a nonzero Err.Number instead of an
            ' exception. On Error GoTo 0 restores normal error handling before the method returns.
            On Error Resume Next
            Dim dt As Date = CDate(Me.Value)
            If Err.Number <> 0 Then
                bRet = False
            End If
            On Error GoTo 0
        End If
        Return bRet
    End Function
    Public Overrides Function IsNULL() As Boolean
        Dim bRet As Boolean = False
        If CStr(Value) = "" Then
            bRet = True
        End If
        Return bRet
    End Function
    Public Overrides Sub RenderControl(ByRef oTableRow As TableRow, ByVal bEnabled As Boolean, ByRef oVault As MFilesAPI.Vault)
        Dim oCellName As New TableCell
        Dim oCellControl As New TableCell
        Dim oCellRemoveLink As New TableCell

        oCellName.VerticalAlign = VerticalAlign.Middle
        oCellControl.VerticalAlign = VerticalAlign.Middle
        oCellRemoveLink.VerticalAlign = VerticalAlign.Middle

        ' render the name
        Me.RenderFieldLabel(oCellName)
        ' render the control
        Dim szControlName As String = GetControlName()
        Dim oTB As New TextBox()
        Dim szValue As String = CStr(Me.Value)
        Me.RenderEditTextBox(oCellControl, oTB, szValue, bEnabled, False)
        ' render the remove link
        Me.AddRemovePropertyLinkIfAddedByUser(oCellControl)
        ' add space in last cell
        oCellRemoveLink.Text = "&nbsp;"
        ' add to table row
        With oTableRow.Cells
            .Add(oCellName)
            .Add(oCellControl)
            .Add(oCellRemoveLink)
        End With
    End Sub
    Public Overloads Overrides Function SetValueFromForm(ByRef szValue As String, ByRef oParam As Object) As Boolean
        Dim szCurrentTime As String = CStr(Me.Value)
        ' SetValue is reached only when the posted text differs from the current value as a
        ' string, so an unchanged field leaves the stored value as it was.
        If szCurrentTime <> szValue Then
            Me.SetValue(szValue)
        End If
        SetValueFromForm = True
    End Function
End Class
