''' <summary>
''' Holds the settings for one run, filled in from the command line and a request file as soon as an
''' instance is created. The constructor runs Start, which takes the request file name from the
''' command line, derives the response file name, then reads the request file and splits it into the
''' temp path, the Handwerk path, the group and the action. Read_Weitere must be called afterwards,
''' because it opens hw2000.ini under PathHandwerk and so needs that path to be set already. Errors
''' are caught inside each step, so fields that were not reached keep their defaults.
''' </summary>
Public Class Einst

    '|Inhalt      : Einstellungen für clsPNTools

    Public Property DebugModus As Boolean = False
    Public ReadOnly Property Version = c_left(Application.ProductVersion, 3)

    Public logAktion As String
    Public logTabelle As String = ""
    Public logKey As String = ""
    Public logMitarbNr As Integer = 0


    ' Dateinamen in FTR-from FTR-to Richtung
    Public FileName_Request As String = String.Empty
    Public FileName_Response As String = String.Empty
    ''' <summary>
    ''' Fields of the request file split on "|", where index 0 is a base path, 1 the Handwerk path,
    ''' 2 the group and 3 the action.
    ''' </summary>
    Public FileArgs As String()                 'Parameter des StartCmds

    Public PathTemp As String = String.Empty
    Public PathHandwerk As String = String.Empty
    Public sGruppe As String = String.Empty
    Public sAction As String = String.Empty

    Public DaysToDeleteErrorFiles As Integer = 7

    Public Sub New()
        Start()
    End Sub


    ''' <summary>Start</summary>
    ''' <returns>Boolean</returns>
    Private Function Start() As Boolean
        Start = False
        Try

            Dim b As Boolean = False
            ' Reading the request file needs FileName_Request, so it runs only when the command
            ' line gave a name; the Boolean result is discarded by New.
            b = Start_Read_CommandLine()
            If b Then b = Start_Read_FileArgs()

            Return b

        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    ''' <summary>Read_CommandLine</summary>
    ''' <returns>Boolean</returns>
    Private Function Start_Read_CommandLine() As Boolean
        Start_Read_CommandLine = False
        Try

            ' Each argument overwrites the previous one, so only the last argument counts, and
            ' with no arguments the name stays empty.
            For Each sArg As String In My.Application.CommandLineArgs
                FileName_Request = sArg
            Next

            If FileName_Request = "" Then
            Else
                ' Replace changes every occurrence, so "C:\x\PNTool_Request.txt" becomes
                ' "C:\x\PNTool_Response.txt", and a directory part containing "Request" would also
                ' be altered.
                FileName_Response = Replace(FileName_Request, "Request", "Response")

                Start_Read_CommandLine = True
            End If

        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    ''' <summary>Read_FileArgs</summary>
    ''' <returns>Boolean</returns>
    Private Function Start_Read_FileArgs() As Boolean
        Start_Read_FileArgs = False
        Try
            ' Any exception, such as a missing file, is swallowed without a message, and the
            ' result stays False.
            Dim sRequest As String = File_ReadAllText(FileName_Request)
            Start_Read_FileArgs = Start_Read_FileArgsU(sRequest)

        Catch ex As Exception
        End Try
    End Function
    ''' <param name="sRequest">Inhalt der Request-Datei</param>
    ''' <returns>Boolean</returns>
    Public Function Start_Read_FileArgsU(sRequest As String, Optional bTest As Boolean = False) As Boolean

        Start_Read_FileArgsU = False
        Try
            ' Given "C:\pn\|C:\hw\|G1|Run", PathTemp becomes "C:\pn\Temp\" and sAction becomes
            ' "Run"; with fewer than four fields the indexing throws, the exception is swallowed,
            ' and fields assigned before that point keep their new values.
            FileArgs = Split(sRequest, "|")

            If FileName_Request = "Debug" Then
                If bTest Then
                    'cBatch-FileName_Request geht verloren, ersetzen
                    cEinst.FileName_Request = cEinst.PathTemp & "PNTool_Temp_Request.txt"
                    cEinst.FileName_Response = cEinst.PathTemp & "PNTool_Temp_Response.txt"

                    PathTemp = FileArgs(0) & "Temp\"
                    PathHandwerk = FileArgs(1)
                    sGruppe = FileArgs(2)
                    sAction = FileArgs(3)
                Else
                    ' Without bTest the paths are fixed and the action is empty, so the function
                    ' returns False even though DebugModus is set.
                    PathTemp = "d:\pns2000\temp\"
                    PathHandwerk = "d:\pns2000\handwerk\"
                    sGruppe = "Debug"
                    sAction = ""
                End If
                DebugModus = True
            Else
                PathTemp = FileArgs(0) & "Temp\"
                PathHandwerk = FileArgs(1)
                sGruppe = FileArgs(2)
                sAction = FileArgs(3)

            End If

            ' A nonzero length converts to True, so an empty action gives False.
            If Len(sAction) Then Start_Read_FileArgsU = True

        Catch ex As Exception
        End Try
    End Function


    ''' <summary>Read_Weitere</summary>
    ''' <returns>Boolean</returns>
    Public Function Read_Weitere() As Boolean
        Read_Weitere = False
        Try

            Dim bGo As Boolean = False
            '$$hw2000.ini====================================================================================
            cIniFile = New IniFile(Me.PathHandwerk & "hw2000.ini")
            If cIniFile.ReadOK Then bGo = True
            If bGo Then
                Read_All_3_Optionen()

                Read_Weitere = Read_All_4_Stdrdwerte()

            End If

        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    Private Function Read_All_2_hw2000_INI() As Boolean
        Read_All_2_hw2000_INI = False
        Try
            Dim sFileName As String = Me.PathHandwerk & "hw2000.ini"
            cIniFile = New IniFile(sFileName)

            ' Success here depends only on whether the ini file under PathHandwerk could be read.
            Read_All_2_hw2000_INI = cIniFile.ReadOK

        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    Public Function Read_All_3_Optionen() As Boolean
        Read_All_3_Optionen = False
        Try

            Read_All_3_Optionen = True

        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    Private Function Read_All_4_Stdrdwerte() As Boolean
        Read_All_4_Stdrdwerte = False
        Try


            Read_All_4_Stdrdwerte = True

        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    Private Function Read_All_5_DBWerte() As Boolean

        Read_All_5_DBWerte = False

        Try

            Read_All_5_DBWerte = True

        Catch ex As Exception
            msgError(ex)
        End Try
    End Function

End Class
