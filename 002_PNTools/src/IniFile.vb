' Loads program settings from a Windows INI file through the kernel32 private-profile functions
' and turns them into database connection strings. The constructor stores the file path and calls
' ReadAll only when that file exists. ReadAll reads the System section first. It then fills either
' the SQLServer credentials through Read_All_Mysql or the Access database folders, and sets
' ReadOK. GetConnStrAccess and GetConnStrMySQL only combine the public fields that ReadAll filled,
' so they give incomplete strings if reading was skipped. Every helper uses the file named by
' FileHw2000INI, which Save can redirect to a copy.
Imports System.IO

Public Class IniFile
    Public Property ReadOK As Boolean = False
    Public Datenpfad As String = String.Empty
    Public ProgrammPfad As String = String.Empty
    Public PathAdressenMDB As String = String.Empty
    Public PathBestellMDB As String = String.Empty
    Public Property FileHw2000INI As String

    Public DBEngineVersion As String = ""

    Public SQLServerAktiviert As Boolean = False
    Public Server As String = String.Empty
    Public User As String = String.Empty
    Public PW As String = String.Empty
    Public Port As String = String.Empty

    Protected Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpSchlüsselName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Protected Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Aliased to the same export as WritePrivateProfileString. Passing 0 for key and value sends
    ''' null pointers, which makes the API delete the whole section.
    ''' </summary>
    Protected Declare Ansi Function DeletePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal Section As String, ByVal NoKey As Integer, ByVal NoSetting As Integer, ByVal FileName As String) As Integer

    Sub New(ByVal sFileHw2000ini As String)
        Try
            Me.FileHw2000INI = sFileHw2000ini

            If File.Exists(Me.FileHw2000INI) _
                Then Me.ReadAll()

        Catch ex As Exception
            Call msgError(ex)
        End Try
    End Sub

    Function ReadValue(ByVal Section As String, ByVal Key As String, Optional ByVal DefaultValue As String = "", _
Optional ByVal BufferSize As Integer = 1024) As String

        Dim Value As String = "", Buffer As String, Size As Integer

        Try
            ' The API copies into this space-filled buffer and returns the count of characters
            ' written, without the terminating null, and Left keeps just those. For example, a
            ' stored value D:\Daten\ gives Size 9. A missing key copies DefaultValue instead, so
            ' with "" Size is 0. Values longer than BufferSize minus one are cut short.
            Buffer = Space(BufferSize)
            Size = GetPrivateProfileString(Section, Key, DefaultValue, Buffer, BufferSize, Me.FileHw2000INI)
            Value = Left(Buffer, Size)

        Catch ex As Exception
            Call msgError(ex)
        End Try

        Return Value
    End Function

    Private Function WriteValue(ByVal Section As String, ByVal Key As String, ByVal Value As String) As Boolean
        Dim Result As Integer, Succ As Boolean = False

        Try
            Result = WritePrivateProfileString(Section, Key, Value, Me.FileHw2000INI)
            ' The API returns zero on failure, so any nonzero result counts as success.
            Succ = (Result <> 0)

        Catch ex As Exception
            Call msgError(ex)
        End Try

        Return Succ
    End Function

    Private Function RemoveKey(ByVal Section As String, ByVal Key As String) As Boolean
        Dim Result As Integer, Succ As Boolean = False

        Try
            ' A null string pointer as the value makes the API remove the key instead of writing
            ' it.
            Result = WritePrivateProfileString(Section, Key, vbNullString, Me.FileHw2000INI)
            Succ = (Result <> 0)

        Catch ex As Exception
            Call msgError(ex)
        End Try

        Return Succ
    End Function

    Private Function RemoveSection(ByVal Section As String) As Boolean
        Dim Result As Integer, Succ As Boolean = False

        Try
            Result = DeletePrivateProfileSection(Section, 0, 0, Me.FileHw2000INI)
            Succ = (Result <> 0)
        Catch ex As Exception
            Call msgError(ex)
        End Try

        Return Succ
    End Function

    Private Function Save(ByVal TargetPath As String, Optional JustCopy As Boolean = False) As Boolean
        Dim Succ As Boolean = False
        Try
            ' File.Copy without overwrite throws when TargetPath already exists; msgError then
            ' runs and False is returned. Unless JustCopy is set, later reads and writes go to the
            ' copy.
            File.Copy(Me.FileHw2000INI, TargetPath)

            If File.Exists(TargetPath) _
                Then

                If Not JustCopy _
                    Then Me.FileHw2000INI = TargetPath

                Succ = True
            End If
        Catch ex As Exception
            Call msgError(ex)
        End Try

        Return Succ
    End Function

    Private Function Delete() As Boolean
        Dim Succ As Boolean = False

        Try
            ' Paths of zero or one character are skipped. The result is also True when the file
            ' was already absent, since success is judged only by its absence afterwards.
            If Len(Me.FileHw2000INI) > 1 Then
                If File.Exists(Me.FileHw2000INI) _
                    Then File.Delete(Me.FileHw2000INI)
                Succ = Not File.Exists(Me.FileHw2000INI)
            End If
        Catch ex As Exception
            Call msgError(ex)
        End Try

        Return Succ
    End Function

    Sub ReadAll()
        Me.ReadOK = False

        Try
            ' The SQLServer flag is read first because it decides which branch fills the database
            ' settings. ReadOK is reset above, so an exception leaves it False.
            Me.SQLServerAktiviert = c_bool(ReadValue("SQLServer", "Aktiviert", "", 1024))
            Me.ProgrammPfad = ReadValue("System", "ProgrammPfad", "", 1024)
            Me.Datenpfad = ReadValue("System", "DatenPfad", "", 1024)

            If Me.SQLServerAktiviert Then
                Me.ReadOK = Me.Read_All_Mysql()
            Else
                Me.PathAdressenMDB = ReadValue("Datenbanken", "Adressen.MDB", "", 1024)
                ' An empty entry falls back to the data folder. GetConnStrAccess appends the file
                ' name directly, so these folder values need a trailing separator.
                If c_len(Me.PathAdressenMDB) = 0 _
                    Then Me.PathAdressenMDB = Me.Datenpfad

                Me.PathBestellMDB = ReadValue("Datenbanken", "Bestell.MDB", "", 1024)
                If c_len(Me.PathBestellMDB) = 0 _
                    Then Me.PathBestellMDB = Me.Datenpfad

                Me.ReadOK = True
            End If

            Me.DBEngineVersion = ReadValue("System", "DBEngineVersion", "", 1024)
            ' Any value other than 36, including a missing entry, is normalised to 120.
            If Me.DBEngineVersion = "36" Then
                '.billpcb damit erzeugt
            Else
                '.bill damit erzeugt
                Me.DBEngineVersion = "120"
            End If

        Catch ex As Exception
            Call msgError(ex)
        End Try
    End Sub

    Private Function Read_All_Mysql() As Boolean
        Dim Succ As Boolean = False

        Try
            Me.Server = ReadValue("SQLServer", "Server", "", 1024)
            Me.Port = ReadValue("SQLServer", "Port", "", 1024)
            Me.User = ReadValue("SQLServer", "User", "", 1024)
            Me.PW = str_Entschluesseln(ReadValue("SQLServer", "PWD", "", 1024), "SQLServer_PWD")

            ' If the decrypted PWD entry comes back empty, the plain PASSWORD key is used instead.
            If Len(Me.PW) = 0 _
                Then Me.PW = ReadValue("SQLServer", "PASSWORD", "", 1024)

            ' All four values are required. Otherwise the user is told and False leaves ReadOK
            ' unset.
            If (Me.Server = "") Or (Me.Port = "") Or (Me.User = "") Or (Me.PW = "") Then
                MsgBox("Bitte überprüfen Sie die MySQL-Einstellungen in der hw2000.ini " _
                     & "(diese sind aktiviert und nicht vollständig!)")

            Else
                Succ = True
            End If
        Catch ex As Exception
            Call msgError(ex)
        End Try

        Return Succ
    End Function

    Function GetConnStrAccess(ByVal sDatabase As String) As String
        Dim connstr As String = "", sTarget As String

        Try
            sTarget = String.Empty

            ' The name is matched case-insensitively but appended with its original casing. An
            ' unknown name leaves sTarget empty, so Data Source is the bare file name. For
            ' example, PathBestellMDB D:\Daten\ with Bestell.mdb gives Data
            ' Source=D:\Daten\Bestell.mdb.
            Select Case sDatabase.ToLower
                Case "hwini.mdb"
                    sTarget = Me.ProgrammPfad
                Case "adressen.mdb"
                    sTarget = Me.PathAdressenMDB
                Case "bestell.mdb"
                    sTarget = Me.PathBestellMDB
            End Select

            connstr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sTarget & sDatabase
        Catch ex As Exception
            Call msgError(ex)
        End Try

        Return connstr
    End Function

    Function GetConnStrMySQL(ByVal sDatabase As String) As String
        Dim connstr As String = ""

        Try
            ' Server, User, PW and Port are filled only by Read_All_Mysql, so without an enabled
            ' SQLServer section these parts stay empty.
            connstr = "server=" & Me.Server & ";" & _
                      "user=" & Me.User & ";" & _
                      "pwd=" & Me.PW & ";" & _
                      "database=" & sDatabase & ";" & _
                      "port=" & Me.Port & ";"
        Catch ex As Exception
            Call msgError(ex)
        End Try

        Return connstr
    End Function

End Class
