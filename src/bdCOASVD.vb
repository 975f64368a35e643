Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports Microsoft.EntityFrameworkCore

Namespace Global.bdCOASVD

    ''' <summary>The web site's database (connection string in COASVD_DB).</summary>
    Public Class COASVDEntities
        Inherits ComunSolderel.Contexto

        ''' <summary>
        ''' The name is only stored here; Contexto's OnConfiguring reads COASVD_DB when EF Core
        ''' first configures the context, so the variable must be set before the context is first
        ''' used, not necessarily before it is built.
        ''' </summary>
        Public Sub New()
            MyBase.New("COASVD_DB")
        End Sub

        Public Overridable Property PublicacionesWeb As DbSet(Of PublicacionesWeb)
        Public Overridable Property Enumeraciones As DbSet(Of Enumeraciones)
        Public Overridable Property TiposCategoriasPublicacionesWeb As DbSet(Of TiposCategoriasPublicacionesWeb)
        Public Overridable Property Ficheros As DbSet(Of Ficheros)
        ''' <summary>
        ''' The set has the same name as its entity class; the example program reads a saved
        ''' newsletter back through bd.newsletter.Find with its idNewsletter.
        ''' </summary>
        Public Overridable Property newsletter As DbSet(Of newsletter)

        ''' <summary>
        ''' Like the other AddTo methods, this only tracks the entity as Added; nothing reaches the
        ''' database until SaveChanges on this same context.
        ''' </summary>
        Public Sub AddToPublicacionesWeb(publicacion As PublicacionesWeb)
            PublicacionesWeb.Add(publicacion)
        End Sub

        Public Sub AddTonewsletter(news As newsletter)
            newsletter.Add(news)
        End Sub

        ''' <summary>
        ''' DbContext.Remove marks the entity Deleted, and the row is only deleted by the next
        ''' SaveChanges.
        ''' </summary>
        Public Sub DeleteObject(entidad As Object)
            Remove(entidad)
        End Sub
    End Class

    Public Class Utilidades
        ''' <summary>
        ''' Each call gives a separate context with its own change tracker, so entities loaded
        ''' through one are not tracked by another and must be saved by the context that loaded
        ''' them.
        ''' </summary>
        Public Shared Function NuevoContextoCOASVD() As COASVDEntities
            Return New COASVDEntities
        End Function
    End Class

    Public Class PublicacionesWeb
        <Key> Public Property idPublicacionWeb As Integer
        ''' <summary>
        ''' The tests give every bulletin publication idPublicacionPadre 7, the NOTICIAS publication
        ''' that Datos seeds with that fixed key.
        ''' </summary>
        Public Property idPublicacionPadre As Integer?
        Public Property Codigo As String
        Public Property Titulo As String
        Public Property FechaCreacion As DateTime?
        Public Property FechaPublicacion As DateTime?
        Public Property FechaNewsletter As DateTime?
        Public Property FechaBajada As DateTime?
        Public Property idCreador As Integer?
        ''' <summary>The publication's HTML file.</summary>
        Public Property idFichero As Integer?
        ''' <summary>The publication's image.</summary>
        Public Property idFicheroMultimedia As Integer?
        ''' <summary>
        ''' Two navigations to the same entity type need their ForeignKey attributes so that EF Core
        ''' knows which column backs each; callers read the HTML through Ficheros, and the tests
        ''' decode pub.Ficheros.Fichero as UTF-8.
        ''' </summary>
        <ForeignKey("idFichero")> Public Overridable Property Ficheros As Ficheros
        <ForeignKey("idFicheroMultimedia")> Public Overridable Property Ficheros1 As Ficheros
        ''' <summary>
        ''' On a collection, ForeignKey names the property on the dependent side,
        ''' CategoriaPublicacionesWeb.idPublicacionWeb. The list is created up front so that
        ''' categories can be added to a new, unsaved publication, as Datos.Publicacion does.
        ''' </summary>
        <ForeignKey("idPublicacionWeb")> Public Overridable Property CategoriaPublicacionesWeb As ICollection(Of CategoriaPublicacionesWeb) = New List(Of CategoriaPublicacionesWeb)
    End Class

    Public Class CategoriaPublicacionesWeb
        <Key> Public Property idCategoriaPublicacionWeb As Integer
        Public Property idPublicacionWeb As Integer
        Public Property idcategoria As Integer
        ''' <summary>
        ''' The attribute must spell the property exactly as declared, with the lower-case c.
        ''' </summary>
        <ForeignKey("idcategoria")> Public Overridable Property TiposCategoriasPublicacionesWeb As TiposCategoriasPublicacionesWeb
    End Class

    Public Class TiposCategoriasPublicacionesWeb
        <Key> Public Property idTipoCategoria As Integer
        ''' <summary>
        ''' Datos seeds top-level categories with GrupoNewsletter and Orden 1 to 3, and bulletin
        ''' subcategories that point to their parent through this id.
        ''' </summary>
        Public Property idCategoriaPadre As Integer?
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property GrupoNewsletter As Boolean
        Public Property Orden As Integer
    End Class

    Public Class Enumeraciones
        <Key> Public Property idEnumeracion As Integer
        ''' <summary>
        ''' Rows are looked up by Codigo; Datos seeds codes that carry only a date in Fecha1 or only
        ''' a number in ValorNumerico1.
        ''' </summary>
        Public Property Codigo As String
        Public Property Fecha1 As DateTime?
        Public Property ValorNumerico1 As Integer?
    End Class

    Public Class Ficheros
        <Key> Public Property idFichero As Integer
        Public Property idTipo As Integer
        Public Property NombreFichero As String
        Public Property Descripcion As String
        Public Property FechaCreacion As DateTime?
        ''' <summary>
        ''' The file's content as bytes; bulletin HTML is stored UTF-8 encoded.
        ''' </summary>
        Public Property Fichero As Byte()
    End Class

    Public Class newsletter
        <Key> Public Property idNewsletter As Integer
        Public Property Nombre As String
        Public Property FechaAlta As DateTime
        Public Property FechaEnvioProgramado As DateTime?
        Public Property IncluirCabecera As Boolean
        Public Property QuitarFecha As Boolean
        Public Property IncluirMargenes As Boolean
        Public Property IncluirPie As Boolean
        ''' <summary>The HTML of a free-form newsletter.</summary>
        Public Property idFichero As Integer?
        <ForeignKey("idFichero")> Public Overridable Property Ficheros As Ficheros
        ''' <summary>
        ''' Points at NewsletterPublicacionesWeb.idNewsletter; that join row has no navigation back
        ''' to the newsletter.
        ''' </summary>
        <ForeignKey("idNewsletter")> Public Overridable Property NewsletterPublicacionesWeb As ICollection(Of NewsletterPublicacionesWeb) = New List(Of NewsletterPublicacionesWeb)
    End Class

    Public Class NewsletterPublicacionesWeb
        <Key> Public Property idNewsletterPublicacionWeb As Integer
        Public Property idNewsletter As Integer
        Public Property idPublicacionWeb As Integer
        ''' <summary>
        ''' The join row holds only ids and a navigation to the publication, which is loaded lazily
        ''' through the proxy when first read.
        ''' </summary>
        <ForeignKey("idPublicacionWeb")> Public Overridable Property PublicacionesWeb As PublicacionesWeb
    End Class

    ''' <summary>A subscriber's category; the web site loads them and hands them to the rendering.</summary>
    Public Class suscripciones
        ''' <summary>
        ''' No DbSet or navigation reaches this class, so EF Core does not map it to a table.
        ''' </summary>
        Public Property idTipoCategoria As Integer
        Public Property idColegiado As Integer?
        Public Property emails As String
    End Class

End Namespace
