Option Strict On
Option Explicit On


Partial Public Class NewDocument

    '''<summary>
    '''m_formUpload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_formUpload As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''m_lblIntroduction control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_lblIntroduction As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''m_FileUpload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_FileUpload As Global.GARTANO.FileUpload
End Class
