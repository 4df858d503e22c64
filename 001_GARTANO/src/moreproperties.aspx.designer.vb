Option Strict On
Option Explicit On


Partial Public Class moreproperties

    '''<summary>
    '''formi control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents formi As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''listbox_properties control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents listbox_properties As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''buttonadd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents buttonadd As Global.System.Web.UI.WebControls.Button
End Class
