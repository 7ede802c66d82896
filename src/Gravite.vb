' Maps rows of the Gravite table, each with a label and an optional multiline description under
' French form captions, and lists the AccesIllegitime, DisparitionDonnee and
' ModificationNonDesiree rows linked to each entry.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("Gravite")>
Partial Public Class Gravite
    Public Property Id As Int64

    ''' <summary>
    ''' Unlike the other lookup tables, Libelle has no Required here, so a null label passes
    ''' validation; only its length is capped at 75.
    ''' </summary>
    <StringLength(75)>
    <Display(Name:="Nom de la donnée :")>
    Public Property Libelle As String

    <DataType(DataType.MultilineText)>
    <Display(Name:="Description (optionnel) :")>
    Public Property Tooltip As String

    ''' <summary>
    ''' Each collection starts as an empty HashSet, so code can add links without checking for null.
    ''' </summary>
    Public Overridable Property AccesIllegitime As ICollection(Of AccesIllegitime) = New HashSet(Of AccesIllegitime)

    Public Overridable Property DisparitionDonnee As ICollection(Of DisparitionDonnee) = New HashSet(Of DisparitionDonnee)

    Public Overridable Property ModificationNonDesiree As ICollection(Of ModificationNonDesiree) = New HashSet(Of ModificationNonDesiree)
End Class
