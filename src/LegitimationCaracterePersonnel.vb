' Maps rows of the LegitimationCaracterePersonnel table, each a required label with an optional
' description, and lists the Traitement rows that refer to each entry.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("LegitimationCaracterePersonnel")>
Partial Public Class LegitimationCaracterePersonnel

    Public Property Id As Int64

    ''' <summary>
    ''' Required together with StringLength(50) makes a null, empty or over-50-character label fail
    ''' validation.
    ''' </summary>
    <Required>
    <StringLength(50)>
    <Display(Name:="Nom de la donnée :")>
    Public Property Libelle As String

    <DataType(DataType.MultilineText)>
    <Display(Name:="Description (optionnel) :")>
    Public Property Tooltip As String

    ''' <summary>
    ''' Created empty at construction; Overridable lets a derived proxy type supply its own getter.
    ''' </summary>
    Public Overridable Property Traitement As ICollection(Of Traitement) = New HashSet(Of Traitement)

End Class
