Option Strict On
Option Explicit On

Partial Public Class checkin
    
    '''<summary>
    '''m_formCheckIn control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_formCheckIn As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''m_lblSelectFiles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_lblSelectFiles As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''m_FileUpload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_FileUpload As Global.GARTANO.FileUpload
End Class
