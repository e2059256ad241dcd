Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' General helpers: conversions that never throw, file and path helpers, text helpers, price
''' calculation and the keyed encryption of stored and passed passwords.
''' </summary>
Module modAf

#Region "Umwandlungen"
    Public Function c_str(v As Object) As String
        If IsNothing(v) OrElse IsDBNull(v) Then Return ""
        Try
            Return CStr(v)
        Catch
            Return v.ToString
        End Try
    End Function

    Public Function c_len(v As Object) As Integer
        Return Len(c_str(v))
    End Function

    Public Function c_left(v As Object, iLen As Integer) As String
        Return Left(c_str(v), iLen)
    End Function

    ''' <summary>Reads "12.5" and "12,5" alike; the last of point and comma is the decimal sign.</summary>
    Public Function c_dbl(v As Object) As Double
        c_dbl = 0
        Try
            If IsNothing(v) OrElse IsDBNull(v) Then Return 0
            If TypeOf v Is String Then
                Dim s As String = Trim(v)
                If s.LastIndexOf(",") > s.LastIndexOf(".") Then
                    s = s.Replace(".", "").Replace(",", ".")
                Else
                    s = s.Replace(",", "")
                End If
                Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, c_dbl)
            Else
                c_dbl = CDbl(v)
            End If
        Catch
        End Try
    End Function

    Public Function c_int(v As Object) As Integer
        c_int = 0
        Try
            c_int = CInt(c_dbl(v))
        Catch
        End Try
    End Function

    Public Function c_lng(v As Object) As Long
        c_lng = 0
        Try
            c_lng = CLng(c_dbl(v))
        Catch
        End Try
    End Function

    Public Function c_bool(v As Object) As Boolean
        c_bool = False
        Try
            If IsNothing(v) OrElse IsDBNull(v) Then Return False
            If TypeOf v Is Boolean Then Return v
            Select Case LCase(Trim(c_str(v)))
                Case "true", "wahr", "ja", "yes" : Return True
                Case Else : Return c_dbl(v) <> 0
            End Select
        Catch
        End Try
    End Function

    ''' <summary>Date.MinValue for an empty or unreadable value.</summary>
    Public Function c_Date(v As Object) As Date
        c_Date = Date.MinValue
        Try
            If IsNothing(v) OrElse IsDBNull(v) Then Return Date.MinValue
            If TypeOf v Is Date Then Return v
            Dim s As String = Trim(c_str(v))
            If Not Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, c_Date) Then
                Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, c_Date)
            End If
        Catch
        End Try
    End Function

    ''' <summary>The time of day of the value, on the day of NULL_DATE (1900-01-01).</summary>
    Public Function c_Time(v As Object) As Date?
        Return CDate(NULL_DATE).Add(c_Date(v).TimeOfDay)
    End Function

    Public Function runden(d As Double, iNK As Integer) As Double
        Return Math.Round(d, iNK, MidpointRounding.AwayFromZero)
    End Function

    Public Function Format_DateTime(d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    Public Function GUID_Create() As String
        Return Guid.NewGuid().ToString()
    End Function
#End Region

#Region "Dateien"
    ''' <summary>"" when the file can't be read.</summary>
    Public Function File_ReadAllText(sFile As String) As String
        Try
            Return File.ReadAllText(sFile, Encoding.Default)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>Writes the whole file anew, in UTF-8 with bUTF8, else in the system's code page.</summary>
    Public Function File_WriteAllText(sFile As String, sText As String, Optional bUTF8 As Boolean = True) As Boolean
        File.WriteAllBytes(sFile, If(bUTF8, Encoding.UTF8, Encoding.Default).GetBytes(sText))
        Return True
    End Function

    Public Function File_ReadAllBytes(sFile As String) As Byte()
        Return File.ReadAllBytes(sFile)
    End Function

    Public Function File_Write(sFile As String, bytes As Byte()) As Boolean
        File.WriteAllBytes(sFile, bytes)
        Return True
    End Function

    Public Function File_Delete(sFile As String) As Boolean
        Try
            If File.Exists(sFile) Then File.Delete(sFile)
            Return Not File.Exists(sFile)
        Catch
            Return False
        End Try
    End Function

    Public Function File_isExist(sFile As String) As Boolean
        Return File.Exists(sFile)
    End Function

    Public Function File_Copy(sQuelle As String, sZiel As String) As Boolean
        Try
            File.Copy(sQuelle, sZiel, True)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>The file name without folder and extension.</summary>
    Public Function File_GetName(sFile As String) As String
        Return Path.GetFileNameWithoutExtension(Replace(sFile, "\", "/"))
    End Function

    ''' <summary>The extension without its point, "" when there is none.</summary>
    Public Function File_GetExt(sFile As String) As String
        Return Path.GetExtension(Replace(sFile, "\", "/")).TrimStart("."c)
    End Function

    Public Function File_getSize(sFile As String) As Long
        Try
            Return New FileInfo(sFile).Length
        Catch
            Return 0
        End Try
    End Function

    Public Function File_getSize_KB(sFile As String) As Double
        Return runden(File_getSize(sFile) / 1024, 2)
    End Function

    Public Function Path_Create(sPath As String) As Boolean
        Try
            Directory.CreateDirectory(sPath)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>The program's folder, without a closing separator.</summary>
    Public Function ApplicationPath() As String
        Return Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
    End Function
#End Region

#Region "Texte"
    ''' <summary>Joins two texts with a line break (and iLeerzeilen empty lines between); an empty one adds nothing.</summary>
    Public Function str_sNLs(s1 As String, s2 As String, Optional iLeerzeilen As Integer = 0) As String
        If Len(s1) = 0 Then Return s2
        If Len(s2) = 0 Then Return s1
        Return s1 & String.Concat(Enumerable.Repeat(vbNewLine, iLeerzeilen + 1)) & s2
    End Function

    ''' <summary>Appends sText to the list with the separator between.</summary>
    Public Function str_sTrenners(sListe As String, sTrenner As String, sText As String) As String
        If Len(sListe) = 0 Then Return sText
        Return sListe & sTrenner & sText
    End Function

    ''' <summary>
    ''' Returns the front of sText up to iLen characters (at the last blank within, if any) and
    ''' cuts it off sText.
    ''' </summary>
    Public Function str_VorneTeilen(ByRef sText As String, iLen As Integer) As String
        sText = Trim(sText)
        If Len(sText) <= iLen Then
            str_VorneTeilen = sText
            sText = ""
            Return str_VorneTeilen
        End If
        Dim iPos As Integer = InStrRev(Left(sText, iLen + 1), " ")
        If iPos <= 1 Then iPos = iLen + 1
        str_VorneTeilen = RTrim(Left(sText, iPos - 1))
        sText = LTrim(Mid(sText, iPos))
    End Function

    ''' <summary>Encrypts with a key derived from sKey (AES); the result is Base64 text.</summary>
    Public Function str_Verschluesseln(sText As String, sKey As String) As String
        If Len(sText) = 0 Then Return ""
        Using aes As Aes = Aes.Create()
            aes.Key = KeyBytes(sKey)
            aes.GenerateIV()
            Using enc = aes.CreateEncryptor()
                Dim bText As Byte() = Encoding.UTF8.GetBytes(sText)
                Return Convert.ToBase64String(aes.IV.Concat(enc.TransformFinalBlock(bText, 0, bText.Length)).ToArray())
            End Using
        End Using
    End Function

    ''' <summary>Decrypts what str_Verschluesseln wrote with the same key; "" for any other text.</summary>
    Public Function str_Entschluesseln(sText As String, sKey As String) As String
        Try
            If Len(sText) = 0 Then Return ""
            Dim bAll As Byte() = Convert.FromBase64String(sText)
            If bAll.Length < 32 OrElse bAll.Length Mod 16 <> 0 Then Return ""
            Using aes As Aes = Aes.Create()
                aes.Key = KeyBytes(sKey)
                aes.IV = bAll.Take(16).ToArray()
                Using dec = aes.CreateDecryptor()
                    Return New UTF8Encoding(False, True).GetString(dec.TransformFinalBlock(bAll, 16, bAll.Length - 16))
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    Private Function KeyBytes(sKey As String) As Byte()
        Using sha As SHA256 = SHA256.Create()
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(c_str(sKey)))
        End Using
    End Function
#End Region

#Region "Preise"
    ''' <summary>Discount in percent from list price to net price.</summary>
    Public Function r_rabattsatz(dBrutto As Double, dNetto As Double) As Double
        If dBrutto = 0 Then Return 0
        Return runden((1 - dNetto / dBrutto) * 100, 2)
    End Function

    ''' <summary>Purchase price of one unit from the net price per price unit (PE).</summary>
    Public Function r_Netto2EK(dNetto As Double, dPE As Double, dVPE As Double) As Double
        If dPE = 0 Then dPE = 1
        Return runden(dNetto / dPE, 4)
    End Function

    ''' <summary>Price plus a surcharge in percent.</summary>
    Public Function r_VK(dPreis As Double, dAufschlag As Double) As Double
        Return runden(dPreis * (1 + dAufschlag / 100), 2)
    End Function
#End Region

    ''' <summary>Reads a value of hw2000.ini.</summary>
    Public Function Hw_getini(sSection As String, sKey As String) As String
        Return cIniFile.ReadValue(sSection, sKey)
    End Function

End Module
