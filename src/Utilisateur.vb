' Entity for the Utilisateur table that holds a user's required display name (50 characters at
' most) and logon name (25 at most), an optional LocalPwd, and the ids of a service and a role
' beside matching Role and Service references.
Imports System
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
<Table("Utilisateur")>
Public Class Utilisateur
    Public Property Id As Long

    <StringLength(50)>
    <[Required]()>
    Public Property DisplayName As String

    <StringLength(25)>
    <[Required]()>
    Public Property LogonName As String

    <StringLength(250)>
    Public Property LocalPwd As String

    Public Property IdService As Long
    Public Property IdRole As Long

    Public Overridable Property Role As Role
    Public Overridable Property Service As Service

End Class
