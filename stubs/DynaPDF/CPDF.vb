' Stand-in for DynaPDF's .NET binding (class CPDF and the types TConformanceType, TImportFlags,
' TImportFlags2, TPwdType, TErrorProc, TPDFFileSpec of namespace DynaPDF), which was compiled into
' the program. Only what Cmd10_PDF calls; reading and writing PDFs and their embedded files is handed
' on to PDFsharp 6.2.4. Errors are answered by return values (negative / False).
Imports System.IO
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace DynaPDF
    ''' <summary>PDF/A level asked of CConvToPDFA.ConvertFile (the stand-in converts to none).</summary>
    Public Enum TConformanceType
        ctPDFA_3b
    End Enum

    <Flags> Public Enum TImportFlags
        ifImportAll = 1
        ifImportAsPage = 2
    End Enum

    <Flags> Public Enum TImportFlags2
        if2UseProxy = 1
    End Enum

    Public Enum TPwdType
        ptOpen = 0
    End Enum

    Public Delegate Function TErrorProc(Data As IntPtr, ErrCode As Integer, ErrMessage As IntPtr, ErrType As Integer) As Integer

    ''' <summary>One embedded file: its name, description and content.</summary>
    Public Class TPDFFileSpec
        Public FileName As String = ""
        Public Desc As String = ""
        Public Buffer As Byte()
    End Class

    ''' <summary>
    ''' A new document (CreateNewPDF) with its embedded files, filled from an import file
    ''' (OpenImportFile, ImportPDFFile) and by AttachFile/AttachFileEx; CloseFile writes it.
    ''' </summary>
    Public Class CPDF
        Private doc As PdfDocument
        Private sOutFile As String
        Private docImport As PdfDocument
        Friend Files As New List(Of TPDFFileSpec)

        Public Function SetOnErrorProc(proc As TErrorProc) As Integer
            Return 0
        End Function

        Public Function CreateNewPDF(OutPDF As String) As Boolean
            doc = New PdfDocument()
            sOutFile = OutPDF
            Files.Clear()
            Return True
        End Function

        ' Importing always takes the pages and the embedded files; the flags change nothing here.
        Public Function SetImportFlags(Flags As TImportFlags) As Integer
            Return 0
        End Function

        Public Function SetImportFlags2(Flags As TImportFlags2) As Integer
            Return 0
        End Function

        ''' <summary>0 when the file was opened, -1 when it is missing or no PDF.</summary>
        Public Function OpenImportFile(FileName As String, PwdType As TPwdType, Pwd As String) As Integer
            Try
                docImport = PdfReader.Open(FileName, c_str(Pwd), PdfDocumentOpenMode.Import)
                Return 0
            Catch
                docImport = Nothing
                Return -1
            End Try
        End Function

        ''' <summary>Appends the import file's pages (from page DestPage on) and takes its embedded files; the count of pages imported, -1 without an import file.</summary>
        Public Function ImportPDFFile(DestPage As Integer, ScaleX As Double, ScaleY As Double) As Integer
            If docImport Is Nothing Then Return -1
            For i As Integer = 0 To docImport.PageCount - 1
                doc.InsertPage(Math.Min(DestPage - 1 + i, doc.PageCount), docImport.Pages(i))
            Next
            Files.AddRange(ReadFiles(docImport))
            Return docImport.PageCount
        End Function

        Public Function GetEmbeddedFileCount() As Integer
            Return Files.Count
        End Function

        Public Function GetEmbeddedFile(Handle As Integer, FileSpec As TPDFFileSpec, Decompress As Boolean) As Boolean
            If Handle < 0 OrElse Handle >= Files.Count Then Return False
            FileSpec.FileName = Files(Handle).FileName
            FileSpec.Desc = Files(Handle).Desc
            FileSpec.Buffer = Files(Handle).Buffer
            Return True
        End Function

        ''' <summary>Writes the new document to the file named in CreateNewPDF (if any and it has pages) and closes it.</summary>
        Public Function CloseFile() As Boolean
            CloseFile = False
            Try
                If Len(sOutFile) > 0 AndAlso doc.PageCount > 0 Then
                    Save(doc, Files, sOutFile)
                    CloseFile = True
                End If
            Catch
            End Try
            doc = Nothing
            docImport = Nothing
            Files.Clear()
        End Function

        ''' <summary>Attaches the file under its file name.</summary>
        Public Function AttachFile(FilePath As String, Description As String, Compress As Boolean) As Integer
            Files.Add(New TPDFFileSpec With {.FileName = Path.GetFileName(Replace(FilePath, "\", "/")), .Desc = Description, .Buffer = File.ReadAllBytes(FilePath)})
            Return Files.Count - 1
        End Function

        ''' <summary>Attaches the bytes under the name given.</summary>
        Public Function AttachFileEx(Buffer As Byte(), FileName As String, Description As String, Compress As Boolean) As Integer
            Files.Add(New TPDFFileSpec With {.FileName = FileName, .Desc = Description, .Buffer = Buffer})
            Return Files.Count - 1
        End Function

        ''' <summary>Adds the files to the document's EmbeddedFiles (with /Desc) and saves it.</summary>
        Friend Shared Sub Save(d As PdfDocument, lFiles As List(Of TPDFFileSpec), sFile As String)
            For Each f In lFiles
                d.AddEmbeddedFile(f.FileName, New MemoryStream(f.Buffer))
                If Len(f.Desc) > 0 Then Specs(d).Last(Function(kv) kv.Key = f.FileName).Value.Elements("/Desc") = New PdfString(f.Desc, PdfStringEncoding.Unicode)
            Next
            d.Save(sFile)
        End Sub

        Private Shared Function ReadFiles(d As PdfDocument) As List(Of TPDFFileSpec)
            Dim l As New List(Of TPDFFileSpec)
            For Each kv In Specs(d)
                Dim ef = kv.Value.Elements.GetDictionary("/EF")
                Dim stm = If(ef Is Nothing, Nothing, If(ef.Elements.GetDictionary("/UF"), ef.Elements.GetDictionary("/F")))
                If stm Is Nothing OrElse stm.Stream Is Nothing Then Continue For
                Dim sName = kv.Value.Elements.GetString("/UF")
                If sName = "" Then sName = kv.Value.Elements.GetString("/F")
                l.Add(New TPDFFileSpec With {.FileName = sName, .Desc = kv.Value.Elements.GetString("/Desc"), .Buffer = stm.Stream.UnfilteredValue})
            Next
            Return l
        End Function

        ''' <summary>The entries (name, file specification) of the EmbeddedFiles name tree.</summary>
        Private Shared Function Specs(d As PdfDocument) As List(Of KeyValuePair(Of String, PdfDictionary))
            Dim l As New List(Of KeyValuePair(Of String, PdfDictionary))
            Dim names = d.Internals.Catalog.Elements.GetDictionary("/Names")
            If names IsNot Nothing Then AddNodes(names.Elements.GetDictionary("/EmbeddedFiles"), l)
            Return l
        End Function

        Private Shared Sub AddNodes(node As PdfDictionary, l As List(Of KeyValuePair(Of String, PdfDictionary)))
            If node Is Nothing Then Exit Sub
            Dim arr = node.Elements.GetArray("/Names")
            If arr IsNot Nothing Then
                For i As Integer = 0 To arr.Elements.Count - 2 Step 2
                    Dim spec = arr.Elements.GetDictionary(i + 1)
                    If spec IsNot Nothing Then l.Add(New KeyValuePair(Of String, PdfDictionary)(arr.Elements.GetString(i), spec))
                Next
            End If
            Dim kids = node.Elements.GetArray("/Kids")
            If kids IsNot Nothing Then
                For i As Integer = 0 To kids.Elements.Count - 1
                    AddNodes(kids.Elements.GetDictionary(i), l)
                Next
            End If
        End Sub
    End Class
End Namespace
