Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.CompilerServices
Imports Microsoft.EntityFrameworkCore

Namespace Global.bdPlaneamiento

    ''' <summary>The planning database (connection string in PLANEAMIENTO_DB).</summary>
    Public Class PLANEAMIENTOEntities
        Inherits ComunSolderel.Contexto

        ''' <summary>
        ''' Only the variable name is stored; PLANEAMIENTO_DB is read when the context is
        ''' configured.
        ''' </summary>
        Public Sub New()
            MyBase.New("PLANEAMIENTO_DB")
        End Sub

        ''' <summary>
        ''' Unlike the other two databases, the factory lives on the context class itself; each call
        ''' gives a separate context and change tracker.
        ''' </summary>
        Public Shared Function NuevaConexion() As PLANEAMIENTOEntities
            Return New PLANEAMIENTOEntities
        End Function

        Public Overridable Property acciones As DbSet(Of acciones)
        Public Overridable Property BoletinAprobaciones As DbSet(Of BoletinAprobaciones)
        Public Overridable Property BoletinTramitaciones As DbSet(Of BoletinTramitaciones)
        Public Overridable Property publicacionesnewsletter As DbSet(Of publicacionesnewsletter)

        Public Sub AddTopublicacionesnewsletter(publicacion As publicacionesnewsletter)
            publicacionesnewsletter.Add(publicacion)
        End Sub
    End Class

    ''' <summary>A request to the planning database's update service, which writes its Respuesta.</summary>
    Public Class acciones
        <Key> Public Property idAccion As Integer
        Public Property Accion As String
        Public Property FechaCreacion As DateTime?
        Public Property Respuesta As String
    End Class

    ''' <summary>A row of a planning bulletin source.</summary>
    Public MustInherit Class FilaBoletin
        ''' <summary>
        ''' An Id that the caller sets to a nonzero value is inserted as given. The tests reuse one
        ''' Id in both bulletin tables, so an Id identifies a row only within its table.
        ''' </summary>
        <Key> Public Property Id As Integer
        Public Property MUN As String
        Public Property FIG As String
        Public Property COD As String
        Public Property DEN As String
    End Class

    Public Class BoletinAprobaciones
        Inherits FilaBoletin
    End Class

    Public Class BoletinTramitaciones
        Inherits FilaBoletin
    End Class

    ''' <summary>A bulletin row already sent.</summary>
    Public Class publicacionesnewsletter
        <Key> Public Property idPublicacionNewsletter As Integer
        ''' <summary>
        ''' Holds the Id of a bulletin row that has been sent; the tests expect Id 2, present in
        ''' both tables, to be recorded once.
        ''' </summary>
        Public Property idTabla_Lestpla As Integer
        Public Property FechaCreacion As DateTime?
    End Class

End Namespace

Module ExtensionesDbSet
    ''' <summary>ObjectContext's ObjectSet.AddObject on an EF Core set.</summary>
    <Extension()>
    Public Sub AddObject(Of T As Class)(conjunto As DbSet(Of T), entidad As T)
        ' Only tracks the entity as Added; the insert happens on SaveChanges.
        conjunto.Add(entidad)
    End Sub
End Module
