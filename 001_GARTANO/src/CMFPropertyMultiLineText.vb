' Holds a free-text property value as a string, starting from the typed value's display text, with
' an empty string standing for NULL. Form text is stored through SetValue. For the API it is
' turned back into a multi-line text TypedValue, or a typed NULL when empty. On screen it appears
' as a label cell, a four-row multi-line text box and a spacer cell.
Imports MFilesAPI
Imports System.Web.UI
Imports System.Web.UI.WebControls


Public Class CMFPropertyMultiLineText
    Inherits CMFProperty

    Public Sub New(ByRef szPropDefName As String, ByRef oProp As PropertyValue, ByVal bRequired As Boolean, ByVal eUpdateType As MFilesAPI.MFUpdateType, ByVal bAddedByUser As Boolean, ByRef oOwner As CMFProperties, ByVal iOwnerPropDefID As Integer)

        MyBase.New(szPropDefName, oProp.PropertyDef, bRequired, eUpdateType, bAddedByUser, oOwner, iOwnerPropDefID)
        SetInitialValue(oProp.TypedValue.DisplayValue, oProp.TypedValue)

    End Sub

    Protected Overrides Function GetValueForMFilesAPIPropertyValue() As MFilesAPI.TypedValue
        Dim oVal As New TypedValue
        Dim sText As Object = Nothing
        ' Empty text, including Nothing, is sent as a NULL of the multi-line text type instead of
        ' as an empty string.
        If Not Me.IsNULL Then
            sText = CStr(GetValue())
            oVal.SetValue(MFDataType.MFDatatypeMultiLineText, sText)
        Else
            oVal.SetValueToNULL(MFilesAPI.MFDataType.MFDatatypeMultiLineText)
        End If
        Return oVal
    End Function

    Public Overrides Function ValidateValue() As Boolean
        Dim bIsValid As Boolean = True

        Return bIsValid
    End Function

    Public Overrides Function IsNULL() As Boolean
        Dim bNULL As Boolean = False

        ' In Visual Basic a Nothing string compares equal to "", so an unset value also counts as
        ' NULL.
        If CType(Value, String) = "" Then
            bNULL = True
        End If

        Return bNULL
    End Function

    Public Overrides Sub RenderControl(ByRef oTableRow As TableRow, ByVal bEnabled As Boolean, ByRef oVault As Vault)
        Dim oTextBox As TextBox
        Dim oCellLabel As New TableCell
        Dim oCellEdit As New TableCell
        Dim oCellBorder As New TableCell
        Dim sValue As String
        Dim oCells As TableCellCollection

        oCellLabel.VerticalAlign = VerticalAlign.Top
        oCellEdit.VerticalAlign = VerticalAlign.Middle
        oCellBorder.VerticalAlign = VerticalAlign.Middle

        Me.RenderFieldLabel(oCellLabel)

        oTextBox = New TextBox
        oTextBox.TextMode = TextBoxMode.MultiLine
        oTextBox.Rows = 4
        oTextBox.MaxLength = 10000
        sValue = CStr(Value)
        RenderEditTextBox(oCellEdit, oTextBox, sValue, bEnabled, False)

        AddRemovePropertyLinkIfAddedByUser(oCellEdit)

        oCellBorder.Text = "&nbsp;"

        ' The cells are added in label, edit, spacer order, which sets their left-to-right order
        ' in the row.
        oCells = oTableRow.Cells
        oCells.Add(oCellLabel)
        oCells.Add(oCellEdit)
        oCells.Add(oCellBorder)
    End Sub

    ''' <summary>
    ''' Every form value is accepted: the text is stored as given, oParam is not used, and the
    ''' result is always True.
    ''' </summary>
    Public Overrides Function SetValueFromForm(ByRef szValue As String, ByRef oParam As Object) As Boolean
        SetValue(szValue)
        SetValueFromForm = True
    End Function

End Class
