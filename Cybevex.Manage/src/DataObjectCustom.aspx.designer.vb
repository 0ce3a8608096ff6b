Option Strict On
Option Explicit On

Partial Public Class DataObjectCustom
End Class
