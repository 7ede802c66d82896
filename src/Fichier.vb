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
End Class
