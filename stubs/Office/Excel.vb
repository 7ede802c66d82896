' Stand-in for Microsoft Excel's automation interface (Microsoft.Office.Interop.Excel), which is not
' served here and needs Excel itself. It holds only the members ExportPDFController calls. There is no
' Excel on this machine: opening works, but converting a workbook to PDF throws NotSupportedException,
' which the export catches, so the workbook is left out of the PDF.
Namespace Global.Microsoft.Office.Interop.Excel

    Public Enum XlSaveAction
        xlDoNotSaveChanges = 2
    End Enum

    Public Class Application
        Public Property Visible As Boolean
        Public Property ScreenUpdating As Boolean
        Public ReadOnly Property Workbooks As New Workbooks()

        ' No process stands behind this stand-in: there is nothing to end.
        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Public Function Open(Filename As String) As Workbook
            Return New Workbook With {.FullName = Filename}
        End Function
    End Class

    Public Class Workbook
        Public Property FullName As String

        Public Sub Activate()
        End Sub

        Public Sub SaveAs(Filename As Object, FileFormat As Object)
            Throw New NotSupportedException("Excel n'est pas disponible : " & FullName & " ne peut être converti en PDF.")
        End Sub

        Public Sub Close(SaveChanges As Object)
        End Sub
    End Class

End Namespace
