' Flat incident summary with every field as a string, marked NotMapped so Entity Framework leaves
' it out of the database model.
Imports System.ComponentModel.DataAnnotations.Schema

<NotMapped()>
Public Class JsonIncident

    Public Property Id As String

    Public Property DateCrea As String

    Public Property NomIncident As String

    Public Property AgentEncodeur As String

    Public Property Service As String

End Class
