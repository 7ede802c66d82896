Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("DonneeCaracterePersonnel")>
Public Class DonneeCaracterePersonnel
    Public Property Id As Long
    ''' <summary>
    ''' Required and StringLength(75) reject an empty or over-long name on validation, and the
    ''' Display text is the form label.
    ''' </summary>
    <Display(Name:="Nom de la donnée :")>
    <Required>
    <StringLength(75)>
    Public Property Libelle As String
    ''' <summary>
    ''' Tooltip may stay null, and MultilineText makes editor templates render a text area.
    ''' </summary>
    <Display(Name:="Description (optionnel) :")>
    <DataType(DataType.MultilineText)>
    Public Property Tooltip As String
    Public Overridable Property Traitement As ICollection(Of Traitement) = New HashSet(Of Traitement)
End Class
