''' <summary>
''' Result of one job. write() puts it as one line into cEinst.FileName_Response, the fields
''' joined with "|": par0|par1|par2|par3|par4|isOK|ErrorMsg.
''' </summary>
Public Class pnToolsResult
    Public par0 As String = ""
    Public par1 As String = ""
    Public par2 As String = ""
    Public par3 As String = ""
    Public par4 As String = ""
    Public isOK As Boolean = False
    Public ErrorMsg As String = ""

    Public Function write() As Boolean
        write = False
        Try
            Dim sLine As String = Join({par0, par1, par2, par3, par4, CStr(isOK), ErrorMsg}, "|")
            write = File_WriteAllText(cEinst.FileName_Response, sLine, False)
        Catch ex As Exception
            WriteErrorLog(ex)
        End Try
    End Function
End Class
