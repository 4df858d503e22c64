Imports System.Web.UI.WebControls
Public Class showerror
    'showerror.aspx
    Inherits System.Web.UI.Page
    Public resShowDetails As String
    Public resDetailedErrorDescription As String
    Public resErrorStack As String
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Expires = -200000
        Dim szErrorMessage As String
        Dim szDetailedErrorMessage As String
        Dim szStack As String
        Dim szShortDescription As String

        '26128; Show details:
        resShowDetails = LoadResourceString(0, 26128, False)
        '26129; Detailed error description:
        resDetailedErrorDescription = LoadResourceString(0, 26129, False)
        '26130; Stack:
        resErrorStack = LoadResourceString(0, 26130, False)

        szErrorMessage = Session("oLastErr").InnerException.Message()
        Dim szSource As String
        szSource = Session("oLastErr").InnerException.Source
        If Len(szSource) >= Len("M-Files") Then
            szSource = szSource.Substring(0, 7)
        End If
        If szSource = "M-Files" Then
            Dim lLen As Long
            lLen = Mid(szErrorMessage, Len(szErrorMessage) - 4, 4)
            While Left(lLen, 1) = "0"
                lLen = Mid(lLen, 2)
            End While

            szShortDescription = Server.HtmlEncode(Left(szErrorMessage, lLen))
            szDetailedErrorMessage = Mid(szErrorMessage, lLen + 5, Len(szErrorMessage) - lLen - 14)

            szDetailedErrorMessage = Replace(Server.HtmlEncode(szDetailedErrorMessage), vbCrLf, "<br>")
        Else
            szShortDescription = szErrorMessage
            szShortDescription = Replace(Server.HtmlEncode(szShortDescription), vbCrLf, "<br>")
            szDetailedErrorMessage = szErrorMessage
            szDetailedErrorMessage = Replace(Server.HtmlEncode(szDetailedErrorMessage), vbCrLf, "<br>")
        End If
        szStack = Session("oLastErr").InnerException.StackTrace
        szStack = Replace(Server.HtmlEncode(szStack), "   ", "<br>")
        If Left(szStack, 4) = "<br>" Then
            szStack = Mid(szStack, 5)
        End If
        literalShort.Text = szShortDescription

        literalLong.Text = szDetailedErrorMessage
        literalStack.Text = szStack
    End Sub

End Class
