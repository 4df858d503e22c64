' Holds a 32-bit integer property as its form text and converts that text to an integer typed
' value only when the property is written back to the vault. The constructor seeds the text from
' the vault value's display text, and SetValueFromForm stores posted text unchanged. ValidateValue
' decides whether the text is an acceptable whole number, and GetValueForMFilesAPIPropertyValue
' relies on that check having passed before it converts. Empty text is the NULL state in every
' method. RenderControl draws a label, a text box and a filler cell into one table row.
Option Strict On
Option Explicit On

Public Class CMFPropertyInteger
	Inherits CMFProperty

	Public Sub New(ByRef szPropDefName As String, _
				ByRef oProp As MFilesAPI.PropertyValue, _
				ByVal bRequired As Boolean, _
				ByVal eUpdateType As MFilesAPI.MFUpdateType, _
				ByVal bAddedByUser As Boolean, _
				ByRef oOwner As CMFProperties, _
				ByVal iOwnerPropDefID As Integer)
		MyBase.New(szPropDefName, oProp.PropertyDef, bRequired, eUpdateType, bAddedByUser, oOwner, iOwnerPropDefID)
		' The display text, not the numeric value, becomes the edited value, so every later check
		' works on text; the typed value is passed alongside it.
		Me.SetInitialValue(oProp.TypedValue.DisplayValue, oProp.TypedValue)
	End Sub

	Protected Overrides Function GetValueForMFilesAPIPropertyValue() As MFilesAPI.TypedValue
		GetValueForMFilesAPIPropertyValue = New MFilesAPI.TypedValue
		Dim oValue As Object = Nothing
		If Me.IsNULL <> True Then
			' ValidateValue has refused text outside the 32-bit range.
			oValue = CInt(Me.Value)
			GetValueForMFilesAPIPropertyValue.SetValue(MFilesAPI.MFDataType.MFDatatypeInteger, oValue)
		Else
			' An empty field is written as a typed NULL of the integer data type, not as zero.
			GetValueForMFilesAPIPropertyValue.SetValueToNULL(MFilesAPI.MFDataType.MFDatatypeInteger)
		End If
	End Function

	Public Overrides Function ValidateValue() As Boolean
		' We're enforcing this to be an integer without any decimals.
		ValidateValue = True
		' NULL text and values with AutomaticValueType set are accepted without any check.
		If Me.IsNULL <> True And Me.AutomaticValueType <> True Then
			If IsNumeric(Me.Value) = True Then
				' Any '.' or ',' refuses the text, so "12.0" and "1,000" both fail even though
				' they name whole numbers.
				If InStr(CStr(Me.Value), ".") <> 0 Or InStr(CStr(Me.Value), ",") <> 0 Then
					ValidateValue = False
				ElseIf CDbl(Me.Value) < Integer.MinValue Or CDbl(Me.Value) > Integer.MaxValue Then
					' Outside the 32-bit range CInt would overflow on save.
					ValidateValue = False
				End If
			Else
				ValidateValue = False
			End If
		End If
	End Function

	Public Overrides Function IsNULL() As Boolean
		IsNULL = False
		' In Visual Basic, CStr of Nothing compares equal to "", so both an unset value and empty
		' text count as NULL.
		If CStr(Me.Value) = "" Then
			IsNULL = True
		End If
	End Function

	Public Overrides Sub RenderControl(ByRef oTableRow As System.Web.UI.WebControls.TableRow, _
										ByVal bEnabled As Boolean, _
										ByRef oVault As MFilesAPI.Vault)
		Dim oCellName As System.Web.UI.WebControls.TableCell
		Dim oCellValue As System.Web.UI.WebControls.TableCell
		Dim oCellExtra As System.Web.UI.WebControls.TableCell

		oCellName = New System.Web.UI.WebControls.TableCell
		oCellValue = New System.Web.UI.WebControls.TableCell
		oCellExtra = New System.Web.UI.WebControls.TableCell

		oCellName.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle
		oCellValue.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle
		oCellExtra.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle

		Call Me.RenderFieldLabel(oCellName)

		Dim oTextBox As System.Web.UI.WebControls.TextBox
		oTextBox = New System.Web.UI.WebControls.TextBox
		Call Me.RenderEditTextBox(oCellValue, oTextBox, CStr(Me.Value), bEnabled, False)

		Call Me.AddRemovePropertyLinkIfAddedByUser(oCellValue)

		' The third cell holds a non-breaking space so it is not empty and the row keeps three
		' cells.
		oCellExtra.Text = "&nbsp;"

		With oTableRow.Cells
			.Add(oCellName)
			.Add(oCellValue)
			.Add(oCellExtra)
		End With
	End Sub

	''' <summary>
	''' The form text is stored unvalidated; ValidateValue checks it later.
	''' </summary>
	Public Overrides Function SetValueFromForm( _
						ByRef szValue As String, _
						ByRef oParam As Object) As Boolean
		Call Me.SetValue(szValue)
		SetValueFromForm = True
	End Function

End Class
