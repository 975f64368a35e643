Imports bdCOASVD
Imports bdOficinaConcursos
Imports Microsoft.EntityFrameworkCore
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Empties the three databases and stores the rows that the tests share.</summary>
Module Datos

    ''' <summary>Each text is in the HTML, in the order given.</summary>
    Sub AssertEnOrden(html As String, ParamArray textos As String())
        ' IndexOf gives the first occurrence, or -1 when the text is missing.
        Dim posiciones = textos.Select(Function(texto) html.IndexOf(texto)).ToList()
        Assert.DoesNotContain(-1, posiciones)
        ' The positions must already be in ascending order: {10, 42, 30} fails, because sorting
        ' gives {10, 30, 42}.
        Assert.Equal(posiciones.OrderBy(Function(x) x), posiciones)
    End Sub

    Sub Vaciar()
        For Each bd As DbContext In {New COASVDEntities, New bdPlaneamiento.PLANEAMIENTOEntities, New OFICINACONCURSOSEntities}
            bd.Database.ExecuteSqlRaw("DO $$ BEGIN EXECUTE (SELECT 'TRUNCATE ' || string_agg(format('%I', tablename), ',') || ' RESTART IDENTITY CASCADE' FROM pg_tables WHERE schemaname = 'public'); END $$")
        Next
    End Sub

    ''' <summary>Publication 7 (NOTICIAS), the enumerations, the bulletin categories and images.</summary>
    Function SembrarCOASVD() As COASVDEntities
        ' Empties all three databases, so any seed for the other two must run after this.
        Vaciar()
        Dim bd As New COASVDEntities
        Dim plbol As New Enumeraciones With {.Codigo = "TIPFIC.PLBOL"}
        bd.Enumeraciones.AddRange(plbol, New Enumeraciones With {.Codigo = "TIPFIC.HTMLPUB"},
                                  New Enumeraciones With {.Codigo = "CONF.FECMINBOLPLA", .Fecha1 = Now.AddDays(-1)},
                                  New Enumeraciones With {.Codigo = "ENUMNEWS.ORDEN", .ValorNumerico1 = 41})
        ' plbol must be saved before the files are added, because Ficheros.idTipo is a plain id
        ' with no navigation to take its generated key from.
        bd.SaveChanges()
        For Each descripcion In {"IMAGEN_BOLETIN_URBANISMO", "IMAGEN_BOLETIN_CONCURSOS"}
            bd.Ficheros.Add(New Ficheros With {.Descripcion = descripcion, .idTipo = plbol.idEnumeracion})
        Next
        Dim urbanismo As New TiposCategoriasPublicacionesWeb With {.Codigo = "urbanismo", .Descripcion = "Urbanismo", .GrupoNewsletter = True, .Orden = 2}
        Dim concursos As New TiposCategoriasPublicacionesWeb With {.Codigo = "concursos", .Descripcion = "Concursos", .GrupoNewsletter = True, .Orden = 3}
        bd.TiposCategoriasPublicacionesWeb.AddRange(urbanismo, concursos, New TiposCategoriasPublicacionesWeb With {.Codigo = "cultura", .Descripcion = "Cultura", .GrupoNewsletter = True, .Orden = 1})
        ' The parent categories are saved first so that their generated idTipoCategoria can go
        ' into the children's idCategoriaPadre.
        bd.SaveChanges()
        bd.TiposCategoriasPublicacionesWeb.AddRange(New TiposCategoriasPublicacionesWeb With {.Codigo = "boletines-urbanismo", .Descripcion = "Boletines de urbanismo", .idCategoriaPadre = urbanismo.idTipoCategoria},
                                                    New TiposCategoriasPublicacionesWeb With {.Codigo = "boletines-concursos", .Descripcion = "Boletines de concursos", .idCategoriaPadre = concursos.idTipoCategoria})
        bd.PublicacionesWeb.Add(New PublicacionesWeb With {.idPublicacionWeb = 7, .Codigo = "NOTICIAS", .Titulo = "Noticias"})
        bd.SaveChanges()
        ' Inserting the explicit key 7 does not move the serial sequence, so the next generated
        ' ids would run 1, 2 and so on and collide at 7; setval makes the next one 8.
        bd.Database.ExecuteSqlRaw("SELECT setval(pg_get_serial_sequence('""PublicacionesWeb""', 'idPublicacionWeb'), 7)")
        Return bd
    End Function

    Function Publicacion(bd As COASVDEntities, titulo As String, codigoCategoria As String, Optional fecha As DateTime? = Nothing) As PublicacionesWeb
        Dim pub As New PublicacionesWeb With {.Titulo = titulo, .idPublicacionPadre = 7, .FechaPublicacion = fecha}
        ' First throws if no category has that code, so SembrarCOASVD must run first. The
        ' publication is only tracked until the caller saves.
        pub.CategoriaPublicacionesWeb.Add(New CategoriaPublicacionesWeb With {.idcategoria = bd.TiposCategoriasPublicacionesWeb.First(Function(x) x.Codigo = codigoCategoria).idTipoCategoria})
        bd.PublicacionesWeb.Add(pub)
        Return pub
    End Function

    ''' <summary>Planning rows: approvals 1 and 2, processings 2 and 3; id 1 was already sent.</summary>
    Sub SembrarPlaneamiento()
        Using bd As New bdPlaneamiento.PLANEAMIENTOEntities
            bd.BoletinAprobaciones.AddRange(New bdPlaneamiento.BoletinAprobaciones With {.Id = 1, .MUN = "CARMONA", .FIG = "PGOU", .COD = "A1", .DEN = "YA ENVIADA"},
                                            New bdPlaneamiento.BoletinAprobaciones With {.Id = 2, .MUN = "DOS HERMANAS", .FIG = "PLAN PARCIAL", .COD = "A2", .DEN = "SECTOR NORTE"})
            bd.BoletinTramitaciones.AddRange(New bdPlaneamiento.BoletinTramitaciones With {.Id = 2, .MUN = "DOS HERMANAS", .FIG = "PLAN PARCIAL", .COD = "A2", .DEN = "SECTOR NORTE"},
                                             New bdPlaneamiento.BoletinTramitaciones With {.Id = 3, .MUN = "ÉCIJA", .COD = "T3", .DEN = "ESTUDIO DE DETALLE"})
            ' Marks approval 1 as already sent.
            bd.publicacionesnewsletter.Add(New bdPlaneamiento.publicacionesnewsletter With {.idTabla_Lestpla = 1})
            bd.SaveChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Ambits SEVILLA and CÓRDOBA (in ANDALUCÍA, in NACIONAL) and INTERNACIONAL; new tenders in
    ''' three of them, an award, a Solderel action with two updates and an update to an open call.
    ''' </summary>
    Sub SembrarConcursos()
        Using bd As New OFICINACONCURSOSEntities
            Dim nacional As New ambitos With {.Descripcion = "NACIONAL", .ColorFondoRGBA = "0000FFFF"}
            ' The ambits are linked through the navigation, not through ids; SaveChanges inserts
            ' them with the publications that use them and fills idAmbitoPadre.
            Dim andalucia As New ambitos With {.Descripcion = "ANDALUCÍA", .ColorFondoRGBA = "00FF00FF", .ambitos2 = nacional}
            Dim sevilla As New ambitos With {.Descripcion = "SEVILLA", .ColorFondoRGBA = "FF000080", .ambitos2 = andalucia}
            Dim cordoba As New ambitos With {.Descripcion = "CÓRDOBA", .ColorFondoRGBA = "00FF00FF", .ambitos2 = andalucia}
            Dim internacional As New ambitos With {.Descripcion = "INTERNACIONAL", .ColorFondoRGBA = "FFFF00FF"}
            Dim concursos As New descriptores With {.Descripcion = "CONCURSOS", .Titulo = "Concursos", .Orden = 1}
            Dim premios As New descriptores With {.Descripcion = "PREMIOS", .Titulo = "PREMIOS Y CERTÁMENES", .Orden = 2}
            Dim accion As New tiposavisos With {.Aviso = "ACCIÓN SOLDEREL"}
            Dim finalizada As New tiposavisos With {.Aviso = "ACCIÓN SOLDEREL FINALIZADA"}
            Dim ampliacion As New tiposavisos With {.Aviso = "AMPLIACIÓN DE PLAZO"}
            bd.tiposavisos.AddRange(accion, finalizada, ampliacion)
            ' The notice types are saved first because modificaciones.idTipoAviso is a plain id,
            ' read below from the generated keys.
            bd.SaveChanges()
            ' One time an hour back, used both as the ready date and as the circulated date.
            Dim listo = Now.AddHours(-1)
            Dim publicar = Function(titulo As String, ambito As ambitos, descriptor As descriptores, circular As DateTime?)
                               ' EnlaceWeb gets the title's length as text: "Concurso nacional"
                               ' gives "17".
                               Dim pub As New publicaciones With {.Titulo = titulo, .EnlaceWeb = titulo.Length.ToString, .ambitos = ambito, .descriptores = descriptor, .VisibleEnWeb = True, .FechaListoEnvio = listo, .FechaCircular = circular}
                               bd.publicaciones.Add(pub)
                               Return pub
                           End Function
            publicar("Concurso nacional", nacional, concursos, Nothing)
            publicar("Concurso en Córdoba", cordoba, concursos, Nothing)
            publicar("Concurso en Sevilla", sevilla, concursos, Nothing)
            publicar("Premio internacional", internacional, premios, Nothing)
            ' Already circulated itself, but its two updates below are not.
            Dim conAccion = publicar("Concurso con acción", andalucia, concursos, listo)
            Dim ampliado = publicar("Concurso ampliado", internacional, concursos, listo)
            ' Clearing FechaListoEnvio after creation leaves this one not ready to be sent.
            publicar("Concurso sin terminar", sevilla, concursos, Nothing).FechaListoEnvio = Nothing
            For Each aviso In {accion, finalizada}
                conAccion.modificaciones.Add(New modificaciones With {.idTipoAviso = aviso.idTipoAviso, .VisibleEnWeb = True, .FechaListoEnvio = listo})
            Next
            ampliado.modificaciones.Add(New modificaciones With {.idTipoAviso = ampliacion.idTipoAviso, .VisibleEnWeb = True, .FechaListoEnvio = listo})
            bd.SaveChanges()
        End Using
    End Sub

End Module
