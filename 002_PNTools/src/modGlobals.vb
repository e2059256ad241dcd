' Holds state shared across the whole application: progress-bar and debug values, the logging,
' settings and ini-file singletons, and one DB handle per database group. modDB.DB_Check_Init
' creates each DB handle on first request.
Imports PN_Tools.sev
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module modGlobals

    ''' <summary>
    ''' These are declared without As, so they are Object and accept any value.
    ''' </summary>
    Public ProBar1_Text
    Public ProBar1_Max
    Public ProBar1_Value

    Public Debug_InfoText

    '========================================================================================

    Public cWSLog As Ws_Log

    '============================================ SINGLETON =================================
    Public cEinst As Einst
    ''' <summary>
    ''' modDB reads every connection string from this object, so it must be assigned before any
    ''' connection helper runs; otherwise those helpers fail into msgError.
    ''' </summary>
    Public cIniFile As IniFile

    '--------------- allgemeine Strukturtabelle ---------------------------------------
    Public dbStruktur As DB

    '--------------- Adressenstruktur ---------------------------------------
    Public dbAdressen As DB

    '--------------- Haustechnik - Infos ---------------------------------------
    Public dbHWINI As DB

    '--------------- Bestelldaten ---------------------------------------
    Public dbBestell As DB

    '--------------- Darlehensdaten ---------------------------------------
    Public dbDaten As DB

    '--------------- Set ---------------------------------------
    Public dbSet As DB


    '--------------- Material ---------------------------------------
    Public dbMaterial As DB


    '--------------- Briefe ---------------------------------------
    Public dbBriefe As DB


    Public dNextLongIntevall As Date

    ''' <summary>
    ''' These integers match the values of the Newtonsoft.Json JsonToken enumeration, from None
    ''' through Bytes.
    ''' </summary>
    Public Const JSON_NONE As Integer = 0
    Public Const JSON_START_OBJECT As Integer = 1
    Public Const JSON_START_ARRAY As Integer = 2
    Public Const JSON_START_CONSTRUCTOR As Integer = 3
    Public Const JSON_PROPERTY_NAME As Integer = 4
    Public Const JSON_COMMENT As Integer = 5
    Public Const JSON_RAW As Integer = 6
    Public Const JSON_INTEGER As Integer = 7
    Public Const JSON_FLOAT As Integer = 8
    Public Const JSON_STRING As Integer = 9
    Public Const JSON_BOOLEAN As Integer = 10
    Public Const JSON_NULL As Integer = 11
    Public Const JSON_UNDEFINED As Integer = 12
    Public Const JSON_END_OBJECT As Integer = 13
    Public Const JSON_END_ARRAY As Integer = 14
    Public Const JSON_END_CONSTRUCTOR As Integer = 15
    Public Const JSON_DATE As Integer = 16
    Public Const JSON_BYTES As Integer = 17

    ''' <summary>
    ''' Declared without As, so it is an Object holding a boxed Date.
    ''' </summary>
    Public NULL_DATE = New Date(1900, 1, 1)


    '===============================================================

End Module
