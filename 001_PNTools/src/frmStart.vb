''' <summary>
''' Startup form that sends one request from the command line to its handler. On load it builds the
''' shared cEinst, which reads the request file. In debug mode the form stays open with two test
''' buttons. Otherwise it picks Cmd_SEPA or Cmd_RTF by group and action, has the returned
''' pnToolsResult write itself, and then exits the application. The test buttons run a fixed RTF
''' sample through the two string conversions and show the output in Msg.
''' </summary>
Public Class frmStart
    Private Sub frmStart_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Start()

        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub

    Private Function Start() As Boolean
        Dim bReturn As Boolean = False

        Try

            ' This must come first, because every later step reads the group, the action and
            ' FileArgs from cEinst.
            cEinst = New Einst

            If cEinst.DebugModus Then
                btnTest1.Visible = True
                btnTest2.Visible = True
            Else
                ' A group that matches no case skips both handlers and goes straight to
                ' Application.Exit, so no response is written.
                Select Case cEinst.sGruppe
                    Case "SEPA"
                        Start_SEPA()

                    Case "RTF"
                        Start_RTF()

                End Select
                ' The exit runs after the handler returns, even if the handler failed, because the
                ' handlers catch their own errors.
                Application.Exit()
            End If

        Catch ex As Exception
            msgError(ex)
        End Try

        Return bReturn
    End Function

    Private Function Start_SEPA() As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim cCmd_SEPA As New Cmd_SEPA
            Dim cRes As pnToolsResult

            ' SEPA arguments start at FileArgs(5); e.g. SEPA_GetIBAN takes fields 5 and 6 as text
            ' and converts field 7 with c_int.
            Select Case cEinst.sAction

                Case "SEPA_GetIBAN"
                    Msg.Text = "IBAN ermitteln ..."
                    cRes = cCmd_SEPA.SEPA_GetIBAN(cEinst.FileArgs(5), cEinst.FileArgs(6), c_int(cEinst.FileArgs(7)))
                    cRes.write()

                Case "SEPA_Ausgeben"
                    ' args: AutragsNr |
                    '       NchdfggNr |
                    '       PN-Betrag |
                    '       PN-Kennz
                    '       VZWeck()
                    cEinst.Read_Weitere()
                    ' Field 5 goes through c_int, field 6 through c_lng, and fields 7 to 9 are
                    ' passed as text; a missing field throws, the Catch takes it, and no response
                    ' is written.
                    cRes = cCmd_SEPA.SEPA_Ausgeben(c_int(cEinst.FileArgs(5)), c_lng(cEinst.FileArgs(6)), cEinst.FileArgs(7), cEinst.FileArgs(8), cEinst.FileArgs(9))
                    cRes.write()

                Case "SEPA_GetBankBic"
                    ' args: Bankleitzahl |
                    cRes = cCmd_SEPA.SEPA_GetBankBic(cEinst.FileArgs(5))
                    cRes.write()
            End Select

        Catch ex As Exception
            msgError(ex)
        End Try

        Return bReturn
    End Function

    Private Function Start_RTF() As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim cCmd_RTF As New Cmd_RTF
            Dim cRes As pnToolsResult

            Select Case cEinst.sAction

                Case "RTF_2PlainText"
                    ' RTF actions take fields 4 and 5. The Boolean goes to bReturn, and the result
                    ' that gets written is read from cCmd_RTF.Res after the call.
                    bReturn = cCmd_RTF.RTF_2PlainText(cEinst.FileArgs(4), cEinst.FileArgs(5))
                    cRes = cCmd_RTF.Res
                    cRes.write()

                Case "RTF_2AccHTMLPlainText"
                    ' The same field layout as the plain-text action, using the HTML conversion
                    ' instead.
                    bReturn = cCmd_RTF.RTF_2AccHtmlPlainText(cEinst.FileArgs(4), cEinst.FileArgs(5))
                    cRes = cCmd_RTF.Res
                    cRes.write()

            End Select

        Catch ex As Exception
            msgError(ex)
        End Try

        Return bReturn
    End Function

    Private Sub btnTest1_Click(sender As Object, e As EventArgs) Handles btnTest1.Click

        Try
            ' A fixed RTF sample with three list entries and one empty entry, so the conversion
            ' can be checked by eye in Msg.
            Dim sIn As String = "{\rtf1\ansi\ansicpg1252\deff0\deflang2070{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}{\f1\fnil\fcharset0 Tahoma;}{\f2\fnil\fcharset2 Symbol;}}" &
                "\viewkind4\uc1\pard\f0\fs17\par" &
                "\pard{\pntext\f2\'B7\tab}{\*\pn\pnlvlblt\pnf2\pnindent0{\pntxtb\'B7}}\f1 one\par" &
                "{\pntext\f2\'B7\tab}two\par" &
                "{\pntext\f2\'B7\tab}three\par" &
                "{\pntext\f2\'B7\tab}\par" &
                "\pard\fs17\par" &
                "}"
            Dim cCmd_RTF As New Cmd_RTF
            ' If the conversion throws, the empty Catch leaves Msg unchanged.
            Dim sOut As String = cCmd_RTF.RTF_2PlainTextU(sIn)
            Msg.Text = sOut
        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnTest2_Click(sender As Object, e As EventArgs) Handles btnTest2.Click

        Try
            Dim sIn As String = "{\rtf1\ansi\ansicpg1252\deff0\deflang2070{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}{\f1\fnil\fcharset0 Tahoma;}{\f2\fnil\fcharset2 Symbol;}}" &
                "\viewkind4\uc1\pard\f0\fs17\par" &
                "\pard{\pntext\f2\'B7\tab}{\*\pn\pnlvlblt\pnf2\pnindent0{\pntxtb\'B7}}\f1 one\par" &
                "{\pntext\f2\'B7\tab}two\par" &
                "{\pntext\f2\'B7\tab}three\par" &
                "{\pntext\f2\'B7\tab}\par" &
                "\pard\fs17\par" &
                "}"
            Dim cCmd_RTF As New Cmd_RTF
            ' The same sample goes through the HTML conversion, so the outputs of the two buttons
            ' can be compared.
            Dim sOut As String = cCmd_RTF.RTF_2AccHtmlPlainTextU(sIn)
            Msg.Text = sOut
        Catch ex As Exception

        End Try

    End Sub
End Class
