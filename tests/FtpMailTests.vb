Imports System.Text

' Against pyftpdlib (ftpuser/ftppass, root /tmp/pntools/ftp) and aiosmtpd (mailuser/mailpass,
' Maildir /tmp/pntools/mail) on 127.0.0.1, started by test.sh.
Public Class FtpMailTests
    Private Const Srv As String = "ftp://127.0.0.1:2121"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder name and never
    ''' sees another test's files.
    ''' </summary>
    Private ReadOnly sDir As String = "/" & Guid.NewGuid().ToString("N") & "/"
    ''' <summary>
    ''' The same folder as the FTP server stores it on disk, so tests can seed and check files
    ''' without going through FTP.
    ''' </summary>
    Private ReadOnly sRemote As String = "/tmp/pntools/ftp" & sDir
    Private ReadOnly sLocal As String = BaseDir & "ftp" & sDir

    ''' <summary>
    ''' Both folders exist before any job runs, so listing on the server and downloading locally
    ''' always have a target.
    ''' </summary>
    Sub New()
        Directory.CreateDirectory(sRemote)
        Directory.CreateDirectory(sLocal)
    End Sub

    ' par0 and par2 of an FTP job on the test's folder
    Private Function Ftp(sAction As String, ParamArray fields() As String) As String()
        ' Server, user, password and folder come before the action's own fields. Only field 0
        ' (status) and field 2 (result list) are returned.
        Dim r = RunJob("FTP", sAction, {Srv, "ftpuser", "ftppass", sDir}.Concat(fields).ToArray())
        Return {r(0), r(2)}
    End Function

    <Fact>
    Public Sub Ftp_Dir_Download()
        For Each s In {"a.xml", "b.xml", "c.txt"}
            File.WriteAllText(sRemote & s, "Inhalt " & s)
        Next
        ' The *.xml filter must skip c.txt, and the names come back joined by semicolons.
        Assert.Equal({"OK", "a.xml;b.xml"}, Ftp("FTP_Dir", "*.xml"))
        ' The last field True removes the files from the server after download, which is why only
        ' c.txt remains. The filter download below passes False and keeps its remote copy.
        Assert.Equal({"OK", "a.xml;b.xml"}, Ftp("FTP_Download", "a.xml;b.xml", sLocal, "True"))
        Assert.Equal("Inhalt b.xml", File.ReadAllText(sLocal & "b.xml"))
        Assert.Equal({"c.txt"}, Directory.GetFiles(sRemote).Select(Function(f) Path.GetFileName(f)))
        Assert.Equal({"OK", "c.txt"}, Ftp("FTP_Download_ByFilter", "*.txt", sLocal, "False"))
        Assert.Equal("Inhalt c.txt", File.ReadAllText(sLocal & "c.txt"))
        Assert.True(File.Exists(sRemote & "c.txt"))
        ' A wrong password answers Error, with the server's reply text in field 1.
        Dim r = RunJob("FTP", "FTP_Dir", Srv, "ftpuser", "falsch", sDir, "")
        Assert.Equal("Error", r(0))
        Assert.Contains("530 Authentication failed", r(1))
    End Sub

    <Fact>
    Public Sub Ftp_Upload_Delete()
        ' The umlauts and the euro sign must reach the server as UTF-8 bytes. The response starts
        ' with the file name and the server's 226 transfer-complete reply.
        Const sText As String = "Grüße aus Köln: Äpfel, Öfen, Übermaß, 5 €" & vbCrLf
        File.WriteAllText(sLocal & "up.txt", sText)
        Dim r = Ftp("FTP_Upload", "up.txt", sLocal)
        Assert.Equal("OK", r(0))
        Assert.StartsWith("up.txt: 226", r(1))
        Assert.Equal(Encoding.UTF8.GetBytes(sText), File.ReadAllBytes(sRemote & "up.txt"))
        Assert.Equal({"OK", "up.txt"}, Ftp("FTP_Delete", "up.txt"))
        Assert.False(File.Exists(sRemote & "up.txt"))
        ' a binary file goes up byte for byte
        Dim bytes As Byte() = {0, 255, 196, 10, 128, 13}
        File.WriteAllBytes(sLocal & "up.bin", bytes)
        Assert.Equal("OK", Ftp("FTP_Upload", "up.bin", sLocal)(0))
        Assert.Equal(bytes, File.ReadAllBytes(sRemote & "up.bin"))
    End Sub

    <Fact>
    Public Sub SendMail_SMTP()
        Dim sSubject = "PNTools " & Guid.NewGuid().ToString("N")
        File.WriteAllText(BaseDir & "anhang.txt", "Anhang: Größe")
        ' The job takes the password encrypted with str_Verschluesseln, and the loop below shows
        ' that a plain password fails.
        Dim sPwd = modAf.str_Verschluesseln("mailpass", "<KRIPT_KEY>")
        Dim r = RunJob("SendMail", "SendMail_SMTP", "127.0.0.1", "mailuser", sPwd, "2525", "False", "buero@example.org", "Büro",
                       "a@example.org;b@example.org", "c@example.org", sSubject, "Hallo, anbei die Rechnung.", BaseDir & "anhang.txt")
        Assert.Equal("OK", r(0))
        Assert.NotEmpty(r(1))
        ' Single throws unless exactly one delivered mail carries the unique subject.
        Dim sMail = Directory.GetFiles("/tmp/pntools/mail/new").Select(Function(f) File.ReadAllText(f)).Single(Function(m) m.Contains(sSubject))
        ' The To and Cc addresses all reach the envelope, while only the Cc address shows as a
        ' header.
        Assert.Contains("X-RcptTo: a@example.org, b@example.org, c@example.org", sMail)
        Assert.Contains("Cc: c@example.org", sMail)
        Assert.Contains(vbLf & "Hallo, anbei die Rechnung." & vbLf, sMail)
        Assert.Contains("filename=anhang.txt", sMail)
        Assert.Contains(Convert.ToBase64String(Encoding.UTF8.GetBytes("Anhang: Größe")), sMail)
        ' the attachment is released once the mail is sent
        File.Open(BaseDir & "anhang.txt", FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
        ' a To list with an empty entry; the password not encrypted (the server takes only "mailpass")
        For Each a In {({"a@example.org;", sPwd}), ({"a@example.org", "mailpass"})}
            ' Each faulty call must fail before anything is sent.
            r = RunJob("SendMail", "SendMail_SMTP", "127.0.0.1", "mailuser", a(1), "2525", "False", "buero@example.org", "Büro",
                       a(0), "", sSubject & " Fehler", "x", "")
            Assert.Equal("Error", r(0))
        Next
        ' The failed calls used subjects that also contain sSubject, so finding a single match
        ' proves neither of them produced a mail.
        Assert.Single(Directory.GetFiles("/tmp/pntools/mail/new").Where(Function(f) File.ReadAllText(f).Contains(sSubject)))
    End Sub
End Class
