Option Strict On
Option Explicit On


Partial Public Class Folders
    
    '''<summary>
    '''btnNewFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnNewFolder As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''btnEditFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnEditFolder As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''btnPublishProject control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnPublishProject As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''rpFolders control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpFolders As Global.System.Web.UI.WebControls.Repeater
    
    '''<summary>
    '''rpTemplateGroups control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpTemplateGroups As Global.System.Web.UI.WebControls.Repeater
End Class
