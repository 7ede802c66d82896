Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

''' <summary>
''' Each row of the AccesIllegitime table holds one Gravite id and one Vraisemblance id, plus four
''' sets of linked rows.
''' </summary>
<Table("AccesIllegitime")>
Public Class AccesIllegitime
    Public Property Id As Long
    ''' <summary>
    ''' Both ids are Long rather than Long?, so neither can be left null.
    ''' </summary>
    Public Property IdGravite As Long
    Public Property IdVraisemblance As Long
    Public Overridable Property Gravite As Gravite
    Public Overridable Property Vraisemblance As Vraisemblance
    ''' <summary>
    ''' Overridable lets Entity Framework lazy-load these sets, and starting each as an empty
    ''' HashSet lets Add work on a new entity.
    ''' </summary>
    Public Overridable Property Traitement As ICollection(Of Traitement) = New HashSet(Of Traitement)
    Public Overridable Property MesureTraitement As ICollection(Of MesureTraitement) = New HashSet(Of MesureTraitement)
    Public Overridable Property SourceRisque As ICollection(Of SourceRisque) = New HashSet(Of SourceRisque)
    Public Overridable Property SourceMenace As ICollection(Of SourceMenace) = New HashSet(Of SourceMenace)
End Class
