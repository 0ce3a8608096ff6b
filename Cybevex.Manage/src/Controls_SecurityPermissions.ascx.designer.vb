Option Strict On
Option Explicit On


Partial Public Class Controls_SecurityPermissions

    '''<summary>
    '''chkPermissions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkPermissions As Global.Cybevex.Manage.SecureCheckBoxList
End Class
