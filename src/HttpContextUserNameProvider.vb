Imports System.Web

Public Class HttpContextUserNameProvider

	''' <summary>
	''' Returns the authenticated user's name for the current request, or an empty string when there
	''' is no request or no signed-in user.
	''' </summary>
	Public Overrides Function ToString() As String
		Dim currentContext = HttpContext.Current

		If currentContext IsNot Nothing AndAlso currentContext.User IsNot Nothing AndAlso currentContext.User.Identity.IsAuthenticated Then
			Return currentContext.User.Identity.Name
		End If

		Return String.Empty
	End Function

End Class
