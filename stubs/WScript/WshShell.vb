' Stand-in for the Windows Script Host (WScript.Shell, COM), which can't be had here.
' CreateShortcut returns a shortcut whose Save writes its values to the file as "name=value" lines.
<System.Runtime.InteropServices.ProgId("WScript.Shell")>
Public Class WshShell

    Public Function CreateShortcut(ByVal PathLink As String) As WshShortcut
        Return New WshShortcut(PathLink)
    End Function

End Class

Public Class WshShortcut

    Private ReadOnly PathLink As String

    Public Property Description As String
    Public Property Hotkey As String
    Public Property TargetPath As String
    Public Property WorkingDirectory As String
    Public Property Arguments As String

    Friend Sub New(ByVal PathLink As String)
        Me.PathLink = PathLink
    End Sub

    Public Sub Save()
        IO.File.WriteAllLines(PathLink, {"TargetPath=" & TargetPath, "Arguments=" & Arguments,
            "WorkingDirectory=" & WorkingDirectory, "Description=" & Description, "Hotkey=" & Hotkey})
    End Sub

End Class
