' Serves the 16x16 PNG icon of the object type named in the objtype query value, with private
' caching. Page_Load looks up the type and sets the cache lifetime; Render writes the image bytes
' and ends the response.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class objecttypeicon
    Inherits System.Web.UI.Page
    Private m_objtype As MFilesAPI.ObjType = Nothing

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        VerifyLoggedOn(Response, Session)

        ' Documents and document collections raise this to 43200 seconds below.
        Dim nSeconds As Double = 300 ' Five minutes by default.

        If Not Request.QueryString.Item("objtype") = "" Then
            ' CInt throws on a value that is not numeric.
            Dim iObjType As Integer = CInt(Request.QueryString.Item("objtype"))
            m_objtype = Vault.ObjectTypeOperations.GetObjectType(iObjType)
            ' Icons of these object types can be cached half a day.
            If iObjType = MFilesAPI.MFBuiltInObjectType.MFBuiltInObjectTypeDocument _
                Or iObjType = MFilesAPI.MFBuiltInObjectType.MFBuiltInObjectTypeDocumentCollection Then
                nSeconds = 43200
            End If
        End If

        ' Set caching time for icons.
        Response.Cache.SetCacheability(HttpCacheability.[Private])
        ' The expiry is an absolute time counted from now.
        Dim ttlEnd As DateTime = DateTime.Now.AddSeconds(nSeconds)
        Response.Cache.SetExpires(ttlEnd)
        ' Lets the output cache keep the icon until expiry even when the client sends headers that
        ' ask for a refresh.
        Response.Cache.SetValidUntilExpires(True)
    End Sub

    ''' <summary>
    ''' Base Render is never called, so no page markup is sent; with no object type the body stays
    ''' empty.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        If Not IsNothing(m_objtype) Then
            Dim iconData() As Byte = m_objtype.GetIconAsPNG(16, 16)
            Dim strContentDisposition As String = "filename=" & m_objtype.ID & ".PNG"
            Response.AppendHeader("Content-Disposition", strContentDisposition)
            Response.AppendHeader("Content-Length", iconData.Length)
            Response.ContentType = "image/png"
            Response.BinaryWrite(iconData)
            Response.Flush()
            ' Ends the request right after the image bytes.
            Response.End()
        End If
    End Sub

    Private ReadOnly Property Vault() As MFilesAPI.Vault
        Get
            ' Read from the session on each access.
            Vault = CType(Session.Item("oVault"), MFilesAPI.Vault)
        End Get
    End Property
End Class
