' Maps the MesureTraitement table, tying an entry with title, explanation and comment text to one
' Traitement through IdTraitement. It also links to many AccesIllegitime, DisparitionDonnee and
' ModificationNonDesiree rows, the last matching the MesureTraitement collection that
' ModificationNonDesiree holds.
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("MesureTraitement")>
Partial Public Class MesureTraitement
    Public Property Id As Int64

    ''' <summary>
    ''' No StringLength or Required is set, so a title of any length, or none, passes validation.
    ''' </summary>
    Public Property Titre As String

    Public Property Explication As String

    Public Property Commentaire As String

    ''' <summary>
    ''' Non-nullable Int64, so every row stores a value here; it is 0 until set.
    ''' </summary>
    Public Property IdTraitement As Int64

    Public Overridable Property Traitement As Traitement

    ''' <summary>
    ''' Each collection is created empty at construction, so adding links needs no null check.
    ''' </summary>
    Public Overridable Property AccesIllegitime As ICollection(Of AccesIllegitime) = New HashSet(Of AccesIllegitime)

    Public Overridable Property DisparitionDonnee As ICollection(Of DisparitionDonnee) = New HashSet(Of DisparitionDonnee)

    Public Overridable Property ModificationNonDesiree As ICollection(Of ModificationNonDesiree) = New HashSet(Of ModificationNonDesiree)
End Class
