Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("FinaliteDonnee")>
Public Class FinaliteDonnee
    Public Property Id As Long
    ''' <summary>
    ''' The label must be given and is limited to 75 characters, and the Display name is what forms
    ''' show.
    ''' </summary>
    <Display(Name:="Nom de la donnée :")>
    <Required>
    <StringLength(75)>
    Public Property Libelle As String
    ''' <summary>
    ''' MultilineText gives Tooltip a text-area editor, and it can be left empty.
    ''' </summary>
    <DataType(DataType.MultilineText)>
    <Display(Name:="Description (optionnel) :")>
    Public Property Tooltip As String
    Public Overridable Property Traitement As ICollection(Of Traitement) = New HashSet(Of Traitement)
End Class
