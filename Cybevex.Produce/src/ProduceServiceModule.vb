' Adds a binding of IProjectBinaryStore to ProjectBinaryStore after loading the base module's
' bindings.
Imports Cybevex.Common.Web
Imports Cybevex.Generation

Public Class ProduceServiceModule
    Inherits ServiceModule

    Public Overrides Sub Load()
        MyBase.Load()

        MyBase.Bind(GetType(IProjectBinaryStore), GetType(ProjectBinaryStore))
    End Sub
End Class
