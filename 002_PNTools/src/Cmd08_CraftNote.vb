''' <summary>Craftnote group: Cmd00_Start only creates it and answers every action as not supported.</summary>
Public Class Cmd08_CraftNote
End Class
