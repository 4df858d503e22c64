' Wraps a single M-Files text property for a web form. The constructor seeds the value from the
' vault's property and RenderControl draws it as a label and text box row. SetValueFromForm stores
' posted text unchanged, and GetValueForMFilesAPIPropertyValue turns the stored value back into a
' text TypedValue. IsNULL treats Nothing and the empty string alike, and that result decides
' whether the outgoing TypedValue is set or nulled.
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports MFilesAPI
Imports System.Web.UI

Public Class CMFPropertyText
    Inherits CMFProperty
    Public Sub New(ByRef szPropDefName As String, _
        ByRef oProp As PropertyValue, _
        ByVal bRequired As Boolean, _
        ByVal eUpdateType As MFUpdateType, _
        ByVal bAddedByUser As Boolean, _
        ByRef oOwner As CMFProperties, _
        ByVal iOwnerPropDefID As Integer)
        MyBase.New(szPropDefName, oProp.PropertyDef, bRequired, eUpdateType, bAddedByUser, oOwner, iOwnerPropDefID)
        ' Passes the typed value's display text as well as the typed value itself, whereas the
        ' time and timestamp variants pass Nothing as the first argument.
        SetInitialValue(oProp.TypedValue.DisplayValue, oProp.TypedValue)
    End Sub
    Protected Overrides Function GetValueForMFilesAPIPropertyValue() As MFilesAPI.TypedValue
        Dim tv As MFilesAPI.TypedValue = New MFilesAPI.TypedValueClass()
        Dim sz As Object = Nothing
        ' Empty text is written as an explicit NULL of the text data type, not as an empty string
        ' value.
        If Not Me.IsNULL Then
            sz = CStr(Me.Value)
            tv.SetValue(MFilesAPI.MFDataType.MFDatatypeText, sz)
        Else
            tv.SetValueToNULL(MFilesAPI.MFDataType.MFDatatypeText)
        End If
        Return tv
    End Function
    ''' <summary>
    ''' Every text value passes, including empty text; no length or format check is made here.
    ''' </summary>
    Public Overrides Function ValidateValue() As Boolean
        Dim bRet As Boolean = True
        Return bRet
    End Function
    Public Overrides Function IsNULL() As Boolean
        Dim bRet As Boolean = False
        ' CStr(Nothing) compares equal to "" in Visual Basic, so both an unset value and empty
        ' text count as NULL, while a single space does not.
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
        Dim szValue As String = CStr(Me.Value)
        Dim oTextBox As New TextBox()
        Me.RenderEditTextBox(oCellControl, oTextBox, szValue, bEnabled, False)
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
        ' set the value
        Me.SetValue(szValue)
        SetValueFromForm = True
    End Function
End Class
