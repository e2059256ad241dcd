''' <summary>
''' Reads the startup settings for one run. The last command-line argument names a request file, and
''' the response file name is made from it by swapping "Request" for "Response". The request file's
''' text is split on "|" into the temp path, the Handwerk path, the group, the action and further
''' positional fields, all kept in FileArgs. The constructor does all of this at once. Read_Weitere
''' is a separate later step that loads hw2000.ini into cIniFile and creates the shared dbBestell,
''' dbHWINI and dbDaten objects.
''' </summary>
Public Class Einst
    Public Property DebugModus As Boolean = False
    Public ReadOnly Property Version = modAf.c_left(Application.ProductVersion, 3)
    Public logAktion As String
    Public logTabelle As String = ""
    Public logKey As String = ""
    Public logMitarbNr As Integer = 0
    Public FileName_Request As String = String.Empty
    Public FileName_Response As String = String.Empty
    Public FileArgs As String()
    Public PathTemp As String = String.Empty
    Public PathHandwerk As String = String.Empty
    Public sGruppe As String = String.Empty
    Public sAction As String = String.Empty
    Public DaysToDeleteErrorFiles As Integer = 7

    Public Sub New()
        ' The Boolean from Start is thrown away, so callers can only tell that startup failed from
        ' the fields, for example an empty sGruppe or sAction.
        Start()
    End Sub

    Private Function Start() As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim bOK As Boolean = False

            ' The request file is read only when the command line gave a file name, because
            ' Start_Read_FileArgs opens FileName_Request.
            bOK = Start_Read_CommandLine()
            If bOK = True Then
                bOK = Start_Read_FileArgs()
            End If
            bReturn = bOK

        Catch ex As Exception
            msgError(ex)
        End Try

        Return bReturn
    End Function

    Private Function Start_Read_CommandLine() As Boolean
        Dim bReturn As Boolean = False

        Try
            ' -----------------------------------------------------------------------------------
            ' Hier kann ich die "/Request"-Datei übergeben.
            ' -----------------------------------------------------------------------------------
            For Each sArg In My.Application.CommandLineArgs
                FileName_Request = sArg
            Next

            ' -----------------------------------------------------------------------------------
            ' Wenn ich den Namen der Request-Datei nicht kenne, dann gibt es keine Response-Datei.
            ' -----------------------------------------------------------------------------------
            If FileName_Request = "" Then
                Exit Try
            End If
            ' Every occurrence is replaced, the folder part included, so "Job_Request.txt" becomes
            ' "Job_Response.txt".
            FileName_Response = Replace(FileName_Request, "Request", "Response")

            bReturn = True

        Catch ex As Exception
            msgError(ex)
        End Try

        Return bReturn
    End Function

    Private Function Start_Read_FileArgs() As Boolean
        Dim bReturn As Boolean = False

        Try
            ' A file with fewer than four "|" fields throws at the missing index; the Catch takes
            ' it and the method returns False.
            Dim sTemp As String = File_ReadAllText(FileName_Request)
            FileArgs = Split(sTemp, "|")
            PathTemp = FileArgs(0)
            PathHandwerk = FileArgs(1)
            sGruppe = FileArgs(2)
            sAction = FileArgs(3)
            ' Len gives a number that is turned into a Boolean, so any non-empty action counts as
            ' success.
            If Len(sAction) Then
                bReturn = True
            End If

        Catch ex As Exception
            msgError(ex)
        End Try

        Return bReturn
    End Function


    Public Function Read_Weitere() As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim bOK As Boolean = False

            ' PathHandwerk is joined as it stands, so it must end with a separator, e.g. "C:\HW\"
            ' gives "C:\HW\hw2000.ini".
            cIniFile = New IniFile(PathHandwerk & "hw2000.ini")
            If cIniFile.ReadOK Then
                bOK = True
            End If
            ' The three DB objects are created whether or not the INI file was read.
            dbBestell = New DB("Bestell")
            dbHWINI = New DB("HWINI")
            dbDaten = New DB("Daten")

            ' Only the result of Read_All_4_Stdrdwerte decides the return value; the result of
            ' Read_All_3_Optionen is not checked.
            If bOK = True Then
                Read_All_3_Optionen()
                bReturn = Read_All_4_Stdrdwerte()
            End If

        Catch ex As Exception
            msgError(ex)
        End Try

        Return bReturn
    End Function

    Private Function Read_All_2_hw2000_INI() As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sPath As String = PathHandwerk & "hw2000.ini"
            cIniFile = New IniFile(sPath)
            bReturn = cIniFile.ReadOK

        Catch ex As Exception
            msgError(ex)
        End Try

        Return bReturn
    End Function

    Public Function Read_All_3_Optionen() As Boolean
        Dim bReturn As Boolean = False

        Try

            bReturn = True

        Catch ex As Exception
            msgError(ex)
        End Try

        Return bReturn
    End Function

    Private Function Read_All_4_Stdrdwerte() As Boolean
        Dim bReturn As Boolean = False

        Try

            bReturn = True

        Catch ex As Exception
            msgError(ex)
        End Try

        Return bReturn
    End Function

    Private Function Read_All_5_DBWerte() As Boolean
        Dim bReturn As Boolean = False

        Try


            bReturn = True

        Catch ex As Exception
            msgError(ex)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Returns the value for a group/variable pair, or an empty string when nothing matches or the
    ''' lookup throws, so the caller cannot tell the two apart.
    ''' </summary>
    Private Function GetTabINI(sGrp As String, sVar As String) As String
        Dim sReturn As String = ""

        Try
            Dim cINI As New Tab_INI(sGrp, sVar)
            If cINI.NoMatch = False Then
                sReturn = cINI.Wert
            End If

        Catch ex As Exception
        End Try

        Return sReturn
    End Function

    Private Function GetOpt_MitarbeiterNr() As Integer
        Dim iReturn As Integer = 0

        Try
            ' iReturn stays 0 if the lookup or the c_int conversion throws.
            iReturn = c_int(GetTabINI("Optionen", "MitarbeiterNr"))

        Catch ex As Exception
        End Try

        Return iReturn
    End Function

    ''' <summary>
    ''' sFld has no declared type, so it is turned into a string with CStr before the lookup.
    ''' </summary>
    Private Function GetStdwert(sFld) As String
        Dim sReturn As String = ""

        Try
            Dim cStdwert As New Tab_Stdrdwerte(CStr(sFld))
            If cStdwert.NoMatch = False Then
                sReturn = cStdwert.Wert
            End If

        Catch ex As Exception
        End Try

        Return sReturn
    End Function

End Class
