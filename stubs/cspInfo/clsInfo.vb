' Stand-in for cspInfo.dll, another program's module that can't be had here. clsInfo takes the
' connection as DllRef hands it; DirectStart runs one query through it and prints one line.
Public Class clsInfo

    Private ReadOnly Con As Object

    Public Sub New(ByVal Con As Object)
        Me.Con = Con
    End Sub

    Public Sub DirectStart(ByVal user As Object, ByVal comName As String)
        Dim Answer As String = "no connection"
        If Con IsNot Nothing Then
            Dim Command As Object = Con.CreateCommand()
            Command.CommandText = "SELECT CURRENT_USER()"
            Answer = Command.ExecuteScalar()
        End If
        Console.WriteLine("DirectStart {0} {1}{2}{3}{4}{5} on {6}: {7}",
                          user.ID, user.aInsert, user.aDelete, user.aSelect, user.aUpdate, user.All, comName, Answer)
    End Sub

End Class
