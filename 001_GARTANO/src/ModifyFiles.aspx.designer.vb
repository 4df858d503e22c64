Option Strict On
Option Explicit On


Partial Public Class ModifyFiles

    '''<summary>
    '''m_formModifyFiles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_formModifyFiles As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''m_lblModifyFiles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_lblModifyFiles As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''m_FileUpload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_FileUpload As Global.GARTANO.FileUpload
End Class
