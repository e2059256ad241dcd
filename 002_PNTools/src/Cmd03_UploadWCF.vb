' Uploads one file to a WCF transfer service and shows progress while the file streams. The
' constructor stores the connection data and runs the upload at once, so res already holds the
' outcome when New returns. UploadToWCF wraps the file in a StreamWithProgress, whose
' ProgressChanged events update the shared progress bar with the percentage, the byte counts and
' the time since the start.
Imports System.ComponentModel
Imports System.IO

Public Class Cmd03_UploadWCF

    Private WithEvents bwUpload As BackgroundWorker
    Public Property mFileNameOnly As String
    Public Property mURL As String
    Public Property mUser As String
    Public Property mPwd As String
    Public Property mFile As String
    Public res As New pnToolsResult

    ''' <summary>
    ''' Started when the upload begins and read by the progress handler to show elapsed time.
    ''' </summary>
    Private mStopwatch As Object = New Stopwatch()

    Public Sub New(sFileNameOnly As String, sUrl As String, sUser As String, sPwd As String, sFile As String)
        Try
            ' The result is preset to an error, so any path that misses the success branch reports
            ' an incomplete upload.
            res.par0 = "Error"
            res.par1 = "Upload nicht abgeschlossen!"
            res.par3 = 0

            mFileNameOnly = sFileNameOnly
            mURL = sUrl
            mUser = sUser
            mPwd = sPwd
            mFile = sFile
            UploadToWCF()

        Catch ex As Exception
            WriteErrorLog(ex)
        End Try
    End Sub

    Private Sub bwUpload_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bwUpload.DoWork
        Try
            UploadToWCF()
        Catch ex As Exception
            WriteErrorLog(ex)
        End Try
    End Sub

    Private Sub bwUpload_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwUpload.RunWorkerCompleted
        Try

        Catch ex As Exception
            WriteErrorLog(ex)
        End Try
    End Sub

    Private Sub UploadToWCF()
        Try
            mStopwatch.Start()
            ' The file length is sent with the request and serves as the total for progress.
            Dim mInfoPath As New FileInfo(mFile)
            msgInfo("Upload " & mFileNameOnly & " ... bitte warten")

            Using mFileStream As FileStream = New FileStream(mFile, FileMode.Open, FileAccess.Read)

                ' The client uses the named endpoint configuration, with its address overridden by
                ' mURL.
                Dim client As TransferService.ITransferService = New TransferService.TransferServiceClient("BasicHttpBinding_ITransferService", mURL)
                Dim fileToSend As New TransferService.RemoteFileInfo
                fileToSend.FileName = mFileNameOnly
                fileToSend.Length = mInfoPath.Length
                fileToSend.Name = "material"
                fileToSend.PW = mPwd
                fileToSend.User = mUser
                fileToSend.Info = Now.ToString
                fileToSend.ArtikelAbw = ""
                ' The service reads the file through this wrapper, so each read raises
                ' ProgressChanged.
                Dim uploadStreamWithProgress As New StreamWithProgress(mFileStream)
                AddHandler uploadStreamWithProgress.ProgressChanged, AddressOf uploadStreamWithProgress_ProgressChanged
                fileToSend.FileByteStream = uploadStreamWithProgress
                ' The channel is closed after the call, or aborted when the call fails.
                Dim channel = CType(client, ServiceModel.ICommunicationObject)
                Try
                    client.UploadFile(fileToSend)
                    channel.Close()
                Catch
                    channel.Abort()
                    Throw
                End Try

            End Using

            mStopwatch.Stop()
            res.par0 = "OK"
            res.par1 = ""
            res.par3 = 0

        Catch ex As Exception
            WriteErrorLog(ex)
            res.par0 = "Error"
            res.par1 = ex.Message
        End Try
    End Sub

    Private Sub uploadStreamWithProgress_ProgressChanged(ByVal sender As Object, ByVal e As StreamWithProgress.ProgressChangedEventArgs)
        Try
            ' A zero length returns early so the percentage never divides by zero.
            If e.Length = 0 Then Exit Sub
            ' For example, 512 of 2048 bytes read gives 25.
            ProBar1_Value = (e.BytesRead * 100) / e.Length
            Dim ts As TimeSpan = CType(mStopwatch.Elapsed, TimeSpan)
            ' Elapsed time is shown as hours:minutes:seconds:milliseconds, so 1 h 30 min 5 s 250
            ' ms becomes 01:30:05:250.
            ProBar1_Text = "Versende Daten zum Webservice " & vbCrLf & FormatBytes(e.BytesRead) & " / " & FormatBytes(e.Length) & vbCrLf & "Verarbeitungsdauer: " & String.Format("{0:00}:{1:00}:{2:00}:{3:00}", Math.Floor(ts.TotalHours), ts.Minutes, ts.Seconds, ts.Milliseconds)
        Catch ex As Exception
            WriteErrorLog(ex)
        End Try
    End Sub
End Class
