Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("DureeConservationDonnee")>
Public Class DureeConservationDonnee
    Public Property Id As Long
    ''' <summary>
    ''' Libelle here is capped at 50 characters, not 75 as in the sibling lookup classes.
    ''' </summary>
    <Required>
    <StringLength(50)>
    <Display(Name:="Nom de la donnée :")>
    Public Property Libelle As String
    ''' <summary>
    ''' Without a DataType attribute, Tooltip gets a single-line editor, unlike the sibling classes.
    ''' </summary>
    <Display(Name:="Description (optionnel) :")>
    Public Property Tooltip As String
    Public Overridable Property Traitement As ICollection(Of Traitement) = New HashSet(Of Traitement)
End Class
