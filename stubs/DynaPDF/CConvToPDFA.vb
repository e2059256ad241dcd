' Stand-in for CConvToPDFA of DynaPDF's .NET binding (namespace DynaPDF), which was compiled into
' the program. Only what Cmd10_PDF calls: ConvertFile writes the input PDF with the files attached
' on GetPDFInstance to the output, through PDFsharp 6.2.4. It converts to no PDF/A level.
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace DynaPDF
    Public Class CConvToPDFA
        Private ReadOnly pdf As New CPDF()

        Public Function GetPDFInstance() As CPDF
            Return pdf
        End Function

        ''' <summary>False when the input is missing or no PDF, or the output can't be written.</summary>
        Public Function ConvertFile(Conformance As TConformanceType, InFile As String, OutFile As String) As Boolean
            Try
                Dim doc As PdfDocument = PdfReader.Open(InFile, PdfDocumentOpenMode.Modify)
                CPDF.Save(doc, pdf.Files, OutFile)
                Return True
            Catch
                Return False
            End Try
        End Function
    End Class
End Namespace
