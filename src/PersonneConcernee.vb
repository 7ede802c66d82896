' Maps the PersonneConcernee table: each entry has a required label of up to 50 characters and an
' optional multiline description, and lists the Traitement rows linked to it.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("PersonneConcernee")>
Partial Public Class PersonneConcernee

    Public Property Id As Int64

    <Required>
    <StringLength(50)>
    <Display(Name:="Nom de la donnée :")>
    Public Property Libelle As String

    ''' <summary>
    ''' These attributes only shape how views show the field; no length limit applies.
    ''' </summary>
    <Display(Name:="Description (optionnel) :")>
    <DataType(DataType.MultilineText)>
    Public Property Tooltip As String

    ''' <summary>
    ''' Starts empty rather than null, so adding Traitement links needs no check.
    ''' </summary>
    Public Overridable Property Traitement As ICollection(Of Traitement) = New HashSet(Of Traitement)

End Class
