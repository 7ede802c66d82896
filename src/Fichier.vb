Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("Fichier")>
Public Class Fichier
    Public Property Id As Long
    <Required>
    Public Property Path As String
    <Required>
    Public Property Nom As String
    Public Property IdTraitement As Long
    Public Overridable Property Traitement As Traitement

    ''' <summary>
    ''' Types of document a processing activity may hold: those the PDF export reads. Any other file,
    ''' a server page among them, is not stored under the web root.
    ''' </summary>
    Public Shared Function EstAutorise(nomFichier As String) As Boolean
        Return {".pdf", ".txt", ".doc", ".docx", ".xls", ".xlsx", ".xlk"}.Contains(IO.Path.GetExtension(nomFichier).ToLowerInvariant())
    End Function
End Class
