Imports Microsoft.Extensions.Configuration
Imports Microsoft.Practices.ServiceLocation

Namespace Cybevex.Controller

    ''' <summary>
    ''' The connection string for the controllers of this assembly. It is read once from the
    ''' configuration that the program's start registers with the service locator, under
    ''' ConnectionStrings:DefaultConnection, as the core's DbUtils reads it.
    ''' </summary>
    Friend Class DbUtils

        Private Shared m_Conn As String

        Public Shared Function Conn() As String
            If m_Conn Is Nothing Then
                m_Conn = ServiceLocator.Current.GetInstance(Of IConfigurationRoot)().GetConnectionString("DefaultConnection")
            End If
            Return m_Conn
        End Function

    End Class

End Namespace
