Imports bdPlaneamiento
Imports Xunit

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own server, started here and
''' stopped in Dispose, with an empty Enviadas.
''' </summary>
Public Class BoletinUrbanismoTests
    Implements IDisposable

    ''' <summary>
    ''' The fixed port only works because Datos turns off parallel test runs.
    ''' </summary>
    Private Const Prefijo = "http://127.0.0.1:5081/"
    Private ReadOnly _servidor As New ApiPlaneamiento.ServidorApiPlaneamiento(Prefijo, "Newsletter", "<PASSWORD>", IO.Path.Combine(AppContext.BaseDirectory, "figuras.json"))

    Public Sub New()
        _servidor.Iniciar()
        ' The URL has no trailing slash, unlike the one the API test passes; the server matches on
        ' the end of the path, so both reach it.
        Environment.SetEnvironmentVariable("URBANSOLDEREL_API_URL", Prefijo & "Planeamiento")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _servidor.Detener()
    End Sub

    <Fact>
    Public Sub GenerarBoletinUrbanismo_AmbasSeccionesYMarcasDeLoNuevo()
        Dim bd = SembrarCOASVD()
        ' This seed must follow SembrarCOASVD, which empties the planning database too.
        SembrarPlaneamiento()
        Dim plan = PLANEAMIENTOEntities.NuevaConexion
        Dim html = Text.Encoding.UTF8.GetString(UtilNewsletter.GenerarBoletinUrbanismo(bd, plan, 7, 1, 2, Now).Ficheros.Fichero)

        Assert.InRange(html.IndexOf("Tramitación previa"), 0, html.IndexOf("Aprobaciones definitivas"))
        ' Municipality and figure are sentence-cased: "DOS HERMANAS" is shown as "Dos hermanas".
        Assert.Contains("<td class=""fs-14 fila-1"">Dos hermanas</td><td class=""fs-14 fila-2"">Plan parcial</td>", html)
        ' Processing row 3 has no FIG and is shown with this placeholder.
        Assert.Contains("<td class=""fs-14 fila-2"">* DESCONOCIDO *</td>", html)
        ' Approval 1 is already recorded as sent, so it is left out.
        Assert.DoesNotContain("COD=A1", html)
        plan.SaveChanges()
        ' After saving, ids 1, 2 and 3 are each recorded once, although Id 2 is in both tables.
        Assert.Equal({1, 2, 3}, PLANEAMIENTOEntities.NuevaConexion.publicacionesnewsletter.Select(Function(x) x.idTabla_Lestpla).OrderBy(Function(x) x))

        ' With new rows in one section only, the bulletin has that section alone and the row is marked.
        plan.BoletinAprobaciones.Add(New BoletinAprobaciones With {.Id = 4, .MUN = "OSUNA", .FIG = "PGOU", .COD = "A4", .DEN = "REVISIÓN"})
        plan.SaveChanges()
        html = Text.Encoding.UTF8.GetString(UtilNewsletter.GenerarBoletinUrbanismo(bd, plan, 7, 1, 2, Now).Ficheros.Fichero)
        Assert.Contains("COD=A4", html)
        ' With a single section, the approvals heading does not appear, yet the row does.
        Assert.DoesNotContain("Aprobaciones definitivas", html)
        ' The second save is what persists the mark for Id 4.
        plan.SaveChanges()
        Assert.Contains(4, PLANEAMIENTOEntities.NuevaConexion.publicacionesnewsletter.Select(Function(x) x.idTabla_Lestpla))
    End Sub

    <Fact>
    Public Async Function UrbanSolderelAPI_EntraConsultaYMarcaEnviadas() As Task
        Dim api As New UrbanSolderelAPI(Prefijo & "Planeamiento/")
        ' A wrong password gets 401 from the server, which the client raises as
        ' HttpRequestException.
        Await Assert.ThrowsAsync(Of Net.Http.HttpRequestException)(Function() api.LoginAsync("Newsletter", "otra"))
        Dim token = Await api.LoginAsync("Newsletter", "<PASSWORD>")

        Dim figuras = Await api.ObtenerFigurasAsync(token)
        Assert.Equal("PLAN PARCIAL", figuras.aprobadas.Single().tiposFigura.descTipoFigura)
        Assert.Equal("ÉCIJA", figuras.tramitacionesPrevias.Single().municipio.municipio)

        Assert.Equal(200, (Await api.MarcarFigurasEnviadasAsync(token, 100, New List(Of String) From {"F1"})).code)
        ' The stub records the fechaEnvio sent with the figure's code.
        Assert.Equal(100, _servidor.Enviadas("F1"))
        Assert.Empty((Await api.ObtenerFigurasAsync(token)).aprobadas)
        ' A token that was never issued gets 401 as well.
        Await Assert.ThrowsAsync(Of Net.Http.HttpRequestException)(Function() api.ObtenerFigurasAsync("caducado"))
    End Function

    <Fact>
    Public Async Function GenerarBoletinUrbanismoAPI_AmbasSeccionesYLuegoNada() As Task
        SembrarCOASVD()
        Dim pub = Await UtilNewsletter.GenerarBoletinUrbanismoAPI(7, 1, 2, Now, False, True)

        Dim html = Text.Encoding.UTF8.GetString(pub.Ficheros.Fichero)
        Assert.InRange(html.IndexOf("COD=F1"), html.IndexOf("Tramitación previa"), html.IndexOf("Aprobaciones definitivas"))
        Assert.InRange(html.IndexOf("COD=F2"), html.IndexOf("Aprobaciones definitivas"), html.Length)
        Assert.Contains(">Écija</td><td class=""fs-14 fila-2"">Estudio de detalle</td>", html)
        ' Generating the bulletin marks every figure it included as sent on the server.
        Assert.Equal({"F1", "F2"}, _servidor.Enviadas.Keys.OrderBy(Function(x) x))

        ' With figures in one list only, there is still a bulletin for the figures marked sent.
        _servidor.Enviadas.Remove("F1")
        html = Text.Encoding.UTF8.GetString((Await UtilNewsletter.GenerarBoletinUrbanismoAPI(7, 1, 2, Now, False, True)).Ficheros.Fichero)
        Assert.Contains("COD=F1", html)
        Assert.DoesNotContain("COD=F2", html)
        ' With every figure already sent, no bulletin is produced.
        Assert.Null(Await UtilNewsletter.GenerarBoletinUrbanismoAPI(7, 1, 2, Now, False, True))
    End Function

End Class
