' Entity classes for the Service, Role and SourceMenace tables. The context's model builder links
' Service and Role to Utilisateur, and Service to Traitement, through required foreign keys. Every
' navigation collection starts as an empty HashSet.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("Service")>
Public Class [Service]
    Public Property Id As Long
    <StringLength(75)>
    Public Property Libelle As String

    ''' <summary>
    ''' Because it starts empty, a new Service can take Traitement rows without a null check.
    ''' </summary>
    Public Overridable Property Traitement As ICollection(Of Traitement) = New HashSet(Of Traitement)
    Public Overridable Property Utilisateur As ICollection(Of Utilisateur) = New HashSet(Of Utilisateur)
End Class

<Table("Role")>
Public Class Role
    Public Property Id As Long
    ''' <summary>
    ''' With Required and a length of 10, Entity Framework validation rejects saving a null, empty
    ''' or longer name.
    ''' </summary>
    <Required, StringLength(10)>
    Public Property Libelle As String

    Public Overridable Property Utilisateur As ICollection(Of Utilisateur) = New HashSet(Of Utilisateur)
End Class


<Table("SourceMenace")>
Public Class SourceMenace

    Public Property Id As Long
    <StringLength(75)>
    <Display(Name:="Nom de la donnée :")>
    <Required>
    Public Property Libelle As String
    ''' <summary>
    ''' MVC views read these attributes to label and render the form fields.
    ''' </summary>
    <DataType(DataType.MultilineText)>
    <Display(Name:="Description (optionnel) :")>
    Public Property Tooltip As String

    Public Overridable Property AccesIllegitime As ICollection(Of AccesIllegitime) = New HashSet(Of AccesIllegitime)
    Public Overridable Property DisparitionDonnee As ICollection(Of DisparitionDonnee) = New HashSet(Of DisparitionDonnee)
    Public Overridable Property ModificationNonDesiree As ICollection(Of ModificationNonDesiree) = New HashSet(Of ModificationNonDesiree)
End Class
