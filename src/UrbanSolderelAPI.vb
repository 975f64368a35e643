' Wraps a newsletter web API in three calls: a login that returns a token string, a GET that
' returns two lists of planning items, and a POST that reports which item codes were sent at a
' given epoch time. Every call goes through one shared HttpClient, which carries a fixed domain
' header from construction onward. The two token-taking methods write their token into that
' client's default Authorization header, so it stays on all later requests from the same instance.
' Each call throws on a non-success status and reads its JSON reply with Newtonsoft.Json.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports System.Linq

Public Class UrbanSolderelAPI

    Private ReadOnly _baseUrl As String
    Private ReadOnly _http As HttpClient

    Public Sub New(baseUrl As String)
        ' Trailing slashes are removed so the paths appended later, which start with "/", don't
        ' produce a double slash; for example "base/" becomes "base".
        _baseUrl = baseUrl.TrimEnd("/"c)
        _http = New HttpClient()

        _http.DefaultRequestHeaders.Add("Domain-Solderel", "urbancoas")
    End Sub

    ''' <summary>
    ''' Only reads the token field of the login reply; other fields in the reply are ignored.
    ''' </summary>
    Private Class LoginResponse
        Public Property token As String
    End Class

    ' El DTO completo, donde cada grupo de figuras es una lista
    Public Class FigurasResponse
        ''' <summary>
        ''' Keys absent from the JSON leave these lists as Nothing rather than empty.
        ''' </summary>
        Public Property tramitacionesPrevias As List(Of FiguraItem)
        Public Property aprobadas As List(Of FiguraItem)
    End Class

    Public Class FiguraItem
        Public Property urlBase As String
        Public Property codFigura As String
        Public Property tiposFigura As TipoFigura
        Public Property denominacion As String
        Public Property municipio As Municipio
    End Class

    Public Class TipoFigura
        Public Property idTipoFigura As String
        Public Property descTipoFigura As String
        Public Property orden As Integer
    End Class

    Public Class Municipio
        Public Property idMunicipio As String
        Public Property municipio As String
    End Class

    Public Class ConfirmacionEnvio
        Public Property message As String
        Public Property code As Integer
    End Class

    Public Async Function MarcarFigurasEnviadasAsync(
        token As String,
        fechaEnvioEpoch As Long,
        codigos As List(Of String)
    ) As Task(Of ConfirmacionEnvio)

        Dim url = $"{_baseUrl}/api/newsletter/figurasenviadas"
        ' This changes the shared client rather than this one request.
        _http.DefaultRequestHeaders.Authorization =
               New AuthenticationHeaderValue("Bearer", token)

        ' Codes "A" and "B" serialize as
        ' {"fechaEnvio":n,"figuras":[{"codFigura":"A"},{"codFigura":"B"}]}; a Nothing list throws
        ' in Select before any request is sent.
        Dim cuerpo = New With {
            .fechaEnvio = fechaEnvioEpoch,
            .figuras = codigos.Select(Function(c) New With {.codFigura = c}).ToList()
        }
        Dim json = JsonConvert.SerializeObject(cuerpo)
        Dim body = New StringContent(json, Encoding.UTF8, "application/json")

        Dim resp = Await _http.PostAsync(url, body)
        resp.EnsureSuccessStatusCode()
        Dim contenido = Await resp.Content.ReadAsStringAsync()

        Return JsonConvert.DeserializeObject(Of ConfirmacionEnvio)(contenido)
    End Function


    ''' <summary>
    ''' Hace el POST al endpoint y devuelve el token.
    ''' </summary>
    Public Async Function LoginAsync(username As String, password As String) As Task(Of String)
        ' 1) Construir URL y cuerpo
        Dim url = $"{_baseUrl}/auth/login"
        Dim payload = New With {.username = username, .password = password}
        Dim json = JsonConvert.SerializeObject(payload)
        Dim content = New StringContent(json, Encoding.UTF8, "application/json")

        ' 2) Hacer la petición y asegurarnos de éxito
        Dim resp = Await _http.PostAsync(url, content)
        resp.EnsureSuccessStatusCode()
        ' If the reply is the JSON literal null, data is Nothing and reading token throws; a reply
        ' without a token key returns Nothing.
        Dim body = Await resp.Content.ReadAsStringAsync()

        ' 3) Deserializar
        Dim data = JsonConvert.DeserializeObject(Of LoginResponse)(body)

        ' 4) Devolver el token
        Return data.token
    End Function

    Public Async Function ObtenerFigurasAsync(token As String) As Task(Of FigurasResponse)
        Dim url = $"{_baseUrl}/api/newsletter/consultafiguras"
        ' Same shared-header overwrite as in MarcarFigurasEnviadasAsync.
        _http.DefaultRequestHeaders.Authorization =
           New AuthenticationHeaderValue("Bearer", token)

        Dim resp = Await _http.GetAsync(url)
        resp.EnsureSuccessStatusCode()
        Dim body = Await resp.Content.ReadAsStringAsync()

        ' La respuesta solo contiene listas: deserializamos directo
        Return JsonConvert.DeserializeObject(Of FigurasResponse)(body)
    End Function

End Class
