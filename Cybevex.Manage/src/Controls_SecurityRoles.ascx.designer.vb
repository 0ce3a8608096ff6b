Option Strict On
Option Explicit On


Partial Public Class Controls_SecurityRoles

    '''<summary>
    '''chkRoles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkRoles As Global.Cybevex.Manage.SecureCheckBoxList
End Class
