Imports System.Data.Common
Imports System.Data.Entity.Infrastructure.Interception
Imports System.Text.RegularExpressions

''' <summary>
''' Mends two faults of Connector/NET 6.9.5 (MySql.Data.Entity, the only EF6 provider served here)
''' against MariaDB, registered in the entityFramework section of Web.config:
''' 1. MariaDB names EF's text columns' charset "utf8mb3", which 6.9.5 does not know ("Character set
'''    'utf8mb3' is not supported"): it is added as an alias of "utf8" before the first connection.
''' 2. String.Contains/StartsWith/EndsWith on a variable is translated as LIKE '%p__linq__0%', the
'''    parameter's name as text, which finds nothing: it is rewritten to LIKE CONCAT('%', @p, '%'),
'''    with % _ \ escaped in the parameter's value.
''' </summary>
Public Class MariaDbInterceptor
    Implements IDbCommandInterceptor

    Private Shared ReadOnly LikeParam As New Regex("LIKE '(%?)(p__linq__\d+)(%?)'")

    Shared Sub New()
        Dim charSetMap = GetType(MySql.Data.MySqlClient.MySqlConnection).Assembly.GetType("MySql.Data.MySqlClient.CharSetMap")
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(charSetMap.TypeHandle)
        Dim mapping = CType(charSetMap.GetField("mapping", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), IDictionary)
        mapping("utf8mb3") = mapping("utf8")
    End Sub

    Private Shared Sub Rewrite(command As DbCommand)
        For Each m As Match In LikeParam.Matches(command.CommandText)
            Dim param = command.Parameters(m.Groups(2).Value)
            If TypeOf param.Value Is String Then
                param.Value = CStr(param.Value).Replace("\", "\\").Replace("%", "\%").Replace("_", "\_")
            End If
        Next
        command.CommandText = LikeParam.Replace(command.CommandText, "LIKE CONCAT('$1', @$2, '$3')")
    End Sub

    Public Sub ReaderExecuting(command As DbCommand, interceptionContext As DbCommandInterceptionContext(Of DbDataReader)) Implements IDbCommandInterceptor.ReaderExecuting
        Rewrite(command)
    End Sub

    Public Sub ScalarExecuting(command As DbCommand, interceptionContext As DbCommandInterceptionContext(Of Object)) Implements IDbCommandInterceptor.ScalarExecuting
        Rewrite(command)
    End Sub

    Public Sub NonQueryExecuting(command As DbCommand, interceptionContext As DbCommandInterceptionContext(Of Integer)) Implements IDbCommandInterceptor.NonQueryExecuting
    End Sub

    Public Sub NonQueryExecuted(command As DbCommand, interceptionContext As DbCommandInterceptionContext(Of Integer)) Implements IDbCommandInterceptor.NonQueryExecuted
    End Sub

    Public Sub ReaderExecuted(command As DbCommand, interceptionContext As DbCommandInterceptionContext(Of DbDataReader)) Implements IDbCommandInterceptor.ReaderExecuted
    End Sub

    Public Sub ScalarExecuted(command As DbCommand, interceptionContext As DbCommandInterceptionContext(Of Object)) Implements IDbCommandInterceptor.ScalarExecuted
    End Sub
End Class
