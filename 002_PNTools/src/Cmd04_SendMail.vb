' Sends a plain-text mail through SmtpClient from string operands. The password goes through
' str_Entschluesseln with KriptKey, the port and SSL flag are converted, and the recipient, CC and
' attachment lists are split on ";". On success par0 is "OK" and par1 holds the send time. Any
' exception gives "Error" with its message and is logged by WriteErrorLog.
Imports System.Net.Mail

Public Class Cmd04_SendMail
    Const KriptKey As String = "<KRIPT_KEY>"
    Sub New()
        Try

        Catch ex As Exception
            WriteErrorLog(ex)
        End Try
    End Sub
    Public Shared Function SendMail_SMTP(sHost As String, sAccount As String, sPWD As String, sPort As String, isSSL As String, sFromMailAdr As String, sFromDisplay As String _
                                , sTo As String, sCC As String, sSubject As String, sBody As String, sAttachments As String) As pnToolsResult
        Dim res As New pnToolsResult
        Try
            msgInfo("Sende Mail per SMTP ...")
            sPWD = str_Entschluesseln(sPWD, KriptKey)
            Dim smtp As New Net.Mail.SmtpClient
            smtp.UseDefaultCredentials = False
            smtp.Credentials = New Net.NetworkCredential(sAccount, sPWD) 'Anmeldeinformationen aktualisieren
            ' CInt raises on a non-numeric port, which ends in the Error result before anything is
            ' sent.
            smtp.Port = CInt(sPort)
            smtp.EnableSsl = c_bool(isSSL)
            smtp.Host = sHost

            Dim mm As New Net.Mail.MailMessage
            mm.From = New System.Net.Mail.MailAddress(sFromMailAdr, sFromDisplay)
            ' Each piece is added as is, so an empty piece, such as one from a trailing ";", makes
            ' MailAddressCollection.Add throw.
            Dim sToList() As String = Split(sTo, ";")
            For Each sTo In sToList
                mm.To.Add(sTo)
            Next
            If c_len(sCC) Then
                Dim sCCList() As String = Split(sCC, ";")
                For Each sCC In sCCList
                    mm.CC.Add(sCC)
                Next
            End If
            mm.IsBodyHtml = False
            mm.Subject = sSubject
            mm.Body = sBody

            If c_len(sAttachments) Then
                Dim sAttList() As String = Split(sAttachments, ";")
                For Each sAtt In sAttList
                    Dim attachment As Attachment
                    ' The Attachment constructor opens the named file, so a missing path fails
                    ' here, before anything is sent.
                    attachment = New Attachment(sAtt)
                    mm.Attachments.Add(attachment)
                Next
            End If

            smtp.Send(mm)
            ' Releases the attachment files and the SMTP connection.
            mm.Attachments.Dispose()
            smtp.Dispose()

            res.par0 = "OK"
            res.par1 = Now.ToString
        Catch ex As Exception
            res.par0 = "Error"
            res.par1 = ex.Message
            WriteErrorLog(ex)
        End Try
        Return res
    End Function
End Class
