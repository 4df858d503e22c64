Partial Public Class FileUpload

    '''<summary>
    '''m_lblMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_lblMessage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''m_panelReplaceableFiles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_panelReplaceableFiles As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''m_panelUploadedNewFiles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_panelUploadedNewFiles As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''m_panelFileUpload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_panelFileUpload As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''m_panelButtons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_panelButtons As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''m_panelApplyButtons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_panelApplyButtons As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''m_btnOK control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_btnOK As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''m_btnCancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_btnCancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''m_panelAddFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_panelAddFile As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''m_btnAddFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents m_btnAddFile As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''link_button control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents link_button As Global.System.Web.UI.WebControls.LinkButton

End Class
