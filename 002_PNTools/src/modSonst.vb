''' <summary>
''' Holds helpers for user messages, error logging and size formatting. msgError shows an exception
''' and passes it to WriteErrorLog. WriteErrorLog appends timestamped entries to Error.txt in the
''' application folder and rotates that file once it exceeds 2 MB. DeleteOldErrorFiles removes log
''' files by their last access time, and FormatBytes turns a byte count into a readable size. Each
''' routine catches its own exceptions, so none of them throws back to the caller.
''' </summary>
Module modSonst

    Public Sub msgInfo(sText As String)
        Try
            ProBar1_Text = sText
        Catch

        End Try
    End Sub
    Public Sub msgError(ex As Exception)
        Try
            MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.OkOnly, "ZENDAVIO Tapi Tool Hinweismeldung")
            WriteErrorLog(ex)
        Catch

        End Try
    End Sub
    Public Sub WriteErrorLog(ex As Exception)
        Try
            ' Builds the log text from the message plus stack trace and delegates to the
            ' two-argument overload.
            WriteErrorLog(ex, ex.Message & vbNewLine & ex.StackTrace)
        Catch

        End Try
    End Sub

    Public Sub WriteErrorLog(ex As Exception, ErrorMessage As String)
        Try
            Dim ErrorFilePath As String = ApplicationPath() & "\Error.txt"
            If Not ErrorFilePath = "" Then
                Dim FI As New System.IO.FileInfo(ErrorFilePath)
                If FI.Exists Then
                    If FI.Length > 2097152 Then 'Dateigröße>2MB? Neue Datei anlegen ...
                        ' 2097152 is 2 x 1024 x 1024, i.e. 2 MB. The full file is renamed with
                        ' the date and time in front of its name, so a second rotation on the same
                        ' day gets a name of its own, and Error.txt starts fresh below.
                        Dim newFileName As String = FI.DirectoryName & "\" & Format(Now, "yyyy-MM-dd_HHmmss") & "_" & FI.Name
                        FI.MoveTo(newFileName)
                    End If
                End If
                ' OpenOrCreate with write access does not truncate, so the seek to the end below
                ' makes every call append; without it new text would overwrite the start of the
                ' file.
                Dim FS As New System.IO.FileStream(ErrorFilePath, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write)
                Dim SW As New System.IO.StreamWriter(FS)
                SW.BaseStream.Seek(0, System.IO.SeekOrigin.End)
                ' Each entry starts on a fresh line with the current date and time, then the
                ' message and a dashed separator line.
                SW.WriteLine()
                SW.Write(Now)
                SW.Write(" " & ErrorMessage & vbNewLine & "---------------------------------------------------------------------------------------------------------------------------------")
                SW.Close()
                FS.Close()
            End If
            Try

            Catch

            End Try
        Catch

        End Try
    End Sub

    Public Sub DeleteOldErrorFiles()
        Try
            For Each strFileName As String In My.Computer.FileSystem.GetFiles(ApplicationPath())
                Dim Fi As New IO.FileInfo(strFileName)
                ' The name match is case-sensitive and the extension must be .txt, so rotated logs
                ' named <timestamp>_Error.txt are removed too.
                If Fi.Name.Contains("Error") Then
                    If Fi.Extension = ".txt" Then
                        ' A file goes when its last access is at or before the cutoff: with
                        ' DaysToDeleteErrorFiles = 30, anything not accessed in the last 30 days
                        ' is deleted.
                        If Not (Fi.LastAccessTime > Now.AddDays(-1 * cEinst.DaysToDeleteErrorFiles)) Then
                            Try
                                Fi.Delete()
                            Catch ex As Exception
                                'Es kann sein, dass das Löschen nicht geht, weil gerade schon jemand in der Datei schreibt.
                                'Dann ist es auch OK, weil später wieder jemand diese Prozedur aufruft
                                msgError(ex)
                            End Try
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub

    Public Sub WriteError(sError As String)

    End Sub
    Public Sub WriteHis(sAction As String)

    End Sub

    ''' <summary>
    ''' Uses binary units with a factor of 1024 per step and two decimals: 1536 gives 1.50 KB and
    ''' 3221225472 gives 3.00 GB, with the current culture's decimal separator.
    ''' </summary>
    Public Function FormatBytes(ByVal BytesCaller As ULong) As String
        Try
            Dim bytes As Double
            Select Case BytesCaller
                Case Is >= 1099511627776
                    bytes = BytesCaller / 1099511627776
                    FormatBytes = FormatNumber(bytes, 2) & " TB"
                Case 1073741824 To 1099511627775
                    bytes = BytesCaller / 1073741824
                    FormatBytes = FormatNumber(bytes, 2) & " GB"
                Case 1048576 To 1073741823
                    bytes = BytesCaller / 1048576
                    FormatBytes = FormatNumber(bytes, 2) & " MB"
                Case 1024 To 1048575
                    bytes = BytesCaller / 1024
                    FormatBytes = FormatNumber(bytes, 2) & " KB"
                Case 0 To 1023
                    bytes = BytesCaller
                    FormatBytes = FormatNumber(bytes, 2) & " Bytes"
                Case Else
                    FormatBytes = ""
            End Select
        Catch
            Return ""
        End Try
    End Function
End Module
