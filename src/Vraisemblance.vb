' Entity for the Vraisemblance table that holds an optional label of up to 75 characters and an
' optional free-text Tooltip, linked to collections of AccesIllegitime, DisparitionDonnee and
' ModificationNonDesiree rows.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Web

<Table("Vraisemblance")>
Public Class Vraisemblance
    ''' <summary>
    ''' All three collections start empty, so related rows can be added to a new instance without a
    ''' null check, and Overridable lets Entity Framework override them for lazy loading.
    ''' </summary>
    Public Sub New()
        Me.AccesIllegitime = New HashSet(Of AccesIllegitime)()
        Me.DisparitionDonnee = New HashSet(Of DisparitionDonnee)()
        Me.ModificationNonDesiree = New HashSet(Of ModificationNonDesiree)()
    End Sub

    Public Property Id As Long
    <Display(Name:="Nom de la donnée :")>
    <StringLength(75)>
    Public Property Libelle As String
    <Display(Name:="Description (optionnel) :")>
    <DataType(DataType.MultilineText)>
    Public Property Tooltip As String

    Public Overridable Property AccesIllegitime As ICollection(Of AccesIllegitime)
    Public Overridable Property DisparitionDonnee As ICollection(Of DisparitionDonnee)
    Public Overridable Property ModificationNonDesiree As ICollection(Of ModificationNonDesiree)

End Class
