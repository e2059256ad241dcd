Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports QRCoder

''' <summary>QR code of an EPC payment text (error correction M) as a bitmap file, through QRCoder.</summary>
Public Class Cmd11_QR
    ''' <summary>
    ''' version: QR version, empty or 0 for the smallest that fits; pixelPerModul: pixels a module;
    ''' scale: factor for the whole image; daSaveLog: file that gets a line for each call (if given).
    ''' </summary>
    Public Shared Function CreateEpcCodeBmp(version As String, text As String, scale As String, pixelPerModul As String, imageFile As String, daSaveLog As String) As pnToolsResult
        Dim res As New pnToolsResult
        Try
            Dim iVersion As Integer = c_int(version)
            Using gen As New QRCodeGenerator(),
                  data As QRCodeData = gen.CreateQrCode(text, QRCodeGenerator.ECCLevel.M, requestedVersion:=If(iVersion > 0, iVersion, -1)),
                  bmpQR As Bitmap = New QRCode(data).GetGraphic(c_int(pixelPerModul)),
                  bmp As New Bitmap(CInt(bmpQR.Width * c_dbl(scale)), CInt(bmpQR.Height * c_dbl(scale)))
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.InterpolationMode = InterpolationMode.NearestNeighbor
                    g.PixelOffsetMode = PixelOffsetMode.Half
                    g.DrawImage(bmpQR, 0, 0, bmp.Width, bmp.Height)
                End Using
                bmp.Save(imageFile, ImageFormat.Bmp)
            End Using
            res.isOK = True
        Catch ex As Exception
            res.ErrorMsg = "Error QR_CreateEpcCodeBmp(): " & ex.Message
        End Try
        Try
            If Len(daSaveLog) > 0 Then IO.File.AppendAllText(daSaveLog, Join({Format_DateTime(Now), imageFile, version, scale, pixelPerModul, Replace(Replace(text, vbCr, ""), vbLf, "\n"), If(res.isOK, "OK", res.ErrorMsg)}, vbTab) & vbNewLine)
        Catch
        End Try
        Return res
    End Function
End Class
