Option Strict On
Option Explicit On

Partial Public Class View

    '''<summary>
    '''lnkSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkSettings As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''adminGuideLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents adminGuideLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''labelStatus control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents labelStatus As Global.System.Web.UI.WebControls.Label
End Class
