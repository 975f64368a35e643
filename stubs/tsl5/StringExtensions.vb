' Stand-in for the maker's tsl5 helper library, which is not served by any registry: only the
' string extensions that ComunSolderel calls, written from their names and callers.
Imports System.Runtime.CompilerServices

Namespace Extensiones

    Public Module StringExtensions

        ''' <summary>Nothing becomes an empty string; any other text is returned as it is.</summary>
        <Extension()>
        Public Function NothingAVacio(texto As String) As String
            Return If(texto, "")
        End Function

        ''' <summary>Upper-cases the first letter and leaves the rest as it is.</summary>
        <Extension()>
        Public Function PrimeraLetraMayusculas(texto As String) As String
            If String.IsNullOrEmpty(texto) Then Return texto
            Return Char.ToUpper(texto(0)) & texto.Substring(1)
        End Function

        ''' <summary>Sentence case: the first letter upper-cased and the rest lower-cased.</summary>
        <Extension()>
        Public Function PrimeraLetraFraseMayusculas(texto As String) As String
            If String.IsNullOrEmpty(texto) Then Return texto
            Return PrimeraLetraMayusculas(texto.ToLower())
        End Function

    End Module

End Namespace
