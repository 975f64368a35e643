Imports bdCOASVD
Imports Microsoft.EntityFrameworkCore
Imports Xunit

Public Class NewsletterTests

    <Fact>
    Public Sub CrearNuevoNewsletter_ReuneLoPendienteYLosBoletines()
        Dim bd = SembrarCOASVD()
        Publicacion(bd, "Pendiente", "cultura")
        Publicacion(bd, "Programada", "cultura", Now.AddDays(1))
        Publicacion(bd, "Retirada", "cultura").FechaBajada = Now
        Publicacion(bd, "Enviada", "cultura").FechaNewsletter = Now
        bd.Ficheros.Add(New Ficheros With {.Descripcion = "TEXTO_AGREGADO_BOLETIN_URBANISMO", .Fichero = Text.Encoding.UTF8.GetBytes("<p>Texto agregado</p>")})
        bd.SaveChanges()
        SembrarPlaneamiento()
        SembrarConcursos()

        Dim avisos = ""
        ' The first newsletter is named nº41, and afterwards ENUMNEWS.ORDEN holds 42 while the
        ' second call produces nº42, so each call takes its number from that counter and then
        ' advances it by one.
        Assert.Equal("Newsletter nº41", UtilNewsletter.CrearNuevoNewsletter(avisos).Nombre)
        ' An empty avisos string here means no warning text came back while the newsletter was
        ' being assembled.
        Assert.Equal("", avisos)

        ' A fresh context reads what was actually committed, not the entities still tracked by the
        ' seeding context.
        Using bdNueva As New COASVDEntities
            Dim publicaciones = bdNueva.newsletter.Single().NewsletterPublicacionesWeb.Select(Function(x) x.PublicacionesWeb).ToList()
            ' The titles are sorted before comparing because their link order is not part of the
            ' contract. The two generated bulletins carry today's short date, and only "Pendiente"
            ' survives among the four cultura publications: the scheduled, withdrawn and already
            ' sent ones are left out.
            Assert.Equal({"Boletín de concursos, " & Today.ToShortDateString, "Boletín de urbanismo, " & Today.ToShortDateString, "Pendiente"}, publicaciones.Select(Function(x) x.Titulo).OrderBy(Function(x) x))
            Assert.All(publicaciones, Sub(x) Assert.NotNull(x.FechaNewsletter))
            Assert.StartsWith("<p>Texto agregado</p>", Text.Encoding.UTF8.GetString(publicaciones.Single(Function(x) x.Titulo.StartsWith("Boletín de urbanismo")).Ficheros.Fichero))
            ' Besides the counter, the run clears the minimum planning bulletin date and deletes
            ' the extra-text file it prepended to the planning bulletin.
            Assert.Equal(42, bdNueva.Enumeraciones.Single(Function(x) x.Codigo = "ENUMNEWS.ORDEN").ValorNumerico1)
            Assert.Null(bdNueva.Enumeraciones.Single(Function(x) x.Codigo = "CONF.FECMINBOLPLA").Fecha1)
            Assert.False(bdNueva.Ficheros.Any(Function(x) x.Descripcion = "TEXTO_AGREGADO_BOLETIN_URBANISMO"))
        End Using
        ' The planning and competitions databases are updated in the same run, so these counts
        ' check side effects outside COASVD.
        Assert.Equal(3, New bdPlaneamiento.PLANEAMIENTOEntities().publicacionesnewsletter.Count())
        Assert.Equal(1, New bdOficinaConcursos.OFICINACONCURSOSEntities().publicaciones.Count(Function(x) x.FechaCircular Is Nothing))

        ' The avisos argument is optional. Everything pending already has FechaNewsletter set, so
        ' a second run links no publications but still consumes a number.
        Dim segundo = UtilNewsletter.CrearNuevoNewsletter()
        Assert.Equal("Newsletter nº42", segundo.Nombre)
        Assert.Empty(segundo.NewsletterPublicacionesWeb)
    End Sub

    <Fact>
    Public Sub CrearNuevoNewsletter_DevuelveEnAvisosLaRespuestaDelServicio()
        Dim bd = SembrarCOASVD()
        bd.Ficheros.Add(New Ficheros With {.Descripcion = "TEXTO_AGREGADO_BOLETIN_URBANISMO", .Fichero = Text.Encoding.UTF8.GetBytes("<p>Texto agregado</p>")})
        bd.SaveChanges()
        SembrarConcursos()
        Dim plan As New bdPlaneamiento.PLANEAMIENTOEntities
        ' The trigger stays disabled only for this test, and the Finally block re-enables it even
        ' when an assertion fails.
        plan.Database.ExecuteSqlRaw("ALTER TABLE acciones DISABLE TRIGGER actualizacion_planeamiento")
        Try
            ' This polls every 200 ms until a row with a null Respuesta appears and fills it in.
            ' ExecuteSqlRaw returns the affected row count, so the loop stops after the first
            ' successful update.
            Dim servicio = Task.Run(Sub()
                                        Do Until plan.Database.ExecuteSqlRaw("UPDATE acciones SET ""Respuesta"" = 'Sin conexión con el servidor' WHERE ""Respuesta"" IS NULL") > 0
                                            Threading.Thread.Sleep(200)
                                        Loop
                                    End Sub)
            Dim avisos = ""
            Assert.Equal("Newsletter nº41", UtilNewsletter.CrearNuevoNewsletter(avisos).Nombre)
            ' The service's reply reaches the caller unchanged through the ByRef avisos argument.
            Assert.Equal("Sin conexión con el servidor", avisos)
            ' No planning bulletin used the extra text, so it stays for the next one.
            Assert.True(New COASVDEntities().Ficheros.Any(Function(x) x.Descripcion = "TEXTO_AGREGADO_BOLETIN_URBANISMO"))
        Finally
            plan.Database.ExecuteSqlRaw("ALTER TABLE acciones ENABLE TRIGGER actualizacion_planeamiento")
        End Try
    End Sub

    ''' <summary>
    ''' This builds newsletter nº5 with publications in two categories, including an older one in
    ''' boletines-urbanismo, to exercise the ordering rules.
    ''' </summary>
    Private Shared Sub GuardarNewsletter()
        Dim bd = SembrarCOASVD()
        Dim news As New newsletter With {.Nombre = "Newsletter nº5", .FechaAlta = Now}
        For Each pub In {Publicacion(bd, "Noticia de urbanismo", "urbanismo", Now), Publicacion(bd, "Boletín anterior", "boletines-urbanismo", Now.AddDays(-3)), Publicacion(bd, "Exposición", "cultura", Now)}
            news.NewsletterPublicacionesWeb.Add(New NewsletterPublicacionesWeb With {.PublicacionesWeb = pub})
        Next
        bd.AddTonewsletter(news)
        bd.SaveChanges()
    End Sub

    <Fact>
    Public Sub ObtenerHtmlNewsletter_CategoriasPorOrdenConLosBoletinesPrimero()
        GuardarNewsletter()
        Dim bd As New COASVDEntities
        Dim html = UtilNewsletter.ObtenerHtmlNewsletter(bd, bd.newsletter.Single(), "https://web.example")

        ' The header is upper-cased and categories come alphabetically. Within Urbanismo the
        ' bulletin precedes the newer news item, and the logo closes the footer.
        AssertEnOrden(html, "NEWSLETTER Nº5", ">Cultura</h2>", "Exposición", ">Urbanismo</h2>", "Boletín anterior", "Noticia de urbanismo", "LogoSolderel.png")
        ' With no subscriptions passed, no unsubscribe text is rendered.
        Assert.DoesNotContain("date de baja", html)
    End Sub

    <Fact>
    Public Sub ObtenerHtmlNewsletter_SoloLoSuscritoConSuEnlaceDeBaja()
        GuardarNewsletter()
        Dim bd As New COASVDEntities
        Dim news = bd.newsletter.Single()
        ' An idColegiado marks a member subscriber, while Nothing marks an email-only subscriber.
        ' Both kinds share the same email.
        Dim suscribir = Function(codigo As String, idColegiado As Integer?) New List(Of suscripciones) From {New suscripciones With {.idTipoCategoria = bd.TiposCategoriasPublicacionesWeb.Single(Function(x) x.Codigo = codigo).idTipoCategoria, .idColegiado = idColegiado, .emails = "socio@ejemplo.es"}}

        Dim colegiado = UtilNewsletter.ObtenerHtmlNewsletter(bd, news, "https://web.example", suscribir("cultura", 12))
        Assert.Contains("Exposición", colegiado)
        Assert.DoesNotContain("Noticia de urbanismo", colegiado)
        Assert.Contains("href=""https://web.example/NewsletterColegiado.aspx"">AQUÍ", colegiado)

        Dim correo = UtilNewsletter.ObtenerHtmlNewsletter(bd, news, "https://web.example", suscribir("cultura", Nothing))
        Assert.Contains("href=""https://web.example/NewsletterCancelar.aspx?e=" & UtilNewsletter.CodificarUrlBase64("socio@ejemplo.es") & """", correo)

        ' When none of the subscribed categories appear in the newsletter, the result is an empty
        ' string rather than an empty page.
        Assert.Equal("", UtilNewsletter.ObtenerHtmlNewsletter(bd, news, "https://web.example", suscribir("concursos", 12)))
    End Sub

    <Fact>
    Public Sub ObtenerHtmlNewsletterLibre_CabeceraMargenesYPieSegunSusMarcas()
        Vaciar()
        Using bd As New COASVDEntities
            bd.AddTonewsletter(New newsletter With {.Nombre = "Especial", .FechaAlta = Now, .FechaEnvioProgramado = Today, .IncluirCabecera = True, .QuitarFecha = False, .IncluirMargenes = True, .IncluirPie = True,
                                                    .Ficheros = New Ficheros With {.Fichero = Text.Encoding.UTF8.GetBytes("<p>Felices fiestas</p>")}})
            bd.SaveChanges()
        End Using
        Dim news = New COASVDEntities().newsletter.Single()

        ' All four layout flags are on, so the output includes the doctype, the upper-cased name
        ' header, the padded margins and the footer table.
        Dim html = UtilNewsletter.ObtenerHtmlNewsletterLibre("https://web.example", news)
        Assert.StartsWith("<!DOCTYPE html>", html)
        Assert.Contains(">ESPECIAL</h1><span class=""fechaNewsletter""", html)
        Assert.Contains("padding-bottom:45px""><p>Felices fiestas</p></div></div><div class=""piesito""", html)
        Assert.EndsWith("</table></div></body></html>", html)

        ' Only the in-memory entity changes. The method renders the object it receives, so nothing
        ' needs saving first.
        news.IncluirCabecera = False
        news.IncluirMargenes = False
        news.IncluirPie = False
        ' With every flag off, only the stored body and the closing tags remain.
        Assert.Equal("<p>Felices fiestas</p></body></html>", UtilNewsletter.ObtenerHtmlNewsletterLibre("https://web.example", news))
    End Sub

    <Fact>
    Public Sub UrlBase64_SinRellenoYSeguraEnEnlaces()
        ' Six bytes give eight characters with no padding. "???" maps to 15,51,60,63 and "~~~" to
        ' 31,39,57,62, so indices 63 and 62 come out as '_' and '-' instead of '/' and '+'.
        Assert.Equal("Pz8_fn5-", UtilNewsletter.CodificarUrlBase64("???~~~"))
        Assert.Equal("???~~~", UtilNewsletter.DecodificarUrlBase64("Pz8_fn5-"))
        ' Two bytes encode to three characters and one byte to two, so the decoder must accept
        ' lengths that are not a multiple of four and have no '='.
        Assert.Equal("ab", UtilNewsletter.DecodificarUrlBase64("YWI"))
        Assert.Equal("a", UtilNewsletter.DecodificarUrlBase64("YQ"))
    End Sub

End Class
