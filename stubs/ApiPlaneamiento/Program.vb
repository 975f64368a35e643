' Starts the planning API's stand-in: prefix (http://127.0.0.1:5080/), user, password, figures file.
Module Program
    Sub Main(args As String())
        Dim servidor As New ServidorApiPlaneamiento(args(0), args(1), args(2), args(3))
        servidor.Iniciar()
        Console.WriteLine("API de planeamiento en " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
