' Builds and renders email newsletters. CrearNuevoNewsletter opens three entity contexts. It
' gathers pending web publications and can add a planning bulletin, built after a polled
' background refresh, and a tenders bulletin. It then links everything to a new numbered
' newsletter. The bulletin builders only queue changes (mark rows, FechaCircular stamps) in the
' contexts they receive, so they must run before the final SaveChanges calls, which commit them.
' ObtenerHtmlNewsletter renders a stored newsletter by category, four items per row, between
' CabeceraNewsletter and PieNewsletter. GenerarBoletinUrbanismoAPI builds the planning bulletin
' from a remote API instead of the planning database.
Imports tsl5.Extensiones.StringExtensions
Imports bdOficinaConcursos
Imports bdCOASVD

''' <summary>
''' All members are Shared and the class keeps no fields, so each call works only with the contexts
''' and values it is given or opens itself.
''' </summary>
Public Class UtilNewsletter

    ''' <summary>
    ''' Returns the new newsletter after it has been saved. Avisos is overwritten only when the
    ''' planning refresh times out or answers something other than "OK", and the newsletter is still
    ''' built in those cases. Any exception is rethrown as a new Exception with the same message and
    ''' the original as inner exception.
    ''' </summary>
    Public Shared Function CrearNuevoNewsletter(Optional ByRef Avisos As String = "") As bdCOASVD.newsletter


        Try
            ' The three contexts live for the whole call: the helpers queue changes in them, and
            ' the three SaveChanges calls at the end commit those changes.
            Dim bd As COASVDEntities = bdCOASVD.Utilidades.NuevoContextoCOASVD
            Dim bdUrbanismo = bdPlaneamiento.PLANEAMIENTOEntities.NuevaConexion
            Dim bdConcursos = bdOficinaConcursos.Utilidades.NuevaConexion
            ' Pending items are children of parent publication 7 that have no FechaNewsletter, no
            ' FechaBajada, and a FechaPublicacion that is empty or not in the future, newest id
            ' first. The list is materialized here, so bulletins created later are not picked up
            ' by this query and are appended by hand.
            Dim publis = bd.PublicacionesWeb.Where(Function(x) x.idPublicacionPadre = 7 And x.FechaNewsletter = Nothing And x.FechaBajada = Nothing AndAlso (x.FechaPublicacion.HasValue = False OrElse x.FechaPublicacion.Value <= Now())).OrderByDescending(Function(x) x.idPublicacionWeb).ToList
            ' One timestamp is shared by both bulletins as their FechaPublicacion and
            ' FechaNewsletter, so they carry the same send time.
            Dim fechaEnvio As DateTime = DateTime.Now

            ' First throws when a lookup code is missing, and the exception is rewrapped by the
            ' Catch below, so these configuration rows must exist before a newsletter can be
            ' built.
            Dim idTipoFicheroHtml = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPFIC.HTMLPUB").idEnumeracion
            Dim idPadre = bd.PublicacionesWeb.Where(Function(x) x.Codigo = "NOTICIAS").First.idPublicacionWeb
            ' Fecha1 of this configuration row gates the planning bulletin: it is built only when
            ' Fecha1 is not later than now, and Fecha1 is set to Nothing once a bulletin has been
            ' attached.
            Dim confFechaBoletinUrbanismo = bd.Enumeraciones.First(Function(x) x.Codigo = "CONF.FECMINBOLPLA")


                'Generar Boletin urbanismo

                '1 - Actualizamos base de datos con las tramitaciones y aprobaciones del dia
                If (confFechaBoletinUrbanismo.Fecha1 <= Now) Then
                    ' Holds the Respuesta text read back from the queued action; an empty value
                    ' means no answer arrived within the time limit.
                    Dim respuesta As String
                ' The action row is saved immediately so it gets its idAccion, which the polling
                ' loop below uses to find it again. The code never writes Respuesta itself; it
                ' only reads it.
                Dim acc As New bdPlaneamiento.acciones
                bdUrbanismo.acciones.AddObject(acc)
                acc.Accion = "MDBASQLSERVER_NL"
                acc.FechaCreacion = Now
                bdUrbanismo.SaveChanges()
                Dim idAccion = acc.idAccion

                ' The loop reads, then sleeps 10 seconds, then checks the clock, so it ends after
                ' the first read that is not empty or once more than 20 minutes have passed, which
                ' is about 121 reads when no answer arrives.
                Dim t1 = Now
                respuesta = ""
                While 1 = 1
                    ' A new context is opened on each pass, so the read goes to the database
                    ' instead of returning the copy already tracked by an earlier context.
                    Dim plan = bdPlaneamiento.PLANEAMIENTOEntities.NuevaConexion
                    Dim accionLeida = plan.acciones.First(Function(x) x.idAccion = idAccion)
                    respuesta = accionLeida.Respuesta.NothingAVacio
                    If respuesta <> "" Then Exit While
                    Threading.Thread.Sleep(10000) 'Sleep 10 segundos
                    If (Now.Subtract(t1).TotalMinutes > 20) Then Exit While
                End While
                ' Empty answer gives the timeout warning, any other text than "OK" is passed
                ' through as the warning, and "OK" leaves Avisos untouched; the bulletin is built
                ' in all three cases.
                If respuesta = "" Then
                    Avisos = "La actualización de datos de la bd de planeamiento ha superado los 20 minutos"
                ElseIf respuesta <> "OK" Then
                    Avisos = respuesta
                End If

                Dim idTipoCategoriaBoletin = bd.TiposCategoriasPublicacionesWeb.First(Function(x) x.Codigo = "boletines-urbanismo").idTipoCategoria

                ' GenerarBoletinUrbanismo only queues publicacionesnewsletter rows in bdUrbanismo;
                ' they are committed by the bdUrbanismo.SaveChanges at the end of this method.
                Dim publicacionPadre = GenerarBoletinUrbanismo(bd, bdUrbanismo, idPadre, idTipoCategoriaBoletin, idTipoFicheroHtml, fechaEnvio)
                If publicacionPadre IsNot Nothing Then
                    ' Adding the bulletin, clearing the gate date and deleting the extra text are
                    ' saved together in this SaveChanges, before the newsletter itself is saved.
                    bd.AddToPublicacionesWeb(publicacionPadre)
                    confFechaBoletinUrbanismo.Fecha1 = Nothing
                    ' The stored extra text has now been used by this planning bulletin, so it is
                    ' deleted.
                    Dim publicacionTextoBoletin = bd.Ficheros.FirstOrDefault(Function(x) x.Descripcion = "TEXTO_AGREGADO_BOLETIN_URBANISMO")
                    If publicacionTextoBoletin IsNot Nothing Then
                        bd.DeleteObject(publicacionTextoBoletin)
                    End If
                    bd.SaveChanges()
                    ' Appending the bulletin to publis makes the loop below link it to the
                    ' newsletter and stamp its FechaNewsletter again.
                    publis.Add(publicacionPadre)
                End If
            End If


            Dim idTipoCategoriaBoletinConcursos = bd.TiposCategoriasPublicacionesWeb.First(Function(x) x.Codigo = "boletines-concursos").idTipoCategoria
            ' Building the tenders bulletin sets FechaCircular on tracked rows in bdConcursos even
            ' though nothing is saved there yet; the bdConcursos.SaveChanges at the end commits
            ' those stamps.
            Dim publicacionPadreConcursos = GenerarBoletinConcursos(bd, bdConcursos, idPadre, idTipoCategoriaBoletinConcursos, idTipoFicheroHtml, fechaEnvio)
            If publicacionPadreConcursos IsNot Nothing Then
                bd.AddToPublicacionesWeb(publicacionPadreConcursos)
                bd.SaveChanges()
                publis.Add(publicacionPadreConcursos)
            End If

            ' The counter row supplies the issue number: with ValorNumerico1 = 41 the name becomes
            ' "Newsletter nº41" and the row holds 42, which is saved by the following
            ' bd.SaveChanges.
            Dim ordenNewsletter = bd.Enumeraciones.First(Function(x) x.Codigo = "ENUMNEWS.ORDEN")


            Dim nuevoNewsletter As New newsletter
            nuevoNewsletter.FechaAlta = DateTime.Now
            nuevoNewsletter.FechaEnvioProgramado = Nothing
            nuevoNewsletter.Nombre = "Newsletter nº" & ordenNewsletter.ValorNumerico1.ToString()
            ordenNewsletter.ValorNumerico1 = ordenNewsletter.ValorNumerico1 + 1


            ' Each pending item gets a link row, and its FechaNewsletter is set so the selection
            ' query no longer returns it on the next run.
            For Each pub In publis
                Dim InsertPublicacion As NewsletterPublicacionesWeb
                InsertPublicacion = New NewsletterPublicacionesWeb
                InsertPublicacion.idPublicacionWeb = pub.idPublicacionWeb
                nuevoNewsletter.NewsletterPublicacionesWeb.Add(InsertPublicacion)
                pub.FechaNewsletter = DateTime.Now
            Next
            bd.AddTonewsletter(nuevoNewsletter)

            ' The three contexts are committed one after another in this order, each by its own
            ' SaveChanges, so if a later save throws, the earlier ones are already stored.
            bd.SaveChanges()
            bdConcursos.SaveChanges()
            bdUrbanismo.SaveChanges()

            Return nuevoNewsletter

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)

        End Try

    End Function

    ''' <summary>
    ''' Builds the planning bulletin from the BoletinAprobaciones and BoletinTramitaciones rows that
    ''' are not yet in publicacionesnewsletter. A mark row is queued in bdUrbanismo for every
    ''' rendered id. Nothing is saved here; the caller's final save commits the marks.
    ''' </summary>
    Public Shared Function GenerarBoletinUrbanismo(bd As bdCOASVD.COASVDEntities, bdUrbanismo As bdPlaneamiento.PLANEAMIENTOEntities, idPadre As Integer, idCategoria As Integer, idTipo As Integer, fechaEnvio As DateTime) As bdCOASVD.PublicacionesWeb

        Dim fechacreacion As DateTime = DateTime.Now
        Dim htmlBoletines As String = ""


        Dim listPubliciones As New List(Of Integer)

        ' Both tables are read in full, sorted by MUN, and filtered in memory against the ids
        ' already published.
        Dim aprobaciones As List(Of bdPlaneamiento.BoletinAprobaciones) = bdUrbanismo.BoletinAprobaciones.OrderBy(Function(x) x.MUN).ToList
        Dim tramitaciones As List(Of bdPlaneamiento.BoletinTramitaciones) = bdUrbanismo.BoletinTramitaciones.OrderBy(Function(x) x.MUN).ToList

        ' Ids of aprobaciones and tramitaciones are checked against the same idTabla_Lestpla
        ' column, so an id published from either table is excluded from both lists.
        Dim BoletinesPublicados As List(Of Integer) = (From bp In bdUrbanismo.publicacionesnewsletter
                                                       Select bp.idTabla_Lestpla).ToList()

        aprobaciones = (From aprob In aprobaciones
                        Where Not BoletinesPublicados.Contains(aprob.Id)).ToList

        tramitaciones = (From trami In tramitaciones
                         Where Not BoletinesPublicados.Contains(trami.Id)).ToList

        ' The stored extra text is decoded as UTF-8 and placed before the tables. It alone does
        ' not make the bulletin non-empty, because only the two row sections decide whether a
        ' publication is returned.
        Dim TextoAgregadoBoletinUrbanismo = bd.Ficheros.FirstOrDefault(Function(x) x.Descripcion = "TEXTO_AGREGADO_BOLETIN_URBANISMO")
        If TextoAgregadoBoletinUrbanismo IsNot Nothing Then htmlBoletines &= System.Text.Encoding.UTF8.GetString(TextoAgregadoBoletinUrbanismo.Fichero)


        'aprobaciones
        Dim htmlBoletinesAprobaciones As String = ""
        ' listPubliciones keeps each id once: if id 15 is in both lists, it is rendered in both
        ' sections but gets a single mark row.
        For Each apro In aprobaciones
            htmlBoletinesAprobaciones &= GetFilaBoletin(apro)
            If listPubliciones.Contains(apro.Id) = False Then
                listPubliciones.Add(apro.Id)
            End If

        Next

        ' A section heading and table are written only when the section has rows, and
        ' GetHeadBoletin leaves the table open for the rows and the closing tag added here.
        If htmlBoletinesAprobaciones <> "" Then
            htmlBoletines &= "<h5 class=""TituloTexto MargenTituloTexto"">Tramitación previa a la aprobación definitiva</h5>"
            htmlBoletines &= GetHeadBoletin()
            htmlBoletines &= htmlBoletinesAprobaciones
            htmlBoletines &= "</table>"
        End If

        'Tramitaciones
        Dim htmlBoletinesTramitaciones As String = ""
        For Each tram In tramitaciones
            htmlBoletinesTramitaciones &= GetFilaBoletin(tram)
            If listPubliciones.Contains(tram.Id) = False Then
                listPubliciones.Add(tram.Id)
            End If
        Next

        If htmlBoletinesTramitaciones <> "" Then
            htmlBoletines &= "<br><h5 class=""TituloTexto MargenTituloTexto"" style=""padding-top:20px"">Aprobaciones definitivas y trámites posteriores</h5>"
            htmlBoletines &= GetHeadBoletin()
            htmlBoletines &= htmlBoletinesTramitaciones
            htmlBoletines &= "</table>"
        End If

        ' Mark rows are queued for every rendered id whether or not a publication is returned.
        ' They are not saved here and depend on the caller's bdUrbanismo.SaveChanges.
        For Each Id As Integer In listPubliciones
            Dim pp As New bdPlaneamiento.publicacionesnewsletter
            With pp
                .idTabla_Lestpla = Id
                .FechaCreacion = Now
            End With
            bdUrbanismo.AddTopublicacionesnewsletter(pp)
        Next




        ' A publication is returned when either section has rows. If both are empty, the result is
        ' Nothing and no bulletin is attached.
        If htmlBoletinesAprobaciones <> "" Or htmlBoletinesTramitaciones <> "" Then
            ' The title uses the short date format of the current culture, while FechaPublicacion
            ' and FechaNewsletter take the caller's send time, so the caller's selection query
            ' never picks the bulletin up as pending.
            Dim publicacionPadre As New bdCOASVD.PublicacionesWeb
            publicacionPadre.Titulo = "Boletín de urbanismo, " & fechacreacion.ToShortDateString
            publicacionPadre.FechaCreacion = fechacreacion
            publicacionPadre.FechaPublicacion = fechaEnvio
            publicacionPadre.idCreador = 1
            publicacionPadre.idPublicacionPadre = idPadre
            publicacionPadre.FechaNewsletter = fechaEnvio
            Dim idTipoImagenBoletin = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPFIC.PLBOL").idEnumeracion
            ' First throws when no file with this description and the TIPFIC.PLBOL type exists, so
            ' the bulletin cannot be built without its image.
            publicacionPadre.idFicheroMultimedia = bd.Ficheros.First(Function(x) x.Descripcion = "IMAGEN_BOLETIN_URBANISMO" AndAlso x.idTipo = idTipoImagenBoletin).idFichero
            Dim categoriaNews As New bdCOASVD.CategoriaPublicacionesWeb
            categoriaNews.idcategoria = idCategoria
            publicacionPadre.CategoriaPublicacionesWeb.Add(categoriaNews)
            ' The rendered HTML is stored as a UTF-8 file attached through the Ficheros navigation
            ' property, so it is inserted together with the publication when the caller adds and
            ' saves it.
            Dim fi As New bdCOASVD.Ficheros
            fi.NombreFichero = "publicacion.html"
            fi.FechaCreacion = fechacreacion
            fi.idTipo = idTipo
            fi.Fichero = System.Text.Encoding.UTF8.GetBytes(htmlBoletines)
            publicacionPadre.Ficheros = fi

            Return publicacionPadre

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Wraps the tenders HTML from ObtenerHtmlBoletin in a new, unattached publication with the
    ''' tenders image and the given category. Returns Nothing when the HTML is empty. Exceptions are
    ''' rethrown with the same message and the original as inner exception.
    ''' </summary>
    Public Shared Function GenerarBoletinConcursos(bd As bdCOASVD.COASVDEntities, bdOC As bdOficinaConcursos.OFICINACONCURSOSEntities, idPadre As Integer, idCategoria As Integer, idTipo As Integer, fechaEnvio As DateTime) As bdCOASVD.PublicacionesWeb

        Try
            Dim fechacreacion As DateTime = DateTime.Now

            ' ObtenerHtmlBoletin has already stamped FechaCircular on the tracked tender rows by
            ' the time this returns, so those stamps are committed by the caller's save of bdOC
            ' even when Nothing is returned.
            Dim htmlBoletines As String = ObtenerHtmlBoletin(bdOC)
            If htmlBoletines = "" Then Return Nothing

            Dim publicacionPadre As New bdCOASVD.PublicacionesWeb
            publicacionPadre.Titulo = "Boletín de concursos, " & fechacreacion.ToShortDateString
            publicacionPadre.FechaCreacion = fechacreacion
            publicacionPadre.FechaPublicacion = fechaEnvio
            publicacionPadre.idCreador = 1
            publicacionPadre.idPublicacionPadre = idPadre
            publicacionPadre.FechaNewsletter = fechaEnvio
            Dim idTipoImagenBoletin = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPFIC.PLBOL").idEnumeracion
            ' Same image rule as the planning bulletin but with the tenders description; First
            ' throws if no such file exists.
            publicacionPadre.idFicheroMultimedia = bd.Ficheros.First(Function(x) x.Descripcion = "IMAGEN_BOLETIN_CONCURSOS" AndAlso x.idTipo = idTipoImagenBoletin).idFichero
            Dim categoriaNews As New bdCOASVD.CategoriaPublicacionesWeb
            categoriaNews.idcategoria = idCategoria
            publicacionPadre.CategoriaPublicacionesWeb.Add(categoriaNews)
            Dim fi As New bdCOASVD.Ficheros
            fi.NombreFichero = "publicacion.html"
            fi.FechaCreacion = DateTime.Now
            fi.idTipo = idTipo
            fi.Fichero = System.Text.Encoding.UTF8.GetBytes(htmlBoletines)
            publicacionPadre.Ficheros = fi

            Return publicacionPadre

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)

        End Try




    End Function

    ''' <summary>
    ''' Builds the tender sections in this order: new tenders (descriptor CONCURSOS), Solderel
    ''' actions, one section per other descriptor by Orden, and then updates to open calls.
    ''' FechaCircular is set on the tracked entities but nothing is saved here. Returns an empty
    ''' string when no section has rows, so the disclaimer and legend are never emitted alone.
    ''' </summary>
    Public Shared Function ObtenerHtmlBoletin(bdOC As bdOficinaConcursos.OFICINACONCURSOSEntities) As String
        ' One timestamp is used for the stamps set in this method, while getFilaPublicacion stamps
        ' the rows it renders with its own DateTime.Now.
        Dim ahora As DateTime = Date.Now
        Dim html As String = ""
        Dim idTipoAvisoFin As Integer

        ' Ambits and the base descriptor are looked up by their description text, and First throws
        ' if any of these rows is missing.
        Dim idAndalucia = bdOC.ambitos.First(Function(x) x.Descripcion = "ANDALUCÍA").idAmbito
        Dim idNacional = bdOC.ambitos.First(Function(x) x.Descripcion = "NACIONAL").idAmbito
        Dim idInternacional = bdOC.ambitos.First(Function(x) x.Descripcion = "INTERNACIONAL").idAmbito

        Dim idDescriptorCon = bdOC.descriptores.First(Function(x) x.Descripcion = "CONCURSOS").idDescriptor

        ' Every descriptor other than CONCURSOS gets its own section, in ascending Orden.
        Dim descriptoresConcu = bdOC.descriptores.Where(Function(x) x.idDescriptor <> idDescriptorCon).OrderBy(Function(x) x.Orden).ToList

        ' Publications qualify when they are ready to send, not yet circulated, visible on the web
        ' and have an ambit. All of them are stamped at once, so they are excluded from the next
        ' run once the caller saves.
        Dim publicacionesCON = bdOC.publicaciones.Where(Function(x) x.FechaListoEnvio <> Nothing And x.FechaCircular = Nothing And x.VisibleEnWeb And x.idAmbito IsNot Nothing).OrderBy(Function(x) x.descriptores.Orden).ToList
        For Each pub In publicacionesCON
            pub.FechaCircular = ahora
        Next

        ' The new-tenders section takes only publications with the CONCURSOS descriptor; the
        ' others are shown in the per-descriptor sections below.
        Dim newPublicaciones = (From pb In publicacionesCON
                                Where pb.idDescriptor = idDescriptorCon).ToList

        html &= ObtenerZonaBoletin("NUEVAS LICITACIONES", newPublicaciones, idAndalucia, idNacional, idInternacional)

        Dim idTipoAvisoACC = bdOC.tiposavisos.First(Function(x) x.Aviso = "ACCIÓN SOLDEREL").idTipoAviso

        idTipoAvisoFin = bdOC.tiposavisos.First(Function(x) x.Aviso = "ACCIÓN SOLDEREL FINALIZADA").idTipoAviso


        ' Modifications of either action notice type are collected and reduced to their parent
        ' publications. The grouping keeps one publication per idPublicacion, so three qualifying
        ' modifications of one publication give one row.
        Dim publicacionesACC = (From modif In bdOC.modificaciones
                                Where modif.FechaListoEnvio <> Nothing AndAlso modif.FechaCircular = Nothing AndAlso modif.VisibleEnWeb AndAlso modif.publicaciones.idAmbito IsNot Nothing AndAlso modif.idTipoAviso IsNot Nothing AndAlso (modif.idTipoAviso = idTipoAvisoACC OrElse modif.idTipoAviso = idTipoAvisoFin)
                                Select modif.publicaciones
                                Group By publicaciones.idPublicacion Into p = Group
                                Select p.FirstOrDefault
                                ).ToList
        ' The publications are rendered before they are stamped; getFilaPublicacion also stamps
        ' each one and its pending modifications while rendering.
        html &= ObtenerZonaBoletin("ACCIONES SOLDEREL", publicacionesACC, idAndalucia, idNacional, idInternacional)
        For Each pub In publicacionesACC
            pub.FechaCircular = ahora
        Next

        For Each descriptor In descriptoresConcu

            ' Filtering reuses the list already loaded above, so no extra query is run per
            ' descriptor.
            Dim publicacionesDescriptor = (From pb In publicacionesCON
                                     Where pb.idDescriptor = descriptor.idDescriptor
                                     Select pb).ToList

            html &= ObtenerZonaBoletin(descriptor.Titulo, publicacionesDescriptor, idAndalucia, idNacional, idInternacional)

        Next

        ' Takes the modifications whose notice type is neither action type, reduced to one
        ' publication per idPublicacion in the same way as the action section.
        Dim publicacionesFinal = (From modif In bdOC.modificaciones
                                  Where modif.FechaListoEnvio <> Nothing And modif.FechaCircular = Nothing And modif.VisibleEnWeb AndAlso modif.publicaciones.idAmbito IsNot Nothing AndAlso modif.idTipoAviso <> idTipoAvisoACC AndAlso modif.idTipoAviso <> idTipoAvisoFin
                                  Select modif.publicaciones
                                  Group By publicaciones.idPublicacion Into p = Group
                                  Select p.FirstOrDefault
                                  ).ToList


        html &= ObtenerZonaBoletin("INFORMACIÓN SOBRE CONVOCATORIAS EN CURSO", publicacionesFinal, idAndalucia, idNacional, idInternacional)
        For Each pub In publicacionesFinal
            pub.FechaCircular = ahora
        Next

        ' Returns "" when every section was empty, so GenerarBoletinConcursos produces no
        ' bulletin.
        If html = "" Then Return ""

        Dim leyenda As String = "<i>Los datos incluidos en este boletín son los introducidos en la web, apartado Oficina de Concursos, hasta el envío de la Newsletter. Debido al carácter dinámico de los procesos de recopilación y actualización, el contenido puede no reflejar la totalidad de los concursos publicados ni las modificaciones más recientes. La información publicada por la Oficina de Concursos del SOLDEREL tiene carácter meramente informativo. Dada la trascendencia de las publicaciones, se recomienda en todo caso consultar las fuentes oficiales. El SOLDEREL no se hace responsable del uso que pueda realizarse de la información suministrada. El SOLDEREL continúa trabajando en la actualización progresiva de la información publicada en la base de datos.</i><br><br>"
        leyenda &= html

        leyenda &= "<div class=""leyendaUrbanismo"" id=""leyendaConc"" runat=""server"">"
        ' The legend needs at least four matching ambit rows, otherwise indexing throws. The list
        ' has no ordering, so which ambit sits at each index follows the order the rows come back
        ' in, and the entries are written in index order 0, 2, 1, 3.
        Dim ambitosLeyenda = bdOC.ambitos.Where(Function(x) x.Descripcion = "SEVILLA" Or x.Descripcion = "ANDALUCÍA" Or x.Descripcion = "NACIONAL" Or x.Descripcion = "INTERNACIONAL").ToList
        leyenda &= "<div style=""display:flex; gap:5px; align-items:center""><div style=""height:15px; width:15px; background-color:#" & ambitosLeyenda(0).ColorFondoRGBA & """></div><p style=""margin:0"">" & ambitosLeyenda(0).DescripcionPrimeraMayus & "</p></div>"
        leyenda &= "<div style=""display:flex; gap:5px; align-items:center""><div style=""height:15px; width:15px; background-color:#" & ambitosLeyenda(2).ColorFondoRGBA & """></div><p style=""margin:0"">" & ambitosLeyenda(2).DescripcionPrimeraMayus & "</p></div>"
        leyenda &= "<div style=""display:flex; gap:5px; align-items:center""><div style=""height:15px; width:15px; background-color:#" & ambitosLeyenda(1).ColorFondoRGBA & """></div><p style=""margin:0"">" & ambitosLeyenda(1).DescripcionPrimeraMayus & "</p></div>"
        leyenda &= "<div style=""display:flex; gap:5px; align-items:center""><div style=""height:15px; width:15px; background-color:#" & ambitosLeyenda(3).ColorFondoRGBA & """></div><p style=""margin:0"">" & ambitosLeyenda(3).DescripcionPrimeraMayus & "</p></div>"
        leyenda &= "</div>"


        Return leyenda

    End Function

    ''' <summary>
    ''' Returns "" for an empty list. Otherwise writes the title and a two-column table whose rows
    ''' are grouped as Sevilla, Andalucía, national and international. A publication that matches
    ''' none of the group tests is not rendered.
    ''' </summary>
    Public Shared Function ObtenerZonaBoletin(titulo As String, publicaciones As List(Of bdOficinaConcursos.publicaciones), ByVal idAndalucia As Integer, ByVal idNacional As Integer, ByVal idInternacional As Integer) As String

        Dim html As String = ""
        If publicaciones.Count > 0 Then
            html &= "<p class=""TituloTexto MargenTituloTexto"" >" & titulo & "</p>"


            html = html & "<table class=""TablaCoasv2"" style=""margin-bottom:3rem"">"


            html = html & "<thead><tr><th><a class=""fs-14"">ÁMBITO</a></th><th><a class=""fs-14"">TÍTULO</a></th></tr></thead>"

            ' This query is not materialized or sorted, so it runs when the first loop enumerates
            ' it and keeps the list order. It selects by the Ambito text rather than by id.
            Dim newPublicacionesSevilla = From pb In publicaciones
                                          Where pb.Ambito = "SEVILLA"
                                          Select pb
            ' Andalucía takes the ambit itself plus any direct child ambit, apart from Sevilla,
            ' which has its own group above.
            Dim newPublicacionesAndalucia = (From pb In publicaciones
                                             Where pb.idAmbito = idAndalucia OrElse (pb.Ambito <> "SEVILLA" AndAlso pb.ambitos.idAmbitoPadre IsNot Nothing AndAlso pb.ambitos.idAmbitoPadre = idAndalucia)
                                             Order By pb.Ambito
                                             Select pb).ToList

            ' idAmbito.Value requires every publication in the list to have an ambit; the callers'
            ' lists take only publications with one.
            Dim newPublicacionesNacional = (From pb In publicaciones
                                            Where pb.idAmbito.Value = idNacional OrElse (pb.idAmbito <> idAndalucia AndAlso pb.ambitos.idAmbitoPadre IsNot Nothing AndAlso pb.ambitos.idAmbitoPadre <> idAndalucia AndAlso (pb.ambitos.idAmbitoPadre = idNacional OrElse (pb.ambitos.ambitos2.idAmbitoPadre IsNot Nothing AndAlso pb.ambitos.ambitos2.idAmbitoPadre = idNacional AndAlso pb.ambitos.ambitos2.idAmbitoPadre <> idAndalucia)))
                                            Order By pb.Ambito
                                            Select pb).ToList

            ' International takes the ambit itself or a direct child, without checking the
            ' grandparent as the national group does.
            Dim newPublicacionesInter = (From pb In publicaciones
                                         Where pb.idAmbito = idInternacional OrElse (pb.ambitos.idAmbitoPadre IsNot Nothing AndAlso pb.ambitos.idAmbitoPadre = idInternacional)
                                         Order By pb.Ambito
                                         Select pb).ToList

            ' The groups are written in a fixed order, Sevilla, Andalucía, national,
            ' international, and each group except Sevilla is sorted by Ambito.
            For Each pub In newPublicacionesSevilla
                html &= getFilaPublicacion(pub)
            Next

            For Each pub In newPublicacionesAndalucia
                html &= getFilaPublicacion(pub)
            Next

            For Each pub In newPublicacionesNacional
                html &= getFilaPublicacion(pub)
            Next

            For Each pub In newPublicacionesInter
                html &= getFilaPublicacion(pub)
            Next

            html &= "</table>"
        End If

        Return html
    End Function

    ''' <summary>
    ''' Opens a table and writes its header but leaves it open; callers append rows and the closing
    ''' tag. With checked, an empty first header cell lines up with the checkbox column of
    ''' GetFilaBoletin.
    ''' </summary>
    Private Shared Function GetHeadBoletin(Optional checked As Boolean = False) As String
        Dim strChecked As String = ""
        If checked Then strChecked = "<th></th>"

        Return "<Table Class=""TablaCoasv2 TablaUrbanismo""><thead><tr>" & strChecked & "<th class=""fila-1""><a class=""fs-14"">MUNICIPIO</a></th><th class=""fila-2""><a class=""fs-14"">INSTRUMENTO URBANÍSTICO</a></th><th class=""fila-3""><a class=""fs-14"">DENOMINACIÓN</a></th></tr></thead>"

    End Function

    ''' <summary>
    ''' bol is late-bound and must expose MUN, FIG, DEN and COD. Both BoletinAprobaciones and
    ''' BoletinTramitaciones rows are passed here. A missing FIG shows "* DESCONOCIDO *", and COD is
    ''' placed in the link to the planning record.
    ''' </summary>
    Private Shared Function GetFilaBoletin(bol As Object, Optional checked As Boolean = False) As String


        Dim strChecked As String = ""
        If checked Then strChecked = "<td><input checked type=""checkbox"" id=""" & bol.COD.ToString() & """ onclick=""cambiarCheck('" & bol.COD.ToString() & "','txtUrbanismoCheck')"" /></td>"

        Return "<tr>" &
        strChecked &
        "<td class=""fs-14 fila-1"">" & bol.MUN.ToString.PrimeraLetraFraseMayusculas & "</td>" &
        "<td class=""fs-14 fila-2"">" & If(bol.FIG Is Nothing, "* DESCONOCIDO *", bol.FIG.ToString.PrimeraLetraFraseMayusculas) & "</td>" &
        "<td class=""fs-14 fila-3""><a class=""dxbs-hyperlink"" href=""https://urbanismo.colegio.example/Urbanismo/PlaneamientoInfoFigura.aspx?COD=" & bol.COD & """ target=""_blank"">" & bol.DEN.ToString.PrimeraLetraFraseMayusculas & "</a></td>" &
        "</tr>"

    End Function

    ''' <summary>
    ''' Produces the same three-column row as GetFilaBoletin from a typed API item: municipio,
    ''' tiposFigura and denominacion fill the cells, and codFigura builds the link and the checkbox
    ''' id.
    ''' </summary>
    Private Shared Function GetFilaBoletinAPI(bol As UrbanSolderelAPI.FiguraItem, Optional checked As Boolean = False) As String


        Dim strChecked As String = ""
        If checked Then strChecked = "<td><input checked type=""checkbox"" id=""" & bol.codFigura.ToString() & """ onclick=""cambiarCheck('" & bol.codFigura.ToString() & "','txtUrbanismoCheck')"" /></td>"

        Return "<tr>" &
        strChecked &
        "<td class=""fs-14 fila-1"">" & bol.municipio.municipio.ToString.PrimeraLetraFraseMayusculas & "</td>" &
        "<td class=""fs-14 fila-2"">" & If(bol.tiposFigura Is Nothing, "* DESCONOCIDO *", bol.tiposFigura.descTipoFigura.PrimeraLetraFraseMayusculas) & "</td>" &
        "<td class=""fs-14 fila-3""><a class=""dxbs-hyperlink"" href=""https://urbanismo.colegio.example/Urbanismo/PlaneamientoInfoFigura.aspx?COD=" & bol.codFigura & """ target=""_blank"">" & bol.denominacion.PrimeraLetraFraseMayusculas & "</a></td>" &
        "</tr>"

    End Function

    ''' <summary>
    ''' Besides building the row, stamps FechaCircular on the publication and on each of its
    ''' modifications that has none, so rendering a publication also marks its pending changes as
    ''' circulated once the caller saves the context.
    ''' </summary>
    Private Shared Function getFilaPublicacion(bol As bdOficinaConcursos.publicaciones) As String
        Dim htmlPub As String = ""
        htmlPub &= "<tr>"

        ' The ambit cell is coloured from the R, G and B parts of ColorFondoSDC, so every rendered
        ' publication needs a loaded ambit.
        htmlPub = htmlPub & "<td class=""fs-14"" style=""width: 120px;font-weight: bold;background-color:rgb(" & bol.ambitos.ColorFondoSDC.R.ToString & "," & bol.ambitos.ColorFondoSDC.G.ToString & "," & bol.ambitos.ColorFondoSDC.B.ToString & ")"">" & bol.AmbitoPrimeraMayus & "</td>"
        htmlPub = htmlPub & "<td><a class=""dxbs-hyperlink fs-14"" href='/FicherosOficinaConcursos.aspx?id=" & bol.EnlaceWeb & "'  style=""text-decoration:none; color:black"" target=""_blank"">" & bol.Titulo & "</a></td>"

        htmlPub &= "</tr>"

        bol.FechaCircular = DateTime.Now

        If bol.modificaciones.Count > 0 Then
            Dim mods = bol.modificaciones.Where(Function(x) x.FechaCircular Is Nothing)
            For Each m In mods
                m.FechaCircular = DateTime.Now
            Next
        End If

        Return htmlPub
    End Function

    ''' <summary>
    ''' Writes the document head and styles, the link to the web copy and the banner, then opens the
    ''' 960-pixel container. That container and the Outlook-only table are left open, and the caller
    ''' must close them.
    ''' </summary>
    Public Shared Function CabeceraNewsletter(ByVal urlSolderel As String, ByVal idNewsletter As Integer, ByVal titulo As String, ByVal fecha As DateTime?)


        Dim html = "<!DOCTYPE html><html><head><style>" &
            "@import url('https://fonts.googleapis.com/css2?family=Montserrat:wght@200;400;900&display=swap');" &
            "h2,h4{font-family: 'Montserrat';font-weight:400;}" &
            ".linkblanco:hover{color:blue;text-decoration:underline}" &
            ".linkCompleto:hover{opacity: 0.6}" &
            ".piecito{background-color:black;color:white;font-family:'Montserrat';}" &
            "#logoSolderelWeb{display:none}" &
            "@media (max-width: 880px) {" &
            ".tituloNewsletter {font-size:16pt !important;}" &
            ".fechaNewsletter {font-size:8pt !important;}" &
            ".tituloCategoria{font-size:12pt !important;}" &
        "}" &
        "</style></head><body style=""margin:0px"">" &
       "<center><p>Si no puedes visualizar el contenido de este correo puedes leerlo a traves de este <b><a href=""" & urlSolderel & "/VerNewsletter.aspx?id=" & idNewsletter.ToString & """>Link</a></b></p></center>" &
       "<img style=""width:100%"" src=""" & urlSolderel & "/content/imagen/cab4Estrecho.png"" />" &
       "<!--[if mso]><center><table><tr><td width=""960""><![endif]-->" &
       "<div class=""textito"" style=""max-width: 960px;margin: 0px auto;"">" &
       "<h1 class=""tituloNewsletter"" style=""margin-left: 12px !important;font-size:24pt;margin: 0px;margin-bottom: 5px;font-family: 'Montserrat';font-weight:900"">" & titulo.ToUpper & "</h1>"
        ' The date is omitted when fecha has no value; otherwise it is printed as the current
        ' culture's long date with its first letter capitalised.
        If fecha.HasValue Then
            html &= "<span class=""fechaNewsletter"" class="" ms-1"" style=""margin-left: 12px;font-size:12pt;margin-bottom: 10px;margin-top: 0px;font-family: 'Montserrat'"">" & fecha.Value.ToLongDateString().PrimeraLetraMayusculas & "</span>"
        End If

        Return html
    End Function

    ''' <summary>
    ''' With no subscription list, no unsubscribe paragraph is written. With a list, the first
    ''' subscription decides the link: one with idColegiado points to the member page, any other
    ''' points to the cancel page with its emails encoded by CodificarUrlBase64.
    ''' </summary>
    Public Shared Function PieNewsletter(ByVal urlSolderel As String, Optional listSuscripciones As List(Of bdCOASVD.suscripciones) = Nothing)
        Dim urlBorrarNewsletter As String = ""
        ' An empty but non-null list skips this branch, so the paragraph below is still written
        ' with an empty href.
        If listSuscripciones IsNot Nothing AndAlso listSuscripciones.Count > 0 Then
            If listSuscripciones.First.idColegiado IsNot Nothing Then
                urlBorrarNewsletter = urlSolderel & "/NewsletterColegiado.aspx"
            Else
                urlBorrarNewsletter = urlSolderel & "/NewsletterCancelar.aspx?e=" & UtilNewsletter.CodificarUrlBase64(listSuscripciones.First.emails)

            End If
        End If
        Dim html As String = ""

        html = html & "<div class=""piesito"" style=""background-color:black"">" &
                        "<table width=""100%"" style=""background-color:black;color:white;font-family:'Montserrat';""><tr><td style=""width:20px""></td><td><img width=""90"" height=""65"" src=""" & urlSolderel & "/Content/imagen/LogoSolderel.png""></td><td>"
        If listSuscripciones IsNot Nothing Then
            html = html & "<p>Si no deseas seguir recibiendo noticias del SOLDEREL date de baja <b><a style=""color:white;text-decoration:none"" href=""" & urlBorrarNewsletter & """>AQUÍ</a></b></p>"
        End If

        html = html & "</td>" &
                        "<td  style=""width:120px""><div><table><tr style=""background-color:black""><td cellpadding=""10"" style=""background-color:black""> </td></tr><tr><td><h4 id=""hFooter"" style=""line-height: 14px;color: white;font-size: 11px;display:inline-block"">Asociación<br /> Profesional<br /> Ejemplo</h4></td></tr></table></div><div><table><td><a href=""https://www.instagram.com/colegioejemplo/"" target=""_blank"" style=""text-decoration:none;""><img width=""20"" height=""20"" src=""" & urlSolderel & "/Content/imagen/ig.png" & """></a></td><td><a href=""https://www.linkedin.com/company/colegioejemplo/"" target=""_blank"" style=""text-decoration:none;""><img width=""20"" height=""20"" src=""" & urlSolderel & "/Content/imagen/in.png" & """></a></td><td><a href=""https://twitter.com/colegioejemplo"" target=""_blank"" style=""text-decoration:none;""><img width=""20"" height=""20"" src=""" & urlSolderel & "/Content/imagen/tw.png" & """></a></td><td><a href=""https://www.facebook.com/colegioejemplo"" target=""_blank"" style=""text-decoration:none;""><img width=""20"" height=""20"" src=""" & urlSolderel & "/Content/imagen/fb.png" & """></a></td><td><a href=""https://www.youtube.com/channel/UC00000000000000000000000"" target=""_blank"" style=""text-decoration:none;""><img width=""20"" height=""20"" src=""" & urlSolderel & "/Content/imagen/yt.png" & """></a></td><td><a href=""https://www.threads.com/@colegioejemplo"" target=""_blank"" style=""text-decoration:none;""><img width=""20"" height=""20"" src=""" & urlSolderel & "/Content/imagen/th.png" & """></a></td><td><a href=""https://bsky.app/profile/colegioejemplo.bsky.social"" target=""_blank"" style=""text-decoration:none;""><img width=""20"" height=""20"" src=""" & urlSolderel & "/Content/imagen/bs.png" & """></a></td></table></div></td><td style=""width:20px""></td></tr><tr style=""background-color:black""><td cellpadding=""10"" style=""background-color:black""> </td></tr></table></div>"
        Return html
    End Function

    Public Shared Function ObtenerHtmlNewsletter(ByVal bd As COASVDEntities, newslet As newsletter, ByVal urlSolderel As String, Optional listSuscripciones As List(Of bdCOASVD.suscripciones) = Nothing) As String

        ' The header shows the newsletter name and its FechaAlta, and leaves its container open
        ' for the category sections.
        Dim html = CabeceraNewsletter(urlSolderel, newslet.idNewsletter, newslet.Nombre, newslet.FechaAlta)

        html += "<div style="" flex-wrap:wrap;flex-shrink: 0;width: 100%;max-width: 100%;padding-right: 0.75rem;padding-left: 0.75rem;margin-top: 0;padding-bottom:45px"">"
        Dim publicaciones As List(Of bdCOASVD.PublicacionesWeb) = (From pub In newslet.NewsletterPublicacionesWeb
                                                                   Select pub.PublicacionesWeb).ToList

        ' Only categories flagged for newsletters are rendered, in ascending Orden, and each one
        ' becomes a section.
        Dim categorias = bd.TiposCategoriasPublicacionesWeb.Where(Function(x) x.GrupoNewsletter = True).OrderBy(Function(x) x.Orden).ToList

        Dim cellN As Integer = 0


        For Each cat As bdCOASVD.TiposCategoriasPublicacionesWeb In categorias
            ' With a subscription list, a category is shown only if the reader has a subscription
            ' to it; without a list, every newsletter category is shown.
            Dim bajar As Boolean = True
            Dim suscrito As bdCOASVD.suscripciones
            If listSuscripciones IsNot Nothing Then
                suscrito = listSuscripciones.FirstOrDefault(Function(x) x.idTipoCategoria = cat.idTipoCategoria)
                If suscrito Is Nothing Then bajar = False
            End If
            If bajar Then
                ' A publication matches a category directly or through a direct child category, so
                ' a publication with several categories can appear in several sections. Items are
                ' ordered newest publication date first.
                Dim newPublicaciones = (From pub In publicaciones
                                        Where pub.CategoriaPublicacionesWeb.Any(Function(x) x.TiposCategoriasPublicacionesWeb.idTipoCategoria = cat.idTipoCategoria OrElse (x.TiposCategoriasPublicacionesWeb.idCategoriaPadre IsNot Nothing AndAlso x.TiposCategoriasPublicacionesWeb.idCategoriaPadre = cat.idTipoCategoria))
                                        Order By pub.FechaPublicacion Descending).ToList


                ' In these two sections the bulletins are moved ahead of the other items, and each
                ' part keeps its date order.
                If cat.Codigo = "concursos" OrElse cat.Codigo = "urbanismo" Then
                    Dim BoletinesEspeciales = newPublicaciones.Where(Function(x) x.CategoriaPublicacionesWeb.Any(Function(y) y.TiposCategoriasPublicacionesWeb.Codigo = "boletines-urbanismo" Or y.TiposCategoriasPublicacionesWeb.Codigo = "boletines-concursos")).ToList
                    Dim restoPublicaciones = newPublicaciones.Where(Function(x) Not (x.CategoriaPublicacionesWeb.Any(Function(y) y.TiposCategoriasPublicacionesWeb.Codigo = "boletines-urbanismo" Or y.TiposCategoriasPublicacionesWeb.Codigo = "boletines-concursos"))).ToList
                    BoletinesEspeciales.AddRange(restoPublicaciones)

                    newPublicaciones = BoletinesEspeciales
                End If

                If newPublicaciones.Count > 0 Then
                    ' cellN counts sections actually written; it decides whether anything is
                    ' returned at all.
                    cellN += 1
                    html += "<div class=""col-12"" style="" padding-bottom:12px;padding-inline: 0px;"">" &
                    "<h2 class=""tituloCategoria"" style="" font-family: 'Montserrat';font-weight: normal;font-weight:400;font-size: 18pt;margin: 16px 0;margin-bottom: 0px;"">" & cat.Descripcion & "</h2>" &
                    "<hr class="" lineaNegra"" style="" background:black;border: none;border-bottom: 2px solid black;margin-right: 14px;"">" &
                    "</div>"

                    Dim tamNew As String = getTamano(newPublicaciones.Count)
                    ' cell is the 1-based position within the current row of four, and cellC is
                    ' the 1-based position in the whole list, used to spot the last item. Photos
                    ' and titles are built as two separate rows that are appended as a pair.
                    Dim cellC As Integer = 1
                    html += "<table style="" width:100%"">"
                    Dim cell As Integer = 1
                    Dim htmlFoto As String = ""
                    Dim htmlTexto As String = ""

                    For Each pub As bdCOASVD.PublicacionesWeb In newPublicaciones

                        If cell = 1 Then
                            htmlFoto &= "<tr>"
                            htmlTexto &= "<tr>"
                        End If


                        htmlFoto &= ObtenerFotoNoticia(pub, tamNew, urlSolderel)
                        htmlTexto &= ObtenerTextoNoticia(pub, tamNew, urlSolderel)

                        ' The last item in a partial row pads it with empty cells up to four and
                        ' then closes the row. For example, with 6 items the second row holds 2
                        ' items followed by 2 empty cells.
                        If cell < 4 And cellC = newPublicaciones.Count Then
                            For i As Integer = cell + 1 To 4
                                htmlFoto &= "<td style=""width:25%""></td>"
                                htmlTexto &= "<td style=""width:25%""></td>"
                            Next

                            cell = 4
                        End If
                        If cell = 4 Then
                            htmlFoto &= "</tr>"
                            htmlTexto &= "</tr>"

                            ' The photo row is emitted before the title row, so each group of four
                            ' shows its pictures above their titles.
                            html += htmlFoto & htmlTexto
                            htmlFoto = ""
                            htmlTexto = ""
                            cell = 0
                        End If


                        cell += 1
                        cellC += 1

                    Next
                    html += "</table>"
                End If
            End If


        Next

        html += "</div></div>"


        html += "<!--[if mso]></td></tr></table></center><![endif]-->"

        html += UtilNewsletter.PieNewsletter(urlSolderel, listSuscripciones)


        html += "</body></html>"

        ' When no section had items, the assembled page is discarded and "" is returned, so an
        ' issue with nothing for this reader produces no HTML.
        If cellN = 0 Then html = ""

        Return html

    End Function
    ''' <summary>
    ''' Renders a free-form newsletter from its stored HTML file, with flags for the header, margins
    ''' and footer. The date is left out when QuitarFecha is True.
    ''' </summary>
    Public Shared Function ObtenerHtmlNewsletterLibre(ByVal urlSolderel As String, ByVal news As bdCOASVD.newsletter) As String

        Dim html As String = ""
        If news.IncluirCabecera Then
            Dim fecha As DateTime? = news.FechaEnvioProgramado
            If (news.QuitarFecha = True) Then fecha = Nothing
            html += CabeceraNewsletter(urlSolderel, news.idNewsletter, news.Nombre, fecha)
        End If

        If news.IncluirMargenes Then html &= "<div style="" flex-wrap:wrap;flex-shrink: 0;width: 100%;max-width: 100%;padding-right: 0.75rem;padding-left: 0.75rem;margin-top: 0;padding-bottom:45px"">"

        ' The stored body file is decoded as UTF-8 and inserted unchanged between the optional
        ' margin wrapper tags.
        html = html & System.Text.Encoding.UTF8.GetString(news.Ficheros.Fichero)

        If news.IncluirMargenes Then html &= "</div>"

        ' The extra "</div>" closes the container that CabeceraNewsletter leaves open, and it is
        ' written only together with the footer.
        If news.IncluirPie Then html += "</div>" + UtilNewsletter.PieNewsletter(urlSolderel)

        html = html & "</body></html>"


        Return html

    End Function


    ''' <summary>
    ''' The string is turned into ASCII bytes and then Base64, with padding removed, "+" turned into
    ''' "-" and "/" turned into "_" so the result fits in a query string. For example, "ab" gives
    ''' "YWI=" and then "YWI".
    ''' </summary>
    Public Shared Function CodificarUrlBase64(url As String) As String
        Dim bytesToEncode() As Byte = System.Text.Encoding.ASCII.GetBytes(url)
        Return Convert.ToBase64String(bytesToEncode).TrimEnd("="c).Replace("+", "-").Replace("/", "_")
    End Function

    Public Shared Function DecodificarUrlBase64(url As String) As String

        Dim urlModif = url.Replace("_", "/").Replace("-", "+")
        ' Padding is rebuilt from the length: a remainder of 3 adds "=" and a remainder of 2 adds
        ' "==", so "YWI" becomes "YWI=" and decodes to "ab". A remainder of 1 cannot come from the
        ' encoder, and FromBase64String throws a FormatException for it.
        Select Case url.Length Mod 4
            Case 2 : urlModif = urlModif & "=="
            Case 3 : urlModif = urlModif & "="c
        End Select
        Dim decodedBytes() As Byte = Convert.FromBase64String(urlModif)
        Return System.Text.Encoding.ASCII.GetString(decodedBytes)
    End Function


    ''' <summary>
    ''' Returns "3" for any count; the value is passed on to the cell helpers as tamano.
    ''' </summary>
    Private Shared Function getTamano(ByVal numeroPublicaciones As Integer) As String
        Return 3
    End Function

    Private Shared Function ObtenerHtmlNoticia(pub As bdCOASVD.PublicacionesWeb, tamano As String, ByVal urlSolderel As String) As String

        Dim html As String = ""

        Dim foto As String = "content/imagen/fondoCultura.png"

        ' When the publication has a multimedia file, the thumbnail URL carries a random r
        ' parameter. Each render therefore requests a new URL instead of reusing a cached image;
        ' without a file, a fixed background image is used.
        If pub.Ficheros1 IsNot Nothing Then
            Dim r As New System.Random()
            foto = "Fichero.aspx?fn=t&id=" & pub.idFicheroMultimedia.ToString & "&r=" & r.Next(0, 1000000).ToString
        End If

        Dim categorias = ""
        If pub.CategoriaPublicacionesWeb.Count > 0 Then
            For Each c As bdCOASVD.CategoriaPublicacionesWeb In pub.CategoriaPublicacionesWeb
                categorias = categorias & c.TiposCategoriasPublicacionesWeb.Descripcion & " - "
            Next
            categorias = categorias.Substring(0, categorias.Length - 2)
        End If

        Dim url As String = "Noticia.aspx?id=" & pub.idPublicacionWeb.ToString

        If pub IsNot Nothing Then
            ' Writes the photo cell and the title cell side by side, so one publication takes two
            ' of the row's quarter-width cells.
            Dim htmlPub = "<td style=""width:25%;vertical-align:top;padding-right:15px;""><a target=""_blank"" class=""linkCompleto"" href=""" & urlSolderel & "/" & url & """ style=""font-family: 'Montserrat';text-decoration: none;color: black;""><img src=""" & urlSolderel & "/" & foto & """ width=""200"" style=""width:100%;aspect-ratio:1/1;""></a></td>"

            htmlPub = htmlPub & "<td style=""width:25%;vertical-align:top;padding-right:15px;""><a target=""_blank"" class=""linkCompleto"" href=""" & urlSolderel & "/" & url & """ style=""font-family: 'Montserrat';text-decoration: none;color: black;""><h4 style=""margin:0px;"">" & pub.Titulo & "</h4></a></td>"

            html &= htmlPub
        End If

        Return html


    End Function

    ''' <summary>
    ''' Builds only the photo cell for a publication: the multimedia thumbnail, or the fixed
    ''' background image when there is none, linked to the news page.
    ''' </summary>
    Private Shared Function ObtenerFotoNoticia(pub As bdCOASVD.PublicacionesWeb, tamano As String, ByVal urlSolderel As String) As String

        Dim html As String = ""

        Dim foto As String = "content/imagen/fondoCultura.png"

        If pub.Ficheros1 IsNot Nothing Then
            ' The random r value changes the image URL on each render, in the same way as in
            ' ObtenerHtmlNoticia.
            Dim r As New System.Random()
            foto = "Fichero.aspx?fn=t&id=" & pub.idFicheroMultimedia.ToString & "&r=" & r.Next(0, 1000000).ToString
        End If

        Dim url As String = "Noticia.aspx?id=" & pub.idPublicacionWeb.ToString

        If pub IsNot Nothing Then
            Dim htmlPub = "<td style=""width:25%;vertical-align:top;padding-right:15px;""><a target=""_blank"" class=""linkCompleto"" href=""" & urlSolderel & "/" & url & """ style=""font-family: 'Montserrat';text-decoration: none;color: black;""><img src=""" & urlSolderel & "/" & foto & """ width=""200"" style=""width:100%;aspect-ratio:1/1;""></a></td>"
            html &= htmlPub
        End If

        Return html

    End Function

    ''' <summary>
    ''' Builds only the title cell; its font size follows the viewport width, while the photo cell
    ''' sits in the row above.
    ''' </summary>
    Private Shared Function ObtenerTextoNoticia(pub As bdCOASVD.PublicacionesWeb, tamano As String, ByVal urlSolderel As String) As String

        Dim html As String = ""

        Dim url As String = "Noticia.aspx?id=" & pub.idPublicacionWeb.ToString

        If pub IsNot Nothing Then
            Dim htmlPub = "<td style=""width:25%;vertical-align:top;padding-right:15px;""><a target=""_blank"" class=""linkCompleto"" href=""" & urlSolderel & "/" & url & """ style=""font-family: 'Montserrat';text-decoration: none;color: black;""><h4 style=""margin:0px;font-size:1vw"">" & pub.Titulo & "</h4></a></td>"
            html &= htmlPub
        End If

        Return html

    End Function

    ''' <summary>
    ''' Builds the planning bulletin from the remote planning service instead of the planning
    ''' database. It opens its own COASVD context only for lookups, and the returned publication is
    ''' not added to any context, so the caller must add and save it.
    ''' </summary>
    Public Shared Async Function GenerarBoletinUrbanismoAPI(ByVal idPadre As Integer, ByVal idCategoria As Integer, ByVal idTipo As Integer, fechaEnvio As DateTime, Pruebas As Boolean, MarcarComoPublicadas As Boolean) As Task(Of bdCOASVD.PublicacionesWeb)
        Dim bd As COASVDEntities = bdCOASVD.Utilidades.NuevoContextoCOASVD
        ' ===== CONFIGURACIÓN =====
        Dim API_BASE_URL As String
        If Pruebas Then
            API_BASE_URL = "https://urbanismo-dev.colegio.example/Planeamiento"
        Else

            API_BASE_URL = "https://urbanismo.colegio.example/Planeamiento"
        End If
        ' The URBANSOLDEREL_API_URL environment variable, when set, replaces the address chosen by
        ' Pruebas.
        API_BASE_URL = If(Environment.GetEnvironmentVariable("URBANSOLDEREL_API_URL"), API_BASE_URL)

        Dim client = New UrbanSolderelAPI(API_BASE_URL)

        ' The token returned by the login is used for both the figures request and the marking
        ' call.
        Dim token As String = Await client.LoginAsync("Newsletter", "<PASSWORD>")
        Dim response = Await client.ObtenerFigurasAsync(token)

        Dim fechacreacion As DateTime = DateTime.Now
        Dim htmlBoletines As String = ""

        Dim TextoAgregadoBoletinUrbanismo = bd.Ficheros.FirstOrDefault(Function(x) x.Descripcion = "TEXTO_AGREGADO_BOLETIN_URBANISMO")
        If TextoAgregadoBoletinUrbanismo IsNot Nothing Then htmlBoletines &= System.Text.Encoding.UTF8.GetString(TextoAgregadoBoletinUrbanismo.Fichero)


        Dim htmlBoletinesAprobaciones As String = ""
        ' The aprobadas and tramitacionesPrevias lists fill the two sections with the same
        ' headings, table head and row layout as GenerarBoletinUrbanismo, but without the
        ' already-published filtering against local mark rows.
        For Each apro In response.aprobadas
            htmlBoletinesAprobaciones &= GetFilaBoletinAPI(apro)
        Next

        If htmlBoletinesAprobaciones <> "" Then
            htmlBoletines &= "<h5 class=""TituloTexto MargenTituloTexto"">Tramitación previa a la aprobación definitiva</h5>"
            htmlBoletines &= GetHeadBoletin()
            htmlBoletines &= htmlBoletinesAprobaciones
            htmlBoletines &= "</table>"
        End If

        Dim htmlBoletinesTramitaciones As String = ""
        For Each tram In response.tramitacionesPrevias
            htmlBoletinesTramitaciones &= GetFilaBoletinAPI(tram)
        Next

        If htmlBoletinesTramitaciones <> "" Then
            htmlBoletines &= "<br><h5 class=""TituloTexto MargenTituloTexto"" style=""padding-top:20px"">Aprobaciones definitivas y trámites posteriores</h5>"
            htmlBoletines &= GetHeadBoletin()
            htmlBoletines &= htmlBoletinesTramitaciones
            htmlBoletines &= "</table>"
        End If

        ' The figures of both lists are marked as sent on the API side, and a bulletin is returned
        ' whenever either list has figures.
        If MarcarComoPublicadas Then
            ' The codes are sent with the tramitacionesPrevias first and the aprobadas after them,
            ' so 2 and 3 figures give a list of 5. The call is made even when both lists are
            ' empty, and before the publication below is built.
            Dim codigosFiguras = (From p In response.tramitacionesPrevias Select p.codFigura).ToList()
            codigosFiguras.AddRange((From p In response.aprobadas Select p.codFigura))
            ' The timestamp is whole seconds since 1970-01-01 in UTC; for example, 1970-01-02
            ' 00:00 UTC gives 86400.
            Dim timestamp As Long = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds)
            Await client.MarcarFigurasEnviadasAsync(token, timestamp, codigosFiguras)
        End If



        If htmlBoletinesAprobaciones <> "" Or htmlBoletinesTramitaciones <> "" Then
            Dim publicacionPadre As New bdCOASVD.PublicacionesWeb
            publicacionPadre.Titulo = "Boletín de urbanismo, " & fechacreacion.ToShortDateString
            publicacionPadre.FechaCreacion = fechacreacion
            publicacionPadre.FechaPublicacion = fechaEnvio
            publicacionPadre.idCreador = 1
            publicacionPadre.idPublicacionPadre = idPadre
            publicacionPadre.FechaNewsletter = fechaEnvio
            Dim idTipoImagenBoletin = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPFIC.PLBOL").idEnumeracion
            ' First throws if no bulletin image of the TIPFIC.PLBOL type exists. By then the
            ' figures may already have been marked as sent on the service side.
            publicacionPadre.idFicheroMultimedia = bd.Ficheros.First(Function(x) x.Descripcion = "IMAGEN_BOLETIN_URBANISMO" AndAlso x.idTipo = idTipoImagenBoletin).idFichero
            Dim categoriaNews As New bdCOASVD.CategoriaPublicacionesWeb
            categoriaNews.idcategoria = idCategoria
            publicacionPadre.CategoriaPublicacionesWeb.Add(categoriaNews)
            Dim fi As New bdCOASVD.Ficheros
            fi.NombreFichero = "publicacion.html"
            fi.FechaCreacion = fechacreacion
            fi.idTipo = idTipo
            fi.Fichero = System.Text.Encoding.UTF8.GetBytes(htmlBoletines)
            publicacionPadre.Ficheros = fi

            Return publicacionPadre

        End If

        Return Nothing


    End Function


End Class
