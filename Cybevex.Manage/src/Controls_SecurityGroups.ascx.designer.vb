Option Strict On
Option Explicit On


Partial Public Class Controls_SecurityGroups

    '''<summary>
    '''chkGroups control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkGroups As Global.Cybevex.Manage.SecureCheckBoxList
End Class
