' Entity Framework entity for the CauseIncident table that holds a required label of at most 150
' characters and the incidents citing this cause, kept in a collection the constructor creates
' empty.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Web

<Table("CauseIncident")>
Public Class CauseIncident
    Public Sub New()
        Me.Incident = New HashSet(Of Incident)()
    End Sub

    Public Property Id As Long
    <Required>
    <Display(Name:="Cause de l'incident :")>
    <StringLength(150)>
    Public Property Libelle As String

    Public Overridable Property Incident As ICollection(Of Incident)

End Class
