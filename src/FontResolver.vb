Imports PdfSharp.Fonts

''' <summary>
''' Font resolver for the PDF export (ExportPDFController), set once in Application_Start.
''' Under Mono, PDFsharp's GDI build cannot read font bytes itself (the first New XFont throws
''' EntryPointNotFoundException GetDC), so this hands it the bytes of a TrueType file instead:
''' the face the export asks for, "Verdana" (regular, also drawn underlined), is served by
''' Debian's DejaVu Sans (fonts-dejavu-core), which also has the accented French letters.
''' </summary>
Public Class FontResolver
    Implements IFontResolver

    Private Const FontFile As String = "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"

    Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
        Return New FontResolverInfo("DejaVuSans")
    End Function

    Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
        Return IO.File.ReadAllBytes(FontFile)
    End Function
End Class
