' Embeds a file into a PDF during conversion to a PDF/A conformance level, converts without
' attaching, and extracts embedded files from a PDF into the temp folder. Each public method
' returns a pnToolsResult, which has isOK set on success and ErrorMsg otherwise. CPDF instances
' created here get PDFError as their error procedure, and because it throws, library errors end in
' the method's Catch block.
Imports System.Runtime.InteropServices
Imports PN_Tools.DynaPDF

Public Class Cmd10_PDF
    Public Sub New()
        Try

        Catch
        End Try
    End Sub

    Public Function AddAttach(sFilePDFIn As String, sFileAttach As String, sFilePDFOut As String, ConformanceType As DynaPDF.TConformanceType, sBeschreibung As String) As pnToolsResult
        Dim Res As New pnToolsResult
        Try
            Dim CConv As New CConvToPDFA

            ' A file named factur-x is attached by path; any other file is read into memory and
            ' attached from its bytes under its path as name. Either way the attachment is queued
            ' on the converter's PDF instance before ConvertFile writes sFilePDFOut.
            If File_GetName(sFileAttach) = "factur-x" Then
                'Bei ZUGpferd wird factur-X benötigt, da dieses Modul bei anderen Datein nachfragt.
                CConv.GetPDFInstance.AttachFile(sFileAttach, sBeschreibung, True)
                If CConv.ConvertFile(ConformanceType, sFilePDFIn, sFilePDFOut) Then

                End If
            Else
                Dim bytes As Byte() = File_ReadAllBytes(sFileAttach)
                CConv.GetPDFInstance.AttachFileEx(bytes, sFileAttach, sBeschreibung, True)
                If CConv.ConvertFile(ConformanceType, sFilePDFIn, sFilePDFOut) Then

                End If
            End If
            CConv = Nothing


            ' Success does not come from ConvertFile's return value. The output is reopened with a
            ' fresh instance that has no output path, and only a non-negative OpenImportFile
            ' result sets isOK, so a missing or unreadable output is reported as an error.
            Dim CPDF As New CPDF()
            CPDF.SetOnErrorProc(New DynaPDF.TErrorProc(AddressOf PDFError))
            CPDF.CreateNewPDF(Nothing)
            CPDF.SetImportFlags(DynaPDF.TImportFlags.ifImportAll Or DynaPDF.TImportFlags.ifImportAsPage)
            CPDF.SetImportFlags2(DynaPDF.TImportFlags2.if2UseProxy)
            Dim iRes As Integer = CPDF.OpenImportFile(sFilePDFOut, DynaPDF.TPwdType.ptOpen, Nothing)
            If iRes < 0 Then
                Res.ErrorMsg = "Error PDF_AddAttach()"
            Else
                Res.isOK = True
            End If
            CPDF.CloseFile()
            CPDF = Nothing


        Catch ex As Exception
            Console.Write(ex.Message + vbLf)
            Console.Read()
            Res.ErrorMsg = "Error PDF_AddAttach():" & vbNewLine & ex.Message
        End Try
        Return Res
    End Function
    Public Function Convert2PDFA(sFilePDFIn As String, sFilePDFOut As String, ConformanceType As DynaPDF.TConformanceType) As pnToolsResult
        Dim Res As New pnToolsResult
        Try
            Dim CConv As New CConvToPDFA
            ' Unlike AddAttach, the result comes straight from ConvertFile and the output is not
            ' reopened.
            If CConv.ConvertFile(ConformanceType, sFilePDFIn, sFilePDFOut) Then
                Res.isOK = True
            End If

            CConv = Nothing
        Catch ex As Exception
            Console.Write(ex.Message + vbLf)
            Console.Read()
            Res.ErrorMsg = "Error PDF_AddAttach():" & vbNewLine & ex.Message
        End Try
        Return Res
    End Function
    Public Function getAttach(sFilePDF As String) As pnToolsResult
        getAttach = New pnToolsResult
        Try
            ' The source is imported into a throwaway GUID-named PDF, which the Finally block
            ' removes, so only extracted attachments remain on disk.
            Dim sFileOut = cEinst.PathTemp & GUID_Create() & ".pdf"
            Dim sFileAttach = ""
            Dim sAttachName = ""
            Dim sDesc = ""
            Dim bResult As Boolean = False
            Dim CPDF As New CPDF()
            ' The instance is closed and the temporary PDF deleted also when an error is thrown.
            Try
                CPDF.SetOnErrorProc(New DynaPDF.TErrorProc(AddressOf PDFError))
                CPDF.CreateNewPDF(sFileOut)
                CPDF.SetImportFlags(DynaPDF.TImportFlags.ifImportAll Or DynaPDF.TImportFlags.ifImportAsPage)
                CPDF.SetImportFlags2(DynaPDF.TImportFlags2.if2UseProxy)
                CPDF.OpenImportFile(sFilePDF, DynaPDF.TPwdType.ptOpen, "")
                CPDF.ImportPDFFile(1, 1.0, 1.0)
                ' With zero embedded files the loop does not run and the error message below is
                ' returned.
                Dim AtCount As Integer = CPDF.GetEmbeddedFileCount()
                For i As Integer = 0 To AtCount - 1
                    If i > -1 Then

                        Dim fs = New DynaPDF.TPDFFileSpec
                        ' Each embedded file goes to its own GUID-named temp file that keeps its
                        ' extension, so invoice.xml becomes <guid>.xml. Each file read overwrites
                        ' the path, name and description, so with several attachments the result
                        ' names the last one, and earlier files remain in the temp folder.
                        If CPDF.GetEmbeddedFile(i, fs, True) Then
                            sAttachName = c_str(fs.FileName)
                            Dim sExt = File_GetExt(sAttachName)
                            sFileAttach = cEinst.PathTemp & GUID_Create() & "." & sExt
                            sDesc = fs.Desc
                            File_Write(sFileAttach, fs.Buffer)
                            If File_isExist(sFileAttach) Then
                                bResult = True
                            End If
                        End If
                    End If
                Next
            Finally
                CPDF.CloseFile()
                File_Delete(sFileOut)
            End Try
            CPDF = Nothing
            ' par2 is the temp path of the extracted file, par3 its name inside the PDF and par4
            ' its description; nothing here deletes that temp file.
            If bResult Then
                getAttach.isOK = True
                getAttach.par2 = sFileAttach
                getAttach.par3 = sAttachName
                getAttach.par4 = sDesc
            Else
                getAttach.ErrorMsg = "Error Cmd10_PDF.getAttach(): Es konnte keine Datei aus der PDF-Datei extrahiert werden!"
            End If


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            getAttach.ErrorMsg = "Error Cmd10_PDF.getAttach() " & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Converts the ANSI message pointer to a string, echoes it and throws, so a DynaPDF error
    ''' surfaces as an exception rather than a return code.
    ''' </summary>
    Private Function PDFError(Data As System.IntPtr, ByVal ErrCode As Integer, ErrMessage As System.IntPtr, ByVal ErrType As Integer) As Int32
        Dim errMsg As String = Marshal.PtrToStringAnsi(ErrMessage)
        Console.WriteLine("{0}", errMsg)
        Throw New Exception(errMsg)
    End Function
End Class
