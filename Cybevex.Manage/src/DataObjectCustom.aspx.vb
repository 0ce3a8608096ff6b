''' <summary>
''' A page class inheriting BasePage that adds no members of its own.
''' </summary>
Public Class DataObjectCustom
    Inherits BasePage

End Class
