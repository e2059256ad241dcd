Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' FTP and FTPS helpers built on FtpWebRequest. File lists go in and out as ";"-separated names in
''' par2.
''' </summary>
Public Class Cmd05_FTP


    ''' <summary>
    ''' Set by SSL_Check and read right after it when each request is built, so it always reflects
    ''' the server of the most recent call; every request method must run SSL_Check before creating
    ''' its FtpWebRequest.
    ''' </summary>
    Dim mSSL As Boolean
    ''' <summary>
    ''' Becomes True after the first TLS server is seen, so the process-wide ServicePointManager
    ''' setup runs once per instance rather than on every request.
    ''' </summary>
    Dim mHasCheck As Boolean

    ''' <summary>
    ''' Lists the names in one remote folder. It returns them in par2 joined by ";", optionally
    ''' narrowed by a Like pattern, with par0 "OK" or "Error".
    ''' </summary>
    Public Function FTP_Dir(sFtpServer As String, sFtpBenutzer As String, sFtpPasswort As String, sFtpPath As String, sFilter As String) As pnToolsResult
        FTP_Dir = New pnToolsResult

        Try
            SSL_Check(sFtpServer)
            ProBar1_Text = "Ftp dir " & sFtpPath

            Dim sUri = sFtpServer & sFtpPath
            Dim Fruri As New Uri(sUri)
            Dim ftpRequest = CType(WebRequest.Create(Fruri), FtpWebRequest)
            ftpRequest.Credentials = New NetworkCredential(sFtpBenutzer, sFtpPasswort)
            ' ListDirectory returns bare names, one per CrLf-terminated line, which the Replace
            ' steps below turn into the ";" list.
            ftpRequest.Method = WebRequestMethods.Ftp.ListDirectory
            If mSSL = True Then ftpRequest.EnableSsl = True
            Dim sList As String
            Using ftpResponse = CType(ftpRequest.GetResponse(), FtpWebResponse), reader = New StreamReader(ftpResponse.GetResponseStream())
                sList = reader.ReadToEnd()
            End Using
            ' ".." must be removed before ".": otherwise removing "." & CrLf from ".." & CrLf
            ' would leave a stray "." glued to the next name.
            sList = sList.Replace(".." & vbCrLf, "")
            sList = sList.Replace("." & vbCrLf, "")
            ' A listing that ends in CrLf leaves a trailing ";", which becomes an empty last item
            ' after Split.
            sList = sList.Replace(vbCrLf, ";")

            ' Len of a non-empty filter is non-zero and counts as True. An empty filter skips this
            ' block, so the list is returned unfiltered, possibly with an empty last item. With a
            ' pattern such as "*.xml", empty items fail the match and drop out.
            If Len(sFilter) Then
                Dim mItems As String() = Split(sList, ";")
                sList = ""
                For Each item In mItems
                    Dim sName = c_str(item)
                    ' This is a VB Like pattern, e.g. "*.xml".
                    If sName Like sFilter Then
                        sList = str_sTrenners(sList, ";", sName)
                    End If
                Next
            End If

            FTP_Dir.par2 = sList
            FTP_Dir.par0 = "OK"

        Catch ex As Exception
            ' On failure par2 stays unset; only par0 and par1 are filled.
            FTP_Dir.par0 = "Error"
            FTP_Dir.par1 = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' par0 is "OK" even if single files fail; par2 lists only the files that were downloaded.
    ''' </summary>
    Public Function FTP_Download(sFtpServer As String, sFtpBenutzer As String, sFtpPasswort As String, sFtpPath As String, sDateiliste As String, sPCPath As String, bDeletBeiErfolg As Boolean) As pnToolsResult
        FTP_Download = New pnToolsResult

        Try

            ' Every item is attempted, including an empty one from a trailing ";". Failed items
            ' are simply left out of par2, so callers compare par2 with the input to find them.
            Dim mItems As String() = Split(sDateiliste, ";")
            Dim sList As String = ""

            For Each item In mItems
                Dim ok = FTP_Download_File(sFtpServer, sFtpBenutzer, sFtpPasswort, sFtpPath, c_str(item), sPCPath, bDeletBeiErfolg)
                If ok = True Then sList = str_sTrenners(sList, ";", c_str(item))
            Next

            FTP_Download.par2 = sList
            FTP_Download.par0 = "OK"

        Catch ex As Exception
            FTP_Download.par0 = "Error"
            FTP_Download.par1 = ex.Message
        End Try

    End Function

    Public Function FTP_Download_ByFilter(sFtpServer As String, sFtpBenutzer As String, sFtpPasswort As String, sFtpPath As String, sFilter As String, sPCPath As String, bDeleteBeiErfolg As Boolean) As pnToolsResult
        FTP_Download_ByFilter = New pnToolsResult

        Try

            ' Reuses FTP_Dir so the Like filter is applied to the live listing. A listing error is
            ' returned as is, so par1 carries FTP_Dir's message.
            Dim resDir = FTP_Dir(sFtpServer, sFtpBenutzer, sFtpPasswort, sFtpPath, sFilter)
            If resDir.par0 = "Error" Then
                FTP_Download_ByFilter = resDir
                Exit Function
            End If

            Dim sDateiliste = resDir.par2
            Dim mItems As String() = Split(sDateiliste, ";")
            Dim sList As String = ""

            For Each item In mItems
                Dim ok = FTP_Download_File(sFtpServer, sFtpBenutzer, sFtpPasswort, sFtpPath, c_str(item), sPCPath, bDeleteBeiErfolg)
                If ok = True Then sList = str_sTrenners(sList, ";", c_str(item))
            Next

            FTP_Download_ByFilter.par2 = sList
            FTP_Download_ByFilter.par0 = "OK"

        Catch ex As Exception
            FTP_Download_ByFilter.par0 = "Error"
            FTP_Download_ByFilter.par1 = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the local file exists after writing. Any exception is swallowed and
    ''' gives False. sPCPath is concatenated directly with the name, so it must end with a
    ''' separator.
    ''' </summary>
    Private Function FTP_Download_File(sFtpServer As String, sFtpBenutzer As String, sFtpPasswort As String, sFtpPath As String, sFtpDatei As String, sPCPath As String, bDeletBeiErfolg As Boolean) As Boolean

        Try

            ' Names that resolve outside sPCPath, e.g. "..\x.txt", are skipped and return False.
            If IsInsideFolder(sPCPath, sFtpDatei) = False Then Exit Function

            SSL_Check(sFtpServer)
            ProBar1_Text = "Ftp download " & sFtpPath & sFtpDatei

            Dim sUri = sFtpServer & sFtpPath & sFtpDatei
            Dim Fruri As New Uri(sUri)
            Dim ftpRequest = CType(WebRequest.Create(Fruri), FtpWebRequest)

            If mSSL = True Then ftpRequest.EnableSsl = True
            ftpRequest.Method = WebRequestMethods.Ftp.DownloadFile
            ftpRequest.Credentials = New NetworkCredential(sFtpBenutzer, sFtpPasswort)

            ' The response is obtained before the local file is deleted, so a failed remote
            ' request leaves an existing local copy untouched.
            Using ftpResponse = CType(ftpRequest.GetResponse(), FtpWebResponse), responseStream = ftpResponse.GetResponseStream()

                ' If the old local file cannot be removed, the download is skipped and returns False.
                File_Delete(sPCPath & sFtpDatei)
                If File_isExist(sPCPath & sFtpDatei) = False Then

                    Using fs As New FileStream(sPCPath & sFtpDatei, FileMode.Create)
                        Dim readCount As Integer = 0
                        ' VB array bounds are inclusive, so this buffer holds 2049 bytes.
                        Dim buffer(2048) As Byte

                        ' Copies in chunks until Read returns 0 at the end of the stream. Each
                        ' Write uses readCount, because the last chunk is usually shorter than the
                        ' buffer.
                        While (True)
                            readCount = responseStream.Read(buffer, 0, buffer.Length)
                            If readCount = 0 Then
                                Exit While
                            End If
                            fs.Write(buffer, 0, readCount)
                        End While
                    End Using


                    '-- Check    
                    If File_isExist(sPCPath & sFtpDatei) Then
                        FTP_Download_File = True
                        ' The remote file is deleted only after the local copy exists.
                        If bDeletBeiErfolg = True Then FTP_Delete_File(sFtpServer, sFtpBenutzer, sFtpPasswort, sFtpPath, sFtpDatei)
                    End If

                End If
            End Using

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Resolves both the folder and the folder-plus-name to full paths, then requires the target to
    ''' begin with the folder. Example: "C:\in\" with "..\x.txt" gives target "C:\x.txt" and base
    ''' "C:\in\", so the result is False.
    ''' </summary>
    Private Function IsInsideFolder(sPCPath As String, sDatei As String) As Boolean
        ' Appending "_" and taking its directory yields the folder itself when sPCPath ends in a
        ' separator: "C:\in\" becomes "C:\in\_" and then "C:\in". Relative paths resolve against
        ' the current directory.
        Dim sBase As String = Path.GetDirectoryName(Path.GetFullPath(sPCPath & "_"))
        ' The trailing separator keeps "C:\in" from matching targets under "C:\inbox".
        sBase = sBase.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim sTarget As String = Path.GetFullPath(sPCPath & sDatei)
        ' The comparison ignores case, matching how Windows paths compare.
        Return sTarget.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Unlike the download and delete helpers, par2 here keeps every item, failed ones included, so
    ''' the caller reads each outcome from its status text.
    ''' </summary>
    Public Function FTP_Upload(sFtpServer As String, sFtpBenutzer As String, sFtpPasswort As String, sFtpPath As String, sDateiliste As String, sPCPath As String) As pnToolsResult
        FTP_Upload = New pnToolsResult

        Try

            Dim mItems As String() = Split(sDateiliste, ";")
            Dim sList As String = ""
            Dim sStatus As String = ""

            For Each item In mItems
                sStatus = FTP_Upload_File(sFtpServer, sFtpBenutzer, sFtpPasswort, sFtpPath, c_str(item), sPCPath)
                ' Each entry reads "name: status"; an empty status means the upload failed.
                Dim sNew = c_str(item) & ": " & sStatus
                sList = str_sTrenners(sList, ";", sNew)
            Next

            FTP_Upload.par2 = sList
            FTP_Upload.par0 = "OK"

        Catch ex As Exception
            FTP_Upload.par0 = "Error"
            FTP_Upload.par1 = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Public, so it can also be called for a single file outside the list wrapper.
    ''' </summary>
    Public Function FTP_Upload_File(sFtpServer As String, sFtpBenutzer As String, sFtpPasswort As String, sFtpPath As String, sFtpDatei As String, sPCPath As String) As String
        Dim sStatus As String = ""

        Try
            SSL_Check(sFtpServer)
            ProBar1_Text = "Ftp upload " & sFtpPath & sFtpDatei

            Dim sUri = sFtpServer & sFtpPath & sFtpDatei
            Dim Fruri As New Uri(sUri)
            Dim ftpRequest = CType(WebRequest.Create(Fruri), FtpWebRequest)
            If mSSL = True Then ftpRequest.EnableSsl = True
            ftpRequest.Method = WebRequestMethods.Ftp.UploadFile
            ftpRequest.Credentials = New NetworkCredential(sFtpBenutzer, sFtpPasswort)

            ' The file is sent as its raw bytes.
            Dim bytes As Byte() = File.ReadAllBytes(sPCPath & sFtpDatei)

            ' ContentLength must be set before GetRequestStream opens the data channel.
            ftpRequest.ContentLength = bytes.Length
            Using requestStream = ftpRequest.GetRequestStream()
                requestStream.Write(bytes, 0, bytes.Length)
            End Using

            ' The response is read only after the request stream is closed, so the status
            ' describes the finished transfer.
            Using ftpResponse = CType(ftpRequest.GetResponse(), FtpWebResponse)
                sStatus = ftpResponse.StatusDescription
            End Using
            FTP_Upload_File = sStatus

        Catch ex As Exception

        End Try

        ' Returns the server's status text, or "" on any failure.
        Return sStatus
    End Function

    ''' <summary>
    ''' Deletes each listed remote file. par2 lists only the names the server accepted, and par0 is
    ''' "OK" even if some deletions fail.
    ''' </summary>
    Public Function FTP_Delete(sFtpServer As String, sFtpBenutzer As String, sFtpPasswort As String, sFtpPath As String, sDateiliste As String) As pnToolsResult
        FTP_Delete = New pnToolsResult

        Try

            Dim mItems As String() = Split(sDateiliste, ";")
            Dim sList As String = ""

            For Each item In mItems
                Dim ok = FTP_Delete_File(sFtpServer, sFtpBenutzer, sFtpPasswort, sFtpPath, c_str(item))
                If ok = True Then sList = str_sTrenners(sList, ";", c_str(item))
            Next

            FTP_Delete.par2 = sList
            FTP_Delete.par0 = "OK"

        Catch ex As Exception
            FTP_Delete.par0 = "Error"
            FTP_Delete.par1 = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Any exception, such as a missing remote file or refused rights, is swallowed and gives
    ''' False.
    ''' </summary>
    Private Function FTP_Delete_File(sFtpServer As String, sFtpBenutzer As String, sFtpPasswort As String, sFtpPath As String, sFtpDatei As String) As Boolean

        Try
            SSL_Check(sFtpServer)
            ProBar1_Text = "Ftp delete " & sFtpPath & sFtpDatei

            Dim sUri = sFtpServer & sFtpPath & sFtpDatei
            Dim Fruri As New Uri(sUri)
            Dim ftpRequest = CType(WebRequest.Create(Fruri), FtpWebRequest)
            If mSSL = True Then ftpRequest.EnableSsl = True
            ftpRequest.Method = WebRequestMethods.Ftp.DeleteFile
            ftpRequest.Credentials = New NetworkCredential(sFtpBenutzer, sFtpPasswort)
            Using ftpResponse = CType(ftpRequest.GetResponse(), FtpWebResponse), reader = New StreamReader(ftpResponse.GetResponseStream())
                reader.ReadToEnd()
            End Using
            ' Counts as deleted once the server responds; the response body is ignored.
            FTP_Delete_File = True

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Decides per call whether the next request uses TLS, and on the first TLS server installs the
    ''' certificate callback and the TLS 1.2 protocol.
    ''' </summary>
    Public Sub SSL_Check(sFtpServer As String)

        Try
            If sFtpServer Like "ftp://sftp*" Then
                mSSL = True
                If mHasCheck = False Then
                    ' ServicePointManager settings apply to the whole process, including other
                    ' HTTPS and WCF calls, and are set once per instance.
                    ServicePointManager.ServerCertificateValidationCallback = AddressOf SSL_Check_AcceptAllCertifications
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                End If

                ' Set only in this branch, so the global setup waits until a TLS server actually
                ' appears.
                mHasCheck = True
            Else
                ' Resets the flag so a later plain server on the same instance is not contacted
                ' with TLS.
                mSSL = False
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' SSL_Check installs this as the process-wide validation callback. An untrusted or mismatched
    ''' server certificate makes GetResponse throw, and the callers turn that into "Error", False or
    ''' an empty status.
    ''' </summary>
    Public Function SSL_Check_AcceptAllCertifications(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Accepts a certificate only when there are no policy errors.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

End Class
