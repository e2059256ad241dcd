''' <summary>
''' Converts RTF either to plain text or to HTML with one div per line, by loading it into a
''' WinForms RichTextBox and reading its Lines. The file methods read the source, call the matching
''' U method for the string conversion, and write the target. Outcomes go into the shared Res, where
''' par0 is "OK" or "Error" and par1 holds the exception message, so callers read Res after the
''' call.
''' </summary>
Public Class Cmd02_RTF
    Public Property Res As pnToolsResult

    Sub New()
        Res = New pnToolsResult
	End Sub
    Public Function RTF_2PlainText(sFileRtf As String, sFileText As String) As Boolean
        RTF_2PlainText = False
        Try
            msgInfo("RTF_2PlainText ...")
            Dim RtfText As String = File_ReadAllText(sFileRtf)
            Dim PlainText As String = RTF_2PlainTextU(RtfText)
            ' If RTF_2PlainTextU failed, it returned "" and set Res.par0 to "Error". That empty
            ' text is still written and True is returned, so Res is the place to check.
            File_WriteAllText(sFileText, PlainText, True)
            RTF_2PlainText = True
        Catch ex As Exception
            Res.par0 = "Error"
            Res.par1 = ex.Message
        End Try
    End Function
    Public Function RTF_2AccHtmlPlainText(sFileRtf As String, sFileText As String) As Boolean
        RTF_2AccHtmlPlainText = False
        Try
            msgInfo("RTF_2AccHtmlPlainText ...")
            Dim RtfText As String = File_ReadAllText(sFileRtf)
            Dim PlainText As String = RTF_2AccHtmlPlainTextU(RtfText)
            File_WriteAllText(sFileText, PlainText, True)
            RTF_2AccHtmlPlainText = True
        Catch ex As Exception
            Res.par0 = "Error"
            Res.par1 = ex.Message
        End Try
    End Function
    Public Function RTF_2PlainTextU(sRtfText As String) As String
        RTF_2PlainTextU = ""
        Try
            Dim rtb As New RichTextBox
            rtb.Rtf = sRtfText

            Dim rtbLines() As String = rtb.Lines
            ' Lines are joined with vbNewLine and no trailing break: {"A","B"} gives "A" &
            ' vbNewLine & "B", and no lines gives "".
            For i As Integer = 0 To rtbLines.Count - 1
                If i = 0 Then
                    RTF_2PlainTextU = rtbLines(i)
                Else
                    RTF_2PlainTextU &= vbNewLine & rtbLines(i)
                End If
            Next
            rtb.Dispose()
            Res.par0 = "OK"
        Catch ex As Exception
            Res.par0 = "Error"
            Res.par1 = ex.Message
        End Try
    End Function
    Public Function RTF_2AccHtmlPlainTextU(sRtfText As String) As String
        RTF_2AccHtmlPlainTextU = ""
        Try
            Dim sLine As String = ""
            Dim rtb As New RichTextBox
            rtb.Rtf = sRtfText

            Dim rtbLines() As String = rtb.Lines
            For i As Integer = 0 To rtbLines.Count - 1
                ' Example: line "a < b" becomes "<div>a &lt; b</div>". "&", "<" and ">" are written
                ' as entities; all other text is inserted unchanged.
                sLine = "<div>" & Replace(Replace(Replace(rtbLines(i), "&", "&amp;"), "<", "&lt;"), ">", "&gt;") & "</div>"
                RTF_2AccHtmlPlainTextU = str_sNLs(RTF_2AccHtmlPlainTextU, sLine, 0)
            Next
            rtb.Dispose()
            Res.par0 = "OK"
        Catch ex As Exception
            Res.par0 = "Error"
            Res.par1 = ex.Message
        End Try
    End Function
End Class
