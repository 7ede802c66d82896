' Lookup table of incident places; Libelle is required and limited to 150 characters.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("LieuIncident")>
Public Class LieuIncident

    Public Sub New()

        ' Starting with an empty set keeps Incident non-null for new places.
        Me.Incident = New HashSet(Of Incident)

    End Sub

    Public Property Id As Long


    <StringLength(150), Required, Display(Name:="Lieu de l'incident :")>
    Public Property Libelle As String

    Public Overridable Property Incident As ICollection(Of Incident)

End Class
