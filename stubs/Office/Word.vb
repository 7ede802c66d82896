' Stand-in for Microsoft Word's automation interface (Microsoft.Office.Interop.Word), which is not
' served here and needs Word itself. It holds only the members ExportPDFController calls. There is no
' Word on this machine: opening works, but converting a document to PDF throws NotSupportedException,
' which the export catches, so the document is left out of the PDF.
Namespace Global.Microsoft.Office.Interop.Word

    Public Enum WdSaveFormat
        wdFormatPDF = 17
    End Enum

    Public Enum WdSaveOptions
        wdDoNotSaveChanges = 0
    End Enum

    Public Class Application
        Public Property Visible As Boolean
        Public Property ScreenUpdating As Boolean
        Public ReadOnly Property Documents As New Documents()

        ' No process stands behind this stand-in: there is nothing to end.
        Public Sub Quit()
        End Sub
    End Class

    Public Class Documents
        Public Function Open(FileName As Object, ParamArray options As Object()) As Document
            Return New Document With {.FullName = FileName.ToString()}
        End Function
    End Class

    Public Class Document
        Public Property FullName As String

        Public Sub Activate()
        End Sub

        Public Sub SaveAs(FileName As Object, FileFormat As Object, ParamArray options As Object())
            Throw New NotSupportedException("Word n'est pas disponible : " & FullName & " ne peut être converti en PDF.")
        End Sub

        Public Sub Close(SaveChanges As Object, ParamArray options As Object())
        End Sub
    End Class

End Namespace
