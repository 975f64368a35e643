-- A small data set for the example, loaded into the three databases by basesdatos.sh.
INSERT INTO "Enumeraciones" ("Codigo", "Fecha1", "ValorNumerico1") VALUES
    ('TIPFIC.HTMLPUB', NULL, NULL), ('TIPFIC.PLBOL', NULL, NULL),
    ('CONF.FECMINBOLPLA', now() - interval '1 day', NULL), ('ENUMNEWS.ORDEN', NULL, 1);
INSERT INTO "Ficheros" ("idTipo", "Descripcion")
    SELECT "idEnumeracion", descripcion FROM "Enumeraciones",
        (VALUES ('IMAGEN_BOLETIN_URBANISMO'), ('IMAGEN_BOLETIN_CONCURSOS')) AS imagenes (descripcion)
    WHERE "Codigo" = 'TIPFIC.PLBOL';
INSERT INTO "TiposCategoriasPublicacionesWeb" ("idTipoCategoria", "idCategoriaPadre", "Codigo", "Descripcion", "GrupoNewsletter", "Orden") VALUES
    (1, NULL, 'cultura', 'Cultura', true, 1), (2, NULL, 'urbanismo', 'Urbanismo', true, 2),
    (3, NULL, 'concursos', 'Concursos', true, 3), (4, 2, 'boletines-urbanismo', 'Boletines de urbanismo', false, 0),
    (5, 3, 'boletines-concursos', 'Boletines de concursos', false, 0);
INSERT INTO "PublicacionesWeb" ("idPublicacionWeb", "idPublicacionPadre", "Codigo", "Titulo", "FechaPublicacion") VALUES
    (7, NULL, 'NOTICIAS', 'Noticias', NULL),
    (8, 7, NULL, 'Jornada sobre rehabilitación energética', now() - interval '1 hour'),
    (9, 7, NULL, 'Exposición de proyectos de fin de carrera', NULL);
ALTER TABLE "PublicacionesWeb" ALTER COLUMN "idPublicacionWeb" RESTART WITH 10;
INSERT INTO "CategoriaPublicacionesWeb" ("idPublicacionWeb", "idcategoria") VALUES (8, 2), (9, 1);

\connect planeamiento
INSERT INTO "BoletinAprobaciones" VALUES (1, 'DOS HERMANAS', 'PLAN PARCIAL', 'A1', 'SECTOR NORTE');
INSERT INTO "BoletinTramitaciones" VALUES (2, 'ÉCIJA', 'ESTUDIO DE DETALLE', 'T2', 'MANZANA DEL MERCADO');

\connect oficinaconcursos
INSERT INTO "ambitos" ("idAmbito", "idAmbitoPadre", "Descripcion", "ColorFondoRGBA") VALUES
    (1, NULL, 'NACIONAL', 'A9C8F0FF'), (2, 1, 'ANDALUCÍA', 'B7E1A1FF'),
    (3, 2, 'SEVILLA', 'F4B6B6FF'), (4, NULL, 'INTERNACIONAL', 'F6E3A1FF');
INSERT INTO "descriptores" ("idDescriptor", "Descripcion", "Titulo", "Orden") VALUES
    (1, 'CONCURSOS', 'Concursos', 1), (2, 'PREMIOS', 'PREMIOS Y CERTÁMENES', 2);
INSERT INTO "tiposavisos" ("Aviso") VALUES ('ACCIÓN SOLDEREL'), ('ACCIÓN SOLDEREL FINALIZADA');
INSERT INTO "publicaciones" ("idAmbito", "idDescriptor", "Titulo", "EnlaceWeb", "VisibleEnWeb", "FechaListoEnvio") VALUES
    (3, 1, 'Concurso de ideas para la plaza mayor', 'plaza-mayor', true, now()),
    (1, 1, 'Concurso nacional de vivienda social', 'vivienda-social', true, now()),
    (4, 2, 'Premio internacional de paisaje', 'premio-paisaje', true, now());
