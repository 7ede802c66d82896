' Entity for the FichierIncident table that stores a file's required path and name, with the
' incidents linked to it in a collection the constructor creates empty.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Web

<Table("FichierIncident")>
Public Class FichierIncident
    Public Sub New()
        Me.Incident = New HashSet(Of Incident)()
    End Sub

    Public Property Id As Long
    <Required>
    Public Property Path As String
    <Required>
    Public Property Nom As String

    Public Overridable Property Incident As ICollection(Of Incident)

End Class
