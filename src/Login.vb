' Carries the user name and password typed into a sign-in form; NotMapped keeps it out of the
' database model.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
<NotMapped()>
Public Class Login
    <Required()>
    <Display(Name:="Nom d'utilisateur")>
    Property UserName As String
    ''' <summary>
    ''' DataType.Password makes views render this field as a masked input.
    ''' </summary>
    <Required()>
    <Display(Name:="Mot de passe")>
    <DataType(DataType.Password)>
    Property Password As String

End Class
