' Maps the ModificationNonDesiree table. Each row points to one Gravite and one Vraisemblance
' through its two Int64 columns. It also links to many Traitement, MesureTraitement, SourceMenace
' and SourceRisque rows. Gravite and MesureTraitement each hold a ModificationNonDesiree
' collection, so those links can be walked from either side.
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("ModificationNonDesiree")>
Partial Public Class ModificationNonDesiree
    Public Property Id As Int64

    ''' <summary>
    ''' Non-nullable, so both references always hold a value; an unset one stays 0.
    ''' </summary>
    Public Property IdGravite As Int64

    Public Property IdVraisemblance As Int64

    Public Overridable Property Gravite As Gravite

    Public Overridable Property Vraisemblance As Vraisemblance

    ''' <summary>
    ''' All four collections begin as empty HashSets, so links can be added right after
    ''' construction.
    ''' </summary>
    Public Overridable Property Traitement As ICollection(Of Traitement) = New HashSet(Of Traitement)

    Public Overridable Property MesureTraitement As ICollection(Of MesureTraitement) = New HashSet(Of MesureTraitement)

    Public Overridable Property SourceMenace As ICollection(Of SourceMenace) = New HashSet(Of SourceMenace)

    Public Overridable Property SourceRisque As ICollection(Of SourceRisque) = New HashSet(Of SourceRisque)
End Class
