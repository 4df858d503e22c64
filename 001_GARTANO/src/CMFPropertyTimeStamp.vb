' Handles an M-Files timestamp property on a web form, storing the posted text as-is.
' ValidateValue requires the text to parse as a date/time no earlier than the year 1602.
' GetValueForMFilesAPIPropertyValue converts it with CDate and passes the full Date, date and time
' together, as MFDatatypeTimestamp. Empty text counts as NULL and is sent as a typed NULL.
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports MFilesAPI
Imports System
Imports System.Web.UI
Public Class CMFPropertyTimeStamp
    Inherits CMFProperty
    Public Sub New(ByRef szPropDefName As String, _
        ByRef oProp As PropertyValue, _
        ByVal bRequired As Boolean, _
        ByVal eUpdateType As MFUpdateType, _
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
            ' Unlike the time property, the Date itself is passed rather than a formatted string,
            ' so the date part is kept.
            sz = CDate(Me.Value)
            tv.SetValue(MFilesAPI.MFDataType.MFDatatypeTimestamp, sz)
        Else
            tv.SetValueToNULL(MFilesAPI.MFDataType.MFDatatypeTimestamp)
        End If
        Return tv
    End Function
    Public Overrides Function ValidateValue() As Boolean
        Dim bRet As Boolean = True
        ' Empty values and automatic-value properties are accepted without parsing.
        If Not Me.IsNULL And Not AutomaticValueType Then
            On Error Resume Next
            Dim dt As Date = CDate(Me.GetValue)
            If Err.Number <> 0 Then
                bRet = False
            End If
            On Error GoTo 0
            ' The year check runs only after a successful parse: a value parsing to 31 Dec 1601
            ' fails, while one parsing to 1 Jan 1602 passes.
            If bRet = True Then
                ' check if the year of the time stamp is smaller than 1602
                If dt.Year < 1602 Then
                    bRet = False
                End If
            End If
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
    ''' <summary>
    ''' Builds three cells per row: the label; the text box plus the remove link when the user added
    ''' the property; and a cell holding only a non-breaking space.
    ''' </summary>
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
        Dim szValue As String = CStr(Me.GetValue())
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
    ''' <summary>
    ''' No parse is attempted when storing; ValidateValue is where unparseable text is detected.
    ''' </summary>
    Public Overloads Overrides Function SetValueFromForm(ByRef szValue As String, ByRef oParam As Object) As Boolean
        ' set the value
        Me.SetValue(szValue)
        SetValueFromForm = True
    End Function
End Class
