Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

' Stand-in for the transfer web service (TransferService.UploadFile) that UploadWCF uploads to.
' Speaks the SOAP of that contract over plain HTTP on 127.0.0.1 (any path): reads the headers
' FileName, User, PW, stores the base64 body FileByteStream under the file's name in the folder
' given at start, answers with an empty reply, or with a SOAP fault when user or password differ
' from the ones given at start.
' Start: StubServers.exe transfer <port> <folder> <user> <password>
Public Class TransferServer
    Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Const Tns As String = "http://tempuri.org/"

    Public Shared Sub Run(args() As String)
        Dim folder As String = args(2), user As String = args(3), password As String = args(4)
        Directory.CreateDirectory(folder)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(1) & "/")
        listener.Start()
        Console.WriteLine("transfer server on 127.0.0.1:" & args(1))
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim fault As String
            Try
                fault = Upload(ctx.Request.InputStream, folder, user, password)
                ctx.Request.InputStream.CopyTo(Stream.Null)
            Catch ex As Exception
                fault = ex.Message
            End Try
            Dim body As String = If(fault Is Nothing, "", "<s:Fault><faultcode>s:Client</faultcode><faultstring>" & System.Security.SecurityElement.Escape(fault) & "</faultstring></s:Fault>")
            Dim bytes() As Byte = Encoding.UTF8.GetBytes("<s:Envelope xmlns:s=""" & SoapNs & """><s:Body>" & body & "</s:Body></s:Envelope>")
            Try
                ctx.Response.StatusCode = If(fault Is Nothing, 200, 500)
                ctx.Response.ContentType = "text/xml; charset=utf-8"
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ctx.Response.Close()
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        Loop
    End Sub

    ' Returns the fault text, or Nothing when the file is stored.
    Private Shared Function Upload(input As Stream, folder As String, user As String, password As String) As String
        Using r As XmlReader = XmlReader.Create(input, New XmlReaderSettings With {.IgnoreWhitespace = True})
            Dim fileName As String = "", u As String = "", pw As String = ""
            r.ReadToFollowing("Header", SoapNs)
            r.Read()
            Do While r.NodeType = XmlNodeType.Element
                Select Case r.LocalName
                    Case "FileName" : fileName = r.ReadElementContentAsString()
                    Case "User" : u = r.ReadElementContentAsString()
                    Case "PW" : pw = r.ReadElementContentAsString()
                    Case Else : r.Skip()
                End Select
            Loop
            If u <> user OrElse pw <> password Then Return "Benutzer oder Passwort falsch"
            If Not r.ReadToFollowing("FileByteStream", Tns) Then Return "FileByteStream fehlt"
            Using f As New FileStream(Path.Combine(folder, Path.GetFileName(fileName)), FileMode.Create)
                Dim buf(65535) As Byte, n As Integer
                Do
                    n = r.ReadElementContentAsBase64(buf, 0, buf.Length)
                    f.Write(buf, 0, n)
                Loop While n > 0
            End Using
        End Using
        Return Nothing
    End Function
End Class
