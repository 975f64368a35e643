' Stand-in for the planning office's web API, which can't be had here: a small HttpListener server
' with only the three calls that UrbanSolderelAPI makes. Login checks the user and password the
' server is started with and hands out a token; the other calls need that Bearer token. The
' figures come from a JSON file in the shape of FigurasResponse; those marked sent are left out.
Imports System.IO
Imports System.Net
Imports System.Text
Imports ComunSolderel
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class ServidorApiPlaneamiento

    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _usuario As String
    Private ReadOnly _clave As String
    Private ReadOnly _ficheroFiguras As String
    Private ReadOnly _tokens As New HashSet(Of String)

    ''' <summary>The fechaEnvio recorded for each codFigura marked sent.</summary>
    Public ReadOnly Property Enviadas As New Dictionary(Of String, Long)

    Public Sub New(prefijo As String, usuario As String, clave As String, ficheroFiguras As String)
        _listener.Prefixes.Add(prefijo)
        _usuario = usuario
        _clave = clave
        _ficheroFiguras = ficheroFiguras
    End Sub

    Public Sub Iniciar()
        _listener.Start()
        Task.Run(AddressOf Atender)
    End Sub

    Public Sub Detener()
        _listener.Close()
    End Sub

    Private Async Function Atender() As Task
        While _listener.IsListening
            Dim contexto As HttpListenerContext
            Try
                contexto = Await _listener.GetContextAsync()
            Catch ex As Exception When Not _listener.IsListening
                Return
            End Try
            SyncLock _tokens
                Responder(contexto)
            End SyncLock
        End While
    End Function

    Private Sub Responder(contexto As HttpListenerContext)
        Dim peticion = contexto.Request
        Dim cuerpo = New StreamReader(peticion.InputStream).ReadToEnd()
        Dim ruta = peticion.Url.AbsolutePath
        Dim token = If(peticion.Headers("Authorization"), "").Replace("Bearer ", "")
        Dim respuesta As Object = Nothing
        contexto.Response.StatusCode = 200

        If peticion.HttpMethod = "POST" AndAlso ruta.EndsWith("/auth/login") Then
            Dim datos = JObject.Parse(cuerpo)
            If datos.Value(Of String)("username") = _usuario AndAlso datos.Value(Of String)("password") = _clave Then
                token = Guid.NewGuid().ToString("N")
                _tokens.Add(token)
                respuesta = New With {.token = token}
            Else
                contexto.Response.StatusCode = 401
            End If
        ElseIf Not _tokens.Contains(token) Then
            contexto.Response.StatusCode = 401
        ElseIf peticion.HttpMethod = "GET" AndAlso ruta.EndsWith("/api/newsletter/consultafiguras") Then
            Dim figuras = JsonConvert.DeserializeObject(Of UrbanSolderelAPI.FigurasResponse)(File.ReadAllText(_ficheroFiguras))
            figuras.tramitacionesPrevias = figuras.tramitacionesPrevias.Where(Function(f) Not Enviadas.ContainsKey(f.codFigura)).ToList()
            figuras.aprobadas = figuras.aprobadas.Where(Function(f) Not Enviadas.ContainsKey(f.codFigura)).ToList()
            respuesta = figuras
        ElseIf peticion.HttpMethod = "POST" AndAlso ruta.EndsWith("/api/newsletter/figurasenviadas") Then
            Dim datos = JObject.Parse(cuerpo)
            For Each figura In datos("figuras")
                Enviadas(figura.Value(Of String)("codFigura")) = datos.Value(Of Long)("fechaEnvio")
            Next
            respuesta = New With {.message = $"{datos("figuras").Count()} figuras marcadas como enviadas", .code = 200}
        Else
            contexto.Response.StatusCode = 404
        End If

        If respuesta IsNot Nothing Then
            Dim json = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(respuesta))
            contexto.Response.ContentType = "application/json"
            contexto.Response.OutputStream.Write(json, 0, json.Length)
        End If
        contexto.Response.Close()
    End Sub

End Class
