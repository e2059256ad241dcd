''' <summary>
''' Starts one stand-in server: "omd &lt;port&gt; &lt;datadir&gt;" or
''' "transfer &lt;port&gt; &lt;folder&gt; &lt;user&gt; &lt;password&gt;".
''' </summary>
Public Module Program
    Public Sub Main(args As String())
        Select Case If(args.Length > 0, args(0), "")
            Case "omd" : OmdServer.Run(args)
            Case "transfer" : TransferServer.Run(args)
            Case Else : Console.Error.WriteLine("usage: StubServers omd <port> <datadir> | transfer <port> <folder> <user> <password>")
        End Select
    End Sub
End Module
