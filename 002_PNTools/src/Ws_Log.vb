Namespace sev
    ''' <summary>Web service log; modGlobals only declares it (cWSLog).</summary>
    Public Class Ws_Log
    End Class
End Namespace
