' A WizardBinder that switches ValidateWizard on when it is constructed.
Imports Talrarix.MvcControllers

Public Class ValidatingWizardBinder
    Inherits WizardBinder

    Public Sub New()
        ValidateWizard = True
    End Sub

End Class
