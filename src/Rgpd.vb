' Declares Entity Framework entity classes for a register of personal-data processing operations,
' each mapped to a table by its Table attribute. Traitement is the central record: scalar Id
' columns sit beside Overridable navigation properties to single related entities, and collection
' navigations link it to files, measures, data categories and supports. SourceRisque and
' SupportDonnee are small label-and-description entities whose collections point back at the
' entities that use them. The data-annotation attributes drive MVC form labels and validation and
' set string column lengths.
Imports System.Web.Mvc
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.ComponentModel.DataAnnotations
Imports log4net
Imports System.Data.Entity
Imports System.Web

Imports Newtonsoft.Json


<Table("Traitement")>
Public Class Traitement

    ''' <summary>
    ''' Every collection starts as an empty HashSet, so code can Add to or loop over a new
    ''' Traitement without a null check, and adding the same object twice keeps one entry.
    ''' </summary>
    Public Sub New()
        Me.Fichier = New HashSet(Of Fichier)
        Me.MesureTraitement = New HashSet(Of MesureTraitement)
        Me.DonneeCaracterePersonnel = New HashSet(Of DonneeCaracterePersonnel)
        Me.DonneeCaractereSensible = New HashSet(Of DonneeCaractereSensible)
        Me.SupportDonnee = New HashSet(Of SupportDonnee)
    End Sub

    'property
    Public Property Id As Long
    ''' <summary>
    ''' Required rejects Nothing and, by default, an empty string; StringLength(150) rejects a name
    ''' of 151 characters and also sets the column width when Entity Framework builds the schema.
    ''' </summary>
    <Required>
    <Display(Name:="Nom traitement")>
    <StringLength(150)>
    Public Property Nom As String

    <StringLength(50)>
    <Required>
    <Display(Name:="Agent encodeur")>
    Public Property AgentEncodeur As String

    ''' <summary>
    ''' Stored as AgentContact but labelled as the validating agent in forms; limited to 50
    ''' characters like AgentEncodeur.
    ''' </summary>
    <StringLength(50)>
    <Required>
    <Display(Name:="Agent validateur")>
    Public Property AgentContact As String

    ''' <summary>
    ''' MultilineText makes MVC editor templates render a textarea; with no StringLength, these
    ''' free-text fields get no length limit from the annotations.
    ''' </summary>
    <Display(Name:="Expliquez en quoi chaque donnée collectée est nécessaire (principe de proportionnalité)")>
    <DataType(DataType.MultilineText)>
    Public Property PrincipeProportionnalite As String


    <Display(Name:="Si ces données sont sous-traitées (transmises et traitées par des tiers), expliquez comment est gérée la sous-traitance")>
    <DataType(DataType.MultilineText)>
    Public Property GestionSousTraitance As String

    <Display(Name:="Commentaire contact")>
    <DataType(DataType.MultilineText)>
    Public Property RemContact As String

    <Display(Name:="Commentaire DPO")>
    <DataType(DataType.MultilineText)>
    Public Property RemDPD As String

    ''' <summary>
    ''' DateTime is not nullable, so a date never assigned holds DateTime.MinValue rather than
    ''' Nothing.
    ''' </summary>
    <Display(Name:="Date de création")>
    Public Property DateCrea As DateTime

    Public Property DateModif As DateTime
    ''' <summary>
    ''' These workflow flags are all False on a new instance; nothing in this class sets them or
    ''' checks how they combine.
    ''' </summary>
    Public Property DonneeAJour As Boolean
    Public Property ToModify As Boolean
    Public Property ToControlContact As Boolean
    Public Property ToControlDPD As Boolean
    Public Property IsValid As Boolean
    Public Property IsActif As Boolean
    Public Property IsOpen As Boolean

    ''' <summary>
    ''' These non-nullable keys hold 0 until assigned, so each one always has a value even before it
    ''' points at a real row.
    ''' </summary>
    Public Property IdService As Long
    Public Property IdPersonneConcerne As Long
    Public Property IdDureeConservationDonnee As Long
    Public Property IdLegitimationPersonnel As Long
    Public Property IdLegitimationSensible As Long
    Public Property IdFinaliteDonnee As Long
    ''' <summary>
    ''' The three risk keys are Long?, so a Traitement may exist with no unauthorised-access,
    ''' disappearance or unwanted-modification entry.
    ''' </summary>
    Public Property IdAccesIll As Long?
    Public Property IdDispDonnee As Long?
    Public Property IdModNonDesiree As Long?

    'navigation property
    Public Overridable Property AccesIllegitime As AccesIllegitime

    ''' <summary>
    ''' Navigation properties are Overridable so Entity Framework can generate proxy subclasses that
    ''' load related rows lazily when that is enabled.
    ''' </summary>
    Public Overridable Property DisparitionDonnee As DisparitionDonnee

    Public Overridable Property DureeConservationDonnee As DureeConservationDonnee

    Public Overridable Property Fichier As ICollection(Of Fichier)

    Public Overridable Property FinaliteDonnee As FinaliteDonnee

    Public Overridable Property LegitimationCaracterePersonnel As LegitimationCaracterePersonnel

    Public Overridable Property LegitimationCaractereSensible As LegitimationCaractereSensible

    Public Overridable Property MesureTraitement As ICollection(Of MesureTraitement)

    Public Overridable Property ModificationNonDesiree As ModificationNonDesiree

    Public Overridable Property PersonneConcernee As PersonneConcernee

    Public Overridable Property Service As Service

    Public Overridable Property DonneeCaracterePersonnel As ICollection(Of DonneeCaracterePersonnel)

    Public Overridable Property DonneeCaractereSensible As ICollection(Of DonneeCaractereSensible)

    Public Overridable Property SupportDonnee As ICollection(Of SupportDonnee)

End Class

''' <summary>
''' One risk source can be referenced by many access, disappearance and modification entries, hence
''' three collections, each initialised empty below.
''' </summary>
<Table("SourceRisque")>
Public Class SourceRisque

    Public Sub New()
        Me.AccesIllegitime = New HashSet(Of AccesIllegitime)
        Me.DisparitionDonnee = New HashSet(Of DisparitionDonnee)
        Me.ModificationNonDesiree = New HashSet(Of ModificationNonDesiree)
    End Sub

    Public Property Id As Long
    ''' <summary>
    ''' The label is required and capped at 75 characters; Tooltip is optional and unbounded.
    ''' </summary>
    <Required>
    <StringLength(75)>
    <Display(Name:="Nom de la donnée :")>
    Public Property Libelle As String

    <DataType(DataType.MultilineText)>
    <Display(Name:="Description (optionnel) :")>
    Public Property Tooltip As String

    'navigation property
    Public Overridable Property AccesIllegitime As ICollection(Of AccesIllegitime)

    Public Overridable Property DisparitionDonnee As ICollection(Of DisparitionDonnee)


    Public Overridable Property ModificationNonDesiree As ICollection(Of ModificationNonDesiree)

End Class

<Table("SupportDonnee")>
Public Class SupportDonnee

    Public Sub New()
        ' SupportDonnee and Traitement each hold a collection of the other, so both sides start
        ' empty here as in Traitement's constructor.
        Me.Traitement = New HashSet(Of Traitement)
    End Sub

    Public Property Id As Long
    <Required>
    <StringLength(75)>
    <Display(Name:="Nom de la donnée :")>
    Public Property Libelle As String

    <Display(Name:="Description (optionnel) :")>
    <DataType(DataType.MultilineText)>
    Public Property Tooltip As String

    'navigation property
    Public Overridable Property Traitement As ICollection(Of Traitement)

End Class
