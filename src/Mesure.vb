' Maps the Mesure table: a required title of at most 75 characters, an optional type of at most
' 40, and description and tooltip text of any length.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("Mesure")>
Partial Public Class Mesure
    Public Property Id As Int64

    ''' <summary>
    ''' With no Required, Type may be null; only its length is checked.
    ''' </summary>
    <StringLength(40)>
    Public Property Type As String

    <StringLength(75)>
    <Required>
    Public Property Titre As String

    Public Property Description As String

    Public Property Tooltip As String

End Class
