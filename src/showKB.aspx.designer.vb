Partial Public Class showKB

    '''<summary>
    '''spanKB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanKB As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
