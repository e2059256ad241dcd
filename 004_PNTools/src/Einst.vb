' Reads the program's start-up request. The last command-line argument names a request file, whose
' text is split on "|" into FileArgs, and its first four fields set the paths, the command group
' and the action. The constructor does this at once, so a new instance is either filled in or,
' after a failure, left with its defaults and an error reported through msgError. Read_Weitere is
' a separate, later step. It opens hw2000.ini under PathHandwerk and creates the shared DB
' handles, so it needs PathHandwerk already set by the constructor.
Imports System.IO

Public Class Einst

    Public Property DebugModus As Boolean = False

    Public ReadOnly Property Version As Object = c_left(Windows.Forms.Application.ProductVersion, 3)
    Public logAktion As String
    Public logTabelle As String = ""
    Public logKey As String = ""
    Public logMitarbNr As Integer = 0

    Public FileName_Request As String = String.Empty
    Public FileName_Response As String = String.Empty
    ''' <summary>
    ''' Fields of the request file split on "|". Indexes 0 to 3 feed PathTemp, PathHandwerk, sGruppe
    ''' and sAction, and the commands read their own parameters from later indexes.
    ''' </summary>
    Public FileArgs() As String

    Public PathTemp As String = String.Empty
    ''' <summary>
    ''' Used as a prefix without adding a separator, so it must end with one: "d:\pns2000\handwerk\"
    ''' gives "d:\pns2000\handwerk\hw2000.ini".
    ''' </summary>
    Public PathHandwerk As String = String.Empty
    Public sGruppe As String = String.Empty
    Public sAction As String = String.Empty
    Public DaysToDeleteErrorFiles As Integer = 7


    Public Sub New()
        Call Start()
    End Sub
    Private Function Start() As Boolean
        Dim ret As Boolean = False
        Try
            Dim retsub As Boolean = False
            ' Read Command Line
            retsub = Start_Read_CommandLine()
            If retsub Then retsub = Start_Read_FileArgs()
            ret = retsub
        Catch ex As Exception
            msgError(ex)
        End Try
        Return ret
    End Function
    Private Function Start_Read_CommandLine() As Boolean
        Dim RetVal As Boolean = False
        Try
            ' Each argument overwrites the one before it, so only the last command-line argument
            ' is kept; with no arguments the name stays empty.
            For Each sFile In My.Application.CommandLineArgs
                FileName_Request = sFile
            Next
            If FileName_Request = "" Then
                ' kein Commandline=> Exit
            Else
                ' Replace substitutes every occurrence, including any in the directory part, so
                ' "C:\x\Request01.txt" becomes "C:\x\Response01.txt".
                FileName_Response = Replace(FileName_Request, "Request", "Response")
                RetVal = True
            End If
        Catch ex As Exception
            msgError(ex)
        End Try

        Return RetVal
    End Function

    Private Function Start_Read_FileArgs() As Boolean
        Dim ret As Boolean = False
        Try

            'Request-File lesen/interpretieren
            Dim s As String = File_ReadAllText(FileName_Request)
            FileArgs = Split(s, "|")

            ' Debug mode is chosen by the request file name itself, after the file's text has
            ' already been read and split, and it uses fixed paths instead of the fields.
            If FileName_Request = "Debug" Then
                PathTemp = "d:\pns2000\temp\"
                PathHandwerk = "d:\pns2000\handwerk\"
                sGruppe = "Debug"
                sAction = ""
                DebugModus = True
            Else
                ' A file with fewer than four fields throws here. The Catch reports it, and the
                ' function returns False with whatever fields were already set.
                PathTemp = FileArgs(0)
                PathHandwerk = FileArgs(1)
                sGruppe = FileArgs(2)
                sAction = FileArgs(3)
            End If

            ' Len gives an Integer that counts as True when nonzero, so success needs a non-empty
            ' action; in debug mode sAction is empty and the function returns False.
            If Len(sAction) Then ret = True

        Catch ex As Exception
            msgError(ex)
        End Try
        Return ret
    End Function


    Public Function Read_Weitere() As Boolean
        Dim ret As Boolean = False
        Try
            Dim retsub As Boolean = False
            cIniFile = New IniFile(PathHandwerk & "hw2000.ini")

            If cIniFile.ReadOK Then retsub = True

            '#59
            dbBestell = New DB("Bestell")
            dbHWINI = New DB("HWINI")
            dbDaten = New DB("Daten")

            ' The three DB objects above are created whether or not the ini file was read. Without
            ' a readable file the option and default readers are skipped and False is returned;
            ' otherwise the result is that of Read_All_4_Stdrdwerte.
            If (retsub) Then

                retsub = Read_All_3_Optionen()
                ret = Read_All_4_Stdrdwerte()


            End If

        Catch ex As Exception
            msgError(ex)
        End Try
        Return ret
    End Function
    Private Function Read_All_2_hw2000_INI() As Boolean
        Dim RetVal As Boolean = False

        Try
            Dim Pfad As String = PathHandwerk & "hw2000.ini"
            cIniFile = New IniFile(Pfad)
            RetVal = cIniFile.ReadOK

        Catch ex As Exception
            msgError(ex)
        End Try

        Return RetVal
    End Function

    Public Function Read_All_3_Optionen() As Boolean
        Dim RetVal As Boolean = False

        Try

            RetVal = True
        Catch ex As Exception
            msgError(ex)
        End Try

        Return RetVal
    End Function

    Private Function Read_All_4_Stdrdwerte() As Boolean
        Dim RetVal As Boolean = False

        Try

            RetVal = True
        Catch ex As Exception
            msgError(ex)
        End Try
        Return RetVal
    End Function

    Private Function Read_All_5_DBWerte() As Boolean
        Dim RetVal As Boolean = False

        Try

            RetVal = True
        Catch ex As Exception
            msgError(ex)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns the Wert of the Tab_INI entry for this group and variable, or an empty string when
    ''' there is no match; exceptions are swallowed without calling msgError.
    ''' </summary>
    Private Function GetTabINI(ByVal sGrp As String, ByVal sVar As String) As String
        Dim RetVal As String = ""
        Try
            Dim o As New Tab_INI(sGrp, sVar)
            If o.NoMatch = False Then RetVal = o.Wert
        Catch
        End Try
        Return RetVal
    End Function
    Private Function GetOpt_MitarbeiterNr() As Integer
        Dim RetVal As Integer = 0
        Try
            Dim s As String = GetTabINI("Optionen", "MitarbeiterNr")
            ' A missing entry hands an empty string to c_int, and any exception leaves the result
            ' at 0.
            RetVal = c_int(s)
        Catch
        End Try
        Return RetVal
    End Function

    Private Function GetStdwert(ByVal sFld) As String
        Dim RetVal As String = ""
        Try
            Dim o As New Tab_Stdrdwerte(sFld)
            If o.NoMatch = False Then RetVal = o.Wert
        Catch
        End Try
        Return RetVal
    End Function

End Class
