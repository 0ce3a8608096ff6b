Option Strict On
Option Explicit On

Partial Public Class SelectFolder
    
    '''<summary>
    '''rpFolders control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpFolders As Global.System.Web.UI.WebControls.Repeater
End Class
