Imports System.Drawing.Imaging

''' <summary>
''' Picture files: a smaller copy and a copy turned 90° clockwise, each written in the format that
''' the new file's extension names. Results: isOK, or ErrorMsg with the reason.
''' </summary>
Public Class Cmd09_BMP
    ''' <summary>Copy scaled to percent of width and height; never larger than the original. The
    ''' files go through streams, since libgdiplus opens no path with a backslash.</summary>
    Public Shared Function BMP_FileVerkleinern(sFileBmpAlt As String, sFileBmpNew As String, percent As Integer) As pnToolsResult
        Dim res As New pnToolsResult
        Try
            Dim f As Double = Math.Min(percent, 100) / 100
            Using sAlt = IO.File.OpenRead(sFileBmpAlt), bmpAlt As New Bitmap(sAlt), bmpNew As New Bitmap(bmpAlt, CInt(bmpAlt.Width * f), CInt(bmpAlt.Height * f)), sNew = IO.File.Create(sFileBmpNew)
                bmpNew.Save(sNew, FormatOf(sFileBmpNew))
            End Using
            res.isOK = True
        Catch ex As Exception
            res.ErrorMsg = "Error BMP_FileVerkleinern(): " & ex.Message
        End Try
        Return res
    End Function

    Public Shared Function BMP_FileRotate90R(sFileBmpAlt As String, sFileBmpNew As String) As pnToolsResult
        Dim res As New pnToolsResult
        Try
            Using sAlt = IO.File.OpenRead(sFileBmpAlt), bmp As New Bitmap(sAlt), sNew = IO.File.Create(sFileBmpNew)
                bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                bmp.Save(sNew, FormatOf(sFileBmpNew))
            End Using
            res.isOK = True
        Catch ex As Exception
            res.ErrorMsg = "Error BMP_FileRotate90R(): " & ex.Message
        End Try
        Return res
    End Function

    Private Shared Function FormatOf(sFile As String) As ImageFormat
        Select Case LCase(File_GetExt(sFile))
            Case "jpg", "jpeg" : Return ImageFormat.Jpeg
            Case "png" : Return ImageFormat.Png
            Case "gif" : Return ImageFormat.Gif
            Case "tif", "tiff" : Return ImageFormat.Tiff
            Case Else : Return ImageFormat.Bmp
        End Select
    End Function
End Class
