Imports Microsoft.EntityFrameworkCore

''' <summary>
''' Base of the three database contexts: PostgreSQL through Npgsql, with lazy-loading proxies for
''' the navigation properties that the code reads. The connection string is read from the
''' environment variable that each context names. DateTime values are local (DateTime.Now), so
''' they are stored as "timestamp without time zone".
''' </summary>
Public MustInherit Class Contexto
    Inherits DbContext

    Private ReadOnly _variableConexion As String

    Protected Sub New(variableConexion As String)
        _variableConexion = variableConexion
    End Sub

    Protected Overrides Sub OnConfiguring(opciones As DbContextOptionsBuilder)
        opciones.UseNpgsql(Environment.GetEnvironmentVariable(_variableConexion)).UseLazyLoadingProxies()
    End Sub

    Protected Overrides Sub ConfigureConventions(configuracion As ModelConfigurationBuilder)
        configuracion.Properties(Of DateTime)().HaveColumnType("timestamp without time zone")
    End Sub

End Class
