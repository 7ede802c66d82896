' Entity for the Incident table that records one incident with its title, its entry, discovery and
' occurrence dates, and its description. It also records whether and when the affected people and
' the data protection authority were notified. It links to a cause, a place, an optional PDF file
' and a set of TypeIncident_Incident rows. The Display attributes supply the French form labels,
' and Column(TypeName:="date") keeps only the day in the database.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Web

<Table("Incident")>
Public Class Incident
    Public Sub New()
        Me.TypeIncident_Incident = New HashSet(Of TypeIncident_Incident)()
    End Sub
    Public Property Id As Long
    <Display(Name:="Intitulé")>
    <StringLength(250)>
    <Required>
    Public Property Nom As String
    ''' <summary>
    ''' Unlike DateIncident, these two dates are not nullable, so an Incident built without setting
    ''' them holds Date.MinValue.
    ''' </summary>
    <Display(Name:="Date de création")>
    <Column(TypeName:="date")>
    Public Property DateCreation() As Date  ' La date de saisie de l'incident. 
    <Display(Name:="Date du constat de l'incident")>
    <Column(TypeName:="date")>
    Public Property DateConstat() As Date  ' La date à laquelle le "CIL" prend connaissance de l'incident. 
    <Display(Name:="Date de l'incident")>
    <Column(TypeName:="date")>
    Public Property DateIncident() As Nullable(Of Date)
    ' Description de l'incident.  
    <DataType(DataType.MultilineText)>
    Public Property Description As String  ' La description de l'incident.  
    ''' <summary>
    ''' Each notification flag has its own nullable date, and nothing in this class requires that
    ''' date when the flag is True or clears it when the flag is False.
    ''' </summary>
    <Display(Name:="La/les personne(s) concernée(s) a/ont-elle(s) été notifiée(s) ?")>
    Public Property IsInfoPersConcerne As Boolean  ' Boolean : La/les personne(s) concernée(s) a/ont-elle(s) été notifiée(s) ?  
    <Display(Name:="Date de la notification")>
    <Column(TypeName:="date")>
    Public Property DateInfoPersConcerne As Nullable(Of Date)
    <Display(Name:="Explication")>
    <DataType(DataType.MultilineText)>
    Public Property TxtInfoPersConcerne As String
    <Display(Name:="L'autorité de protection des données a-t-elle été notifiée ?")>
    Public Property IsInfoAutorite As Boolean
    <Display(Name:="Date de la notification")>
    <Column(TypeName:="date")>
    Public Property DateInfoAutorite As Nullable(Of Date)
    ''' <summary>
    ''' This is nullable, so an incident may have no attached file, while the place and cause ids
    ''' are plain Long and hold 0 when unset.
    ''' </summary>
    <Display(Name:="Fichier PDF")>
    Public Property IdFichierIncident As Nullable(Of Long)
    <Display(Name:="Commentaire DPO")>
    <DataType(DataType.MultilineText)>
    Public Property CommentaireDPO As String
    <Display(Name:="Lieu de l'incident")>
    Public Property IdLieuIncident As Long
    <Display(Name:="Description « lieu de l'accident »")>
    <DataType(DataType.MultilineText)>
    Public Property TxtDescrLieuIncident As String
    <Display(Name:="Cause de l'incident")>
    Public Property IdCauseIncident As Long
    Public Property IdAgent As Long
    Public Property IdService As Long

    Public Overridable Property CauseIncident As CauseIncident
    Public Overridable Property FichierIncident As FichierIncident
    Public Overridable Property TypeIncident_Incident As ICollection(Of TypeIncident_Incident)
    Public Overridable Property LieuIncident As LieuIncident

End Class
