Imports bdOficinaConcursos
Imports Xunit

''' <summary>
''' The tests run against the real PostgreSQL databases that the environment variables point at,
''' which each test empties and reseeds.
''' </summary>
Public Class BoletinConcursosTests

    <Fact>
    Public Sub GenerarBoletinConcursos_SeccionesEnOrdenYMarcaLoCirculado()
        ' SembrarCOASVD empties all three databases, so the tender seed must come after it, not
        ' before.
        Dim bd = SembrarCOASVD()
        SembrarConcursos()
        Dim bdOC = Utilidades.NuevaConexion
        Dim pub = UtilNewsletter.GenerarBoletinConcursos(bd, bdOC, 7, 1, 2, Now)

        Dim html = Text.Encoding.UTF8.GetString(pub.Ficheros.Fichero)
        ' The expected order: the note first, then new tenders grouped by ambit (Sevilla and
        ' Córdoba, then the national one), then the action section, the awards, the updates to
        ' open calls, and the legend last.
        AssertEnOrden(html, "<i>Los datos incluidos", "NUEVAS LICITACIONES", "Concurso en Sevilla", "Concurso en Córdoba", "Concurso nacional",
                      "ACCIONES SOLDEREL", "Concurso con acción", "PREMIOS Y CERTÁMENES", "Premio internacional",
                      "INFORMACIÓN SOBRE CONVOCATORIAS EN CURSO", "Concurso ampliado", "leyendaConc")
        ' "Concurso con acción" has two updates, ACCIÓN SOLDEREL and ACCIÓN SOLDEREL FINALIZADA,
        ' but must appear only once.
        Assert.Equal(html.IndexOf("Concurso con acción"), html.LastIndexOf("Concurso con acción"))
        ' That publication's FechaListoEnvio is Nothing, so it is not ready to be sent.
        Assert.DoesNotContain("Concurso sin terminar", html)
        ' Sevilla's colour FF000080 gives rgb(255,0,0) in the table cell with the alpha dropped,
        ' while the check further on expects the raw #FF000080 elsewhere in the HTML.
        Assert.Contains("background-color:rgb(255,0,0)"">Sevilla</td>", html)
        For Each leyenda In {"Sevilla", "Andalucía", "Nacional", "Internacional"}
            Assert.Contains("<p style=""margin:0"">" & leyenda & "</p>", html)
        Next
        Assert.Contains("background-color:#FF000080", html)
        Assert.Equal("Boletín de concursos, " & Today.ToShortDateString, pub.Titulo)

        ' Saving the tender context persists whatever the generation changed; a new context then
        ' reads it back from the database rather than from the tracker.
        bdOC.SaveChanges()
        Dim bdNueva = Utilidades.NuevaConexion
        ' Only "Concurso sin terminar" must still lack FechaCircular, and every update must now
        ' have one.
        Assert.Equal(1, bdNueva.publicaciones.Count(Function(x) x.FechaCircular Is Nothing))
        Assert.False(bdNueva.modificaciones.Any(Function(x) x.FechaCircular Is Nothing))
        ' An update to a publication with no ambit is not in the bulletin.
        Dim sinAmbito As New publicaciones With {.Titulo = "Sin ámbito", .idDescriptor = bdNueva.descriptores.First().idDescriptor, .FechaCircular = Now}
        sinAmbito.modificaciones.Add(New modificaciones With {.idTipoAviso = bdNueva.tiposavisos.First(Function(x) x.Aviso = "AMPLIACIÓN DE PLAZO").idTipoAviso, .VisibleEnWeb = True, .FechaListoEnvio = Now})
        bdNueva.publicaciones.Add(sinAmbito)
        bdNueva.SaveChanges()
        ' The only pending update belongs to a publication with no ambit, so nothing is left to
        ' send and the result is Nothing.
        Assert.Null(UtilNewsletter.GenerarBoletinConcursos(bd, bdNueva, 7, 1, 2, Now))
    End Sub

    ''' <summary>
    ''' Works on entities built in memory, without touching the database.
    ''' </summary>
    <Fact>
    Public Sub ObtenerZonaBoletin_AgrupaPorAmbitoYOmiteLoQueNoEncaja()
        Dim nacional As New ambitos With {.idAmbito = 1, .Descripcion = "NACIONAL", .ColorFondoRGBA = "0000FFFF"}
        Dim andalucia As New ambitos With {.idAmbito = 2, .Descripcion = "ANDALUCÍA", .ColorFondoRGBA = "00FF00FF", .idAmbitoPadre = 1, .ambitos2 = nacional}
        Dim sevilla As New ambitos With {.idAmbito = 3, .Descripcion = "SEVILLA", .ColorFondoRGBA = "FF0000FF", .idAmbitoPadre = 2, .ambitos2 = andalucia}
        Dim madrid As New ambitos With {.idAmbito = 4, .Descripcion = "MADRID", .ColorFondoRGBA = "0000FFFF", .idAmbitoPadre = 1, .ambitos2 = nacional}
        Dim internacional As New ambitos With {.idAmbito = 5, .Descripcion = "INTERNACIONAL", .ColorFondoRGBA = "FFFF00FF"}
        Dim suelto As New ambitos With {.idAmbito = 6, .Descripcion = "SIN GRUPO", .ColorFondoRGBA = "FFFFFFFF"}
        Dim francia As New ambitos With {.idAmbito = 7, .Descripcion = "FRANCIA", .ColorFondoRGBA = "FFFF00FF", .idAmbitoPadre = 5, .ambitos2 = internacional}
        ' The ambits are listed out of order, so the order asserted below comes from the grouping,
        ' not from the input.
        Dim publicaciones = {internacional, suelto, nacional, madrid, andalucia, sevilla, francia}.Select(Function(a) New publicaciones With {.idAmbito = a.idAmbito, .ambitos = a, .Titulo = "Concurso " & a.Descripcion}).ToList()

        ' The ids 2, 1 and 5 are those of ANDALUCÍA, NACIONAL and INTERNACIONAL.
        Dim html = UtilNewsletter.ObtenerZonaBoletin("CONCURSOS", publicaciones, 2, 1, 5)
        ' Each child comes before its parent's own tender: SEVILLA before ANDALUCÍA, MADRID before
        ' NACIONAL and FRANCIA before INTERNACIONAL.
        AssertEnOrden(html, "Concurso SEVILLA", "Concurso ANDALUCÍA", "Concurso MADRID", "Concurso NACIONAL", "Concurso FRANCIA", "Concurso INTERNACIONAL")
        Assert.Equal(html.IndexOf("Concurso FRANCIA"), html.LastIndexOf("Concurso FRANCIA"))
        ' Ambit 6 has no parent and is not among the ids given, so its tender is left out.
        Assert.DoesNotContain("SIN GRUPO", html)
        ' An empty list gives an empty string, without even the heading.
        Assert.Equal("", UtilNewsletter.ObtenerZonaBoletin("CONCURSOS", New List(Of publicaciones), 2, 1, 5))
    End Sub

End Class
