' Creates the newsletter from the databases that COASVD_DB, PLANEAMIENTO_DB and
' OFICINACONCURSOS_DB point at, and writes its e-mail HTML to the file given (newsletter.html).
Imports ComunSolderel

Module Program
    Sub Main(args As String())
        Dim avisos = ""
        Dim news = UtilNewsletter.CrearNuevoNewsletter(avisos)
        Console.WriteLine(news.Nombre)
        If avisos <> "" Then Console.WriteLine("Avisos: " & avisos)

        Dim bd = bdCOASVD.Utilidades.NuevoContextoCOASVD
        Dim fichero = If(args.FirstOrDefault, "newsletter.html")
        IO.File.WriteAllText(fichero, UtilNewsletter.ObtenerHtmlNewsletter(bd, bd.newsletter.Find(news.idNewsletter), "https://web.example"))
        Console.WriteLine("HTML: " & IO.Path.GetFullPath(fichero))
    End Sub
End Module
