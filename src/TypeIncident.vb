Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("TypeIncident")>
Public Class TypeIncident

    ''' <summary>
    ''' Starts empty so incidents can be linked to a new type without a null check.
    ''' </summary>
    Public Sub New()
        Me.TypeIncident_Incident = New HashSet(Of TypeIncident_Incident)
    End Sub

    Public Property Id As Long

    <StringLength(150), Required, Display(Name:="Type d'incident :")>
    Public Property Libelle As String

    Public Overridable Property TypeIncident_Incident As ICollection(Of TypeIncident_Incident)

End Class

''' <summary>
''' Links an incident to one of its types; TxtAutre holds the text of the "autre" type.
''' </summary>
<Table("TypeIncident_Incident")>
Public Class TypeIncident_Incident
    Public Property Id As Long
    Public Property IdIncident As Long
    Public Property IdTypeIncident As Long
    Public Property TxtAutre As String

    Public Overridable Property Incident As Incident
    Public Overridable Property TypeIncident As TypeIncident
End Class
