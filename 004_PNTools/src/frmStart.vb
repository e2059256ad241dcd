' Start-up form that carries out the work described by the request file. On load it builds the
' shared cEinst, which parses the request. For the "Test" group or debug mode it only shows two
' buttons for manual FTP trials. Otherwise it starts a one-second timer that shows the elapsed
' time and hands FileArgs to Cmd00_Start.Start on a BackgroundWorker. The application exits when
' that work finishes. The Start dispatcher and its Start0x handlers map group and action to
' command classes, read parameters from fixed FileArgs positions and write each pnToolsResult.
Imports System.Diagnostics

Public Class frmStart

    ''' <summary>
    ''' Declared without As, so the field is Object and its Start and Elapsed calls are bound at run
    ''' time; it measures time from form load for the timer display.
    ''' </summary>
    Dim mStopwatch = New Stopwatch()


    Private Sub frmStart_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try

            ' Mess- Stoppuhr
            mStopwatch.start()

            ' Einstellungen ermitteln
            cEinst = New Einst()

            ' In these modes no background work is started, so RunWorkerCompleted never runs and
            ' the form stays open.
            If (cEinst.sGruppe = "Test") Or cEinst.DebugModus Then
                btnTest1.Visible = True
                btnTest2.Visible = True
            Else
                ' Timer
                ' Dim ist erforderlich um einer evtl. InvokeRequiredException aus dem
                ' aus dem aufgerufenen Forms zu verhindern. Der Form kann encdlich laden.
                Timer1.Interval = 1000
                Timer1.Start()

                ' Inhaltlicher Code für den aufgef. Form
                BackgroundWorker1.RunWorkerAsync()

            End If

        Catch ex As Exception
            msgError(ex)
        End Try

    End Sub
    Private Function Start() As Boolean
        Dim RetVal As Boolean = False
        Try

            ' A group not listed here falls through and nothing runs; the handlers' results are
            ' not passed back.
            Select Case cEinst.sGruppe
                Case "SEPA" : Call Start01_SEPA()
                Case "RTF" : Call Start02_RTF()
                Case "UploadWCF" : Call Start03_UploadWCF()
                Case "SendMail" : Call Start04_SendMail()
                Case "FTP" : Call Start05_FTP()
            End Select


        Catch ex As Exception
            msgError(ex)
        End Try
        Return RetVal
    End Function

    Private Function Start01_SEPA() As Boolean
        Dim ret As Boolean = False

        Try
            Dim cCmd As New Cmd01_SEPA()
            Dim r As pnToolsResult

            Select Case cEinst.sAction
                Case "SEPA_GetIBAN"
                    msgInfo("IBAN ermitteln ...")
                    ' SEPA parameters start at index 5, and index 7 is converted with c_int.
                    r = cCmd.SEPA_GetIBAN(cEinst.FileArgs(5), cEinst.FileArgs(6), c_int(cEinst.FileArgs(7)))
                    r.write()

                Case "SEPA_Ausgeben"
                    ' Loads hw2000.ini and the DB handles before the output, since only this
                    ' action needs them; its result is not checked.
                    cEinst.Read_Weitere()

                    r = cCmd.SEPA_Ausgeben(c_int(cEinst.FileArgs(5)), c_lng(cEinst.FileArgs(6)), cEinst.FileArgs(7), cEinst.FileArgs(8), cEinst.FileArgs(9))
                    r.write()

                Case "SEPA_GetBankBic"
                    r = cCmd.SEPA_GetBankBic(cEinst.FileArgs(5))
                    r.write()

            End Select

        Catch ex As Exception
            msgError(ex)
        End Try

        Return ret
    End Function
    Private Function Start02_RTF() As Boolean
        Dim ret As Boolean = False

        Try
            Dim cCmd As New Cmd02_RTF()

            Select Case cEinst.sAction
                Case "RTF_2PlainText"
                    ' The command returns success as a Boolean and keeps the detailed result in
                    ' Res, so Res is read only after the call.
                    ret = cCmd.RTF_2PlainText(cEinst.FileArgs(4), cEinst.FileArgs(5))
                    Dim r As pnToolsResult = cCmd.Res
                    r.write()

                Case "RTF_2AccHTMLPlainText"
                    ret = cCmd.RTF_2AccHtmlPlainText(cEinst.FileArgs(4), cEinst.FileArgs(5))
                    Dim r As pnToolsResult = cCmd.Res
                    r.write()

            End Select

        Catch ex As Exception
            msgError(ex)
        End Try

        Return ret
    End Function
    Private Function Start03_UploadWCF() As Boolean
        Dim ret As Boolean = False

        Try

            Select Case cEinst.sAction
                Case "UploadWCF"
                    ' The constructor takes all five fields, and res is read right after it, so
                    ' the outcome must be ready once construction returns.
                    Dim cCmd As New Cmd03_UploadWCF(cEinst.FileArgs(4), cEinst.FileArgs(5), cEinst.FileArgs(6), cEinst.FileArgs(7), cEinst.FileArgs(8))
                    Dim r As pnToolsResult = cCmd.res
                    r.write()

            End Select

        Catch ex As Exception
            msgError(ex)
        End Try

        Return ret
    End Function
    Private Function Start04_SendMail() As Boolean
        Dim ret As Boolean = False

        Try

            Select Case cEinst.sAction
                Case "SendMail_Exchange365"

                Case "SendMail_SMTP"
                    ' Takes twelve fields, indexes 4 to 15.
                    Dim r As pnToolsResult = Cmd04_SendMail.SendMail_SMTP(cEinst.FileArgs(4), cEinst.FileArgs(5), cEinst.FileArgs(6), cEinst.FileArgs(7), cEinst.FileArgs(8), cEinst.FileArgs(9), cEinst.FileArgs(10), cEinst.FileArgs(11), cEinst.FileArgs(12), cEinst.FileArgs(13), cEinst.FileArgs(14), cEinst.FileArgs(15))
                    r.write()

            End Select

        Catch ex As Exception
            msgError(ex)
        End Try

        Return ret
    End Function
    Private Function Start05_FTP() As Boolean
        Dim ret As Boolean = False

        Try
            Dim cCmd As New Cmd05_FTP()
            Dim r As pnToolsResult

            ' In every case, a request with too few fields throws on the index, so msgError
            ' reports it and no result is written for that action.
            Select Case cEinst.sAction
                Case "FTP_Dir"
                    msgInfo("FTP Verzeichnis lesen ...")
                    r = cCmd.FTP_Dir(cEinst.FileArgs(4), cEinst.FileArgs(5), cEinst.FileArgs(6), cEinst.FileArgs(7), cEinst.FileArgs(8))
                    r.write()

                Case "FTP_Download"
                    msgInfo("FTP Datei herunterladen ...")
                    ' CBool accepts "True" or "False" or a number, where nonzero is True; any
                    ' other text throws, is reported by msgError, and no result is written.
                    r = cCmd.FTP_Download(cEinst.FileArgs(4), cEinst.FileArgs(5), cEinst.FileArgs(6), cEinst.FileArgs(7), cEinst.FileArgs(8), cEinst.FileArgs(9), CBool(cEinst.FileArgs(10)))
                    r.write()

                Case "FTP_Download_ByFilter"
                    msgInfo("FTP Datei herunterladen ...")
                    r = cCmd.FTP_Download_ByFilter(cEinst.FileArgs(4), cEinst.FileArgs(5), cEinst.FileArgs(6), cEinst.FileArgs(7), cEinst.FileArgs(8), cEinst.FileArgs(9), CBool(cEinst.FileArgs(10)))
                    r.write()

                Case "FTP_Upload"
                    msgInfo("FTP Datei hochladen ...")
                    r = cCmd.FTP_Upload(cEinst.FileArgs(4), cEinst.FileArgs(5), cEinst.FileArgs(6), cEinst.FileArgs(7), cEinst.FileArgs(8), cEinst.FileArgs(9))
                    r.write()

                Case "FTP_Delete"
                    msgInfo("FTP Datei löschen ...")
                    r = cCmd.FTP_Delete(cEinst.FileArgs(4), cEinst.FileArgs(5), cEinst.FileArgs(6), cEinst.FileArgs(7), cEinst.FileArgs(8))
                    r.write()

            End Select


        Catch ex As Exception
            msgError(ex)
        End Try

        Return ret
    End Function


    Private Sub btnTest1_Click(sender As Object, e As EventArgs) Handles btnTest1.Click
        Try
            ' Test
            Dim Server1 As String = "ftp://sftp.portal.b4value.net"
            Dim User1 As String = "testuser1"
            Dim Kennwort1 As String = "<PASSWORD>"
            Dim Folder1 As String = "/OUT/"


            Dim cCmd = New Cmd05_FTP()
            Dim r As pnToolsResult
            r = cCmd.FTP_Dir(Server1, User1, Kennwort1, Folder1, "*.*")

            ' Shows the three result fields par0 to par2 in the form's Msg label instead of
            ' writing them out.
            Msg.Text = r.par0 & ", " & r.par1 & ", " & r.par2


        Catch ex As Exception
            Msg.Text = ex.ToString
        End Try
    End Sub

    Private Sub btnTest2_Click(sender As Object, e As EventArgs) Handles btnTest2.Click
        Try

            Dim cCmd = New Cmd05_FTP()
            Dim r As pnToolsResult

            ' Trial deletion of one fixed file; the result is shown line by line in Msg.
            r = cCmd.FTP_Delete("ftp://ftp.gutonlineplus.de",   'Server1: String,
                              "testuser2",         'User1: String, 
                              "<PASSWORD>",        'Kennwort1: String, 
                              "/Download/",        'Folder1: String, 
                              "A0200717.001")     'FileName: String)

            Msg.Text = r.par0 & vbCrLf & r.par1 & vbCrLf & r.par2

        Catch ex As Exception
            Msg.Text = ex.ToString
        End Try

    End Sub

    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try
            ' Runs on the worker thread, and the whole request is passed on, including the four
            ' leading fields.
            Call Cmd00_Start.Start(cEinst.FileArgs)

        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub

    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        Try
            ' Exiting here ends the program once the work is done, whatever its outcome, because
            ' errors are already caught in DoWork.
            If cEinst.sGruppe = "Test" Then
                ' alles auf UI drin
            Else
                Application.Exit()
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try

            ' The whole elapsed seconds, so after 75 s the display shows 75.
            Dim ts As TimeSpan = mStopwatch.Elapsed
            ' The text is ProBar1_Text, then a blank line, then the seconds.
            Msg.Text = ProBar1_Text & vbCrLf & vbCrLf & Int(ts.TotalSeconds) & " sek."

        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub
End Class
