Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Drawing
Imports System.Linq.Expressions
Imports Microsoft.EntityFrameworkCore
Imports Microsoft.EntityFrameworkCore.Diagnostics
Imports Microsoft.EntityFrameworkCore.Query
Imports tsl5.Extensiones.StringExtensions

Namespace Global.bdOficinaConcursos

    ''' <summary>The tender office's database (connection string in OFICINACONCURSOS_DB).</summary>
    Public Class OFICINACONCURSOSEntities
        Inherits ComunSolderel.Contexto

        ''' <summary>
        ''' Only the variable name is stored; it is read when the context is configured.
        ''' </summary>
        Public Sub New()
            MyBase.New("OFICINACONCURSOS_DB")
        End Sub

        Public Overridable Property ambitos As DbSet(Of ambitos)
        Public Overridable Property descriptores As DbSet(Of descriptores)
        Public Overridable Property publicaciones As DbSet(Of publicaciones)
        Public Overridable Property tiposavisos As DbSet(Of tiposavisos)
        Public Overridable Property modificaciones As DbSet(Of modificaciones)

        Protected Overrides Sub OnConfiguring(opciones As DbContextOptionsBuilder)
            ' The base call comes first so that Npgsql and lazy-loading proxies are configured
            ' before the interceptor is added.
            MyBase.OnConfiguring(opciones)
            ' A fresh interceptor for each configured context; it holds no state, so sharing is
            ' not needed.
            opciones.AddInterceptors(New AgrupacionInterceptor)
        End Sub
    End Class

    ''' <summary>
    ''' EF Core can't translate Visual Basic's "Group By key Into p = Group ... Select
    ''' p.FirstOrDefault", a GroupBy with a result selector followed by a Select on its members.
    ''' Before a query compiles, this rewrites it as GroupBy(key).Select(Function(g) ...), with the
    ''' key read as g.Key and the group as g, which EF Core translates.
    ''' </summary>
    Public Class AgrupacionInterceptor
        Inherits ExpressionVisitor
        Implements IQueryExpressionInterceptor

        ''' <summary>
        ''' ExpressionVisitor returns the same tree when no node changes, so queries without the
        ''' pattern reach EF Core untouched. This runs when a query starts compiling, not on every
        ''' execution of an already compiled query.
        ''' </summary>
        Public Function QueryCompilationStarting(consulta As Expression, datos As QueryExpressionEventData) As Expression Implements IQueryExpressionInterceptor.QueryCompilationStarting
            Return Visit(consulta)
        End Function

        ''' <summary>
        ''' The pattern is a Queryable.Select whose source is a GroupBy call with three arguments:
        ''' source, key selector and a third lambda. Anything else goes through the base visitor,
        ''' which still visits the children, so a nested occurrence is rewritten too.
        ''' </summary>
        Protected Overrides Function VisitMethodCall(llamada As MethodCallExpression) As Expression
            Dim agrupacion = TryCast(llamada.Arguments.FirstOrDefault, MethodCallExpression)
            If llamada.Method.DeclaringType IsNot GetType(Queryable) OrElse llamada.Method.Name <> "Select" OrElse agrupacion Is Nothing OrElse
               agrupacion.Method.Name <> "GroupBy" OrElse agrupacion.Arguments.Count <> 3 Then Return MyBase.VisitMethodCall(llamada)
            ' Lambda arguments to Queryable methods arrive quoted, so the lambda is the Quote's
            ' operand.
            Dim resultado = CType(CType(agrupacion.Arguments(2), UnaryExpression).Operand, LambdaExpression)
            ' A three-argument GroupBy whose third lambda takes one parameter is an element
            ' selector, not a result selector, and is left alone.
            If resultado.Parameters.Count <> 2 Then Return MyBase.VisitMethodCall(llamada)

            ' For GroupBy with a result selector the generic arguments are (TSource, TKey,
            ' TResult); only the first two are reused.
            Dim tipos = agrupacion.Method.GetGenericArguments()
            ' Queryable has a single GroupBy overload with two parameters, GroupBy(source,
            ' keySelector), closed here over TSource and TKey.
            Dim groupBy = GetType(Queryable).GetMethods().First(Function(m) m.Name = "GroupBy" AndAlso m.GetParameters().Length = 2).MakeGenericMethod(tipos(0), tipos(1))
            ' The source is visited so that a pattern inside it is rewritten first; the key
            ' selector is reused unchanged.
            Dim grupos = Expression.Call(groupBy, Visit(agrupacion.Arguments(0)), agrupacion.Arguments(1))
            ' g has type IGrouping(Of TKey, TSource), whose type arguments come in the reverse
            ' order of the method's.
            Dim g = Expression.Parameter(GetType(IGrouping(Of ,)).MakeGenericType(tipos(1), tipos(0)), "g")
            ' The result selector's first parameter (the key) becomes g.Key and its second (the
            ' group) becomes g. With "Group By a = x.idAmbito Into p = Group", the result
            ' selector's body, an object with members a and p, becomes one with a = g.Key and p =
            ' g.
            Dim anonimo = New ReplacingExpressionVisitor(resultado.Parameters.ToArray(), {Expression.Property(g, "Key"), g}).Visit(resultado.Body)
            Dim selector = CType(CType(llamada.Arguments(1), UnaryExpression).Operand, LambdaExpression)
            ' The outer selector's parameter, the anonymous object, is replaced by that rebuilt
            ' body, so an expression such as p.FirstOrDefault now reads the group through g.
            Dim cuerpo = ReplacingExpressionVisitor.Replace(selector.Parameters(0), anonimo, selector.Body)
            ' Select is rebuilt over (grouping, selector result) and takes the quoted lambda over
            ' g, which keeps the shape that Queryable expects.
            Return Expression.Call(llamada.Method.GetGenericMethodDefinition().MakeGenericMethod(g.Type, selector.ReturnType), grupos, Expression.Quote(Expression.Lambda(cuerpo, g)))
        End Function
    End Class

    Public Class Utilidades
        Public Shared Function NuevaConexion() As OFICINACONCURSOSEntities
            Return New OFICINACONCURSOSEntities
        End Function
    End Class

    Public Class ambitos
        <Key> Public Property idAmbito As Integer
        Public Property idAmbitoPadre As Integer?
        Public Property Descripcion As String
        ''' <summary>The background colour as hexadecimal RRGGBBAA.</summary>
        Public Property ColorFondoRGBA As String
        ''' <summary>
        ''' The parent ambit through idAmbitoPadre; the tests build chains such as SEVILLA under
        ''' ANDALUCÍA under NACIONAL.
        ''' </summary>
        <ForeignKey("idAmbitoPadre")> Public Overridable Property ambitos2 As ambitos

        <NotMapped> Public ReadOnly Property ColorFondoSDC As Color
            Get
                ' All eight hex digits are expected. "FF000080" gives 0xFF000080: alpha is the low
                ' byte 0x80 = 128, red is bits 24–31 = 255, and green and blue are 0. A six-digit
                ' "FF0000" would be read as alpha 0, red 0, green 255, blue 0. Convert.ToUInt32
                ' returns 0 for Nothing, which gives transparent black.
                Dim rgba = Convert.ToUInt32(ColorFondoRGBA, 16)
                Return Color.FromArgb(CInt(rgba And &HFF), CInt(rgba >> 24), CInt((rgba >> 16) And &HFF), CInt((rgba >> 8) And &HFF))
            End Get
        End Property

        ''' <summary>
        ''' NotMapped, so it can be read on loaded entities but can't be used where EF Core must
        ''' translate it to SQL, such as in a Where.
        ''' </summary>
        <NotMapped> Public ReadOnly Property DescripcionPrimeraMayus As String
            Get
                Return Descripcion.PrimeraLetraFraseMayusculas
            End Get
        End Property
    End Class

    Public Class descriptores
        <Key> Public Property idDescriptor As Integer
        Public Property Descripcion As String
        Public Property Titulo As String
        Public Property Orden As Integer
    End Class

    Public Class tiposavisos
        <Key> Public Property idTipoAviso As Integer
        Public Property Aviso As String
    End Class

    Public Class publicaciones
        <Key> Public Property idPublicacion As Integer
        Public Property idAmbito As Integer?
        Public Property idDescriptor As Integer
        Public Property Titulo As String
        Public Property EnlaceWeb As String
        Public Property VisibleEnWeb As Boolean
        Public Property FechaListoEnvio As DateTime?
        Public Property FechaCircular As DateTime?
        <ForeignKey("idAmbito")> Public Overridable Property ambitos As ambitos
        <ForeignKey("idDescriptor")> Public Overridable Property descriptores As descriptores
        ''' <summary>
        ''' No ForeignKey attribute is needed here: EF Core pairs this collection with
        ''' modificaciones.publicaciones, whose attribute names idPublicacion.
        ''' </summary>
        Public Overridable Property modificaciones As ICollection(Of modificaciones) = New List(Of modificaciones)

        ''' <summary>The stored ambit's description.</summary>
        <NotMapped> Public ReadOnly Property Ambito As String
            Get
                ' Gives Nothing for a publication with no ambit; otherwise the ambit is loaded
                ' lazily on first access.
                Return ambitos?.Descripcion
            End Get
        End Property

        <NotMapped> Public ReadOnly Property AmbitoPrimeraMayus As String
            Get
                ' Being an extension call, a Nothing Ambito is passed into the method rather than
                ' failing at the call.
                Return Ambito.PrimeraLetraFraseMayusculas
            End Get
        End Property
    End Class

    Public Class modificaciones
        <Key> Public Property idModificacion As Integer
        Public Property idPublicacion As Integer
        ''' <summary>
        ''' There is no navigation to tiposavisos; callers match on the id, as the tests do when
        ''' they look a type up by its Aviso text.
        ''' </summary>
        Public Property idTipoAviso As Integer?
        Public Property VisibleEnWeb As Boolean
        Public Property FechaListoEnvio As DateTime?
        Public Property FechaCircular As DateTime?
        <ForeignKey("idPublicacion")> Public Overridable Property publicaciones As publicaciones
    End Class

End Namespace
