Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("DonneeCaractereSensible")>
Public Class DonneeCaractereSensible
    Public Property Id As Long
    ''' <summary>
    ''' The name must be present and at most 75 characters, and model validation enforces both
    ''' before saving.
    ''' </summary>
    <Required>
    <StringLength(75)>
    <Display(Name:="Nom de la donnée :")>
    Public Property Libelle As String
    ''' <summary>
    ''' Tooltip is optional free text, shown as a multi-line area by editor templates.
    ''' </summary>
    <DataType(DataType.MultilineText)>
    <Display(Name:="Description (optionnel) :")>
    Public Property Tooltip As String
    Public Overridable Property Traitement As ICollection(Of Traitement) = New HashSet(Of Traitement)
End Class
