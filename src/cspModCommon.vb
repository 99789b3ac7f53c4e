Namespace Global.cspModCommon

    ''' <summary>
    ''' The client settings that the start-up reads from SuClient.ini.
    ''' </summary>
    Public Structure WSRECType
        Public UserDir As String
        Public DBDir As String
        Public DBEtc As String
        Public Setup248 As String
    End Structure

    Public Module modCommon

        ''' <summary>
        ''' The folder that DllRef loads its DLLs from.
        ''' </summary>
        Public BasePath As String
        Public WSREC As WSRECType

        ''' <summary>
        ''' Shows a message box; Kind 1 is a warning, any other an information.
        ''' </summary>
        Public Function Msg(ByVal Text As String, ByVal Buttons As MessageBoxButtons, ByVal Kind As Integer, ByVal Title As String) As DialogResult
            Return MessageBox.Show(Text, Title, Buttons, If(Kind = 1, MessageBoxIcon.Warning, MessageBoxIcon.Information))
        End Function

        ''' <summary>
        ''' The Index-th piece of an API string split at its null characters.
        ''' </summary>
        Public Function GetStr(ByVal Text As String, ByVal Index As Integer) As String
            Return Split(Text, vbNullChar)(Index)
        End Function

        ''' <summary>
        ''' Loads DllName from BasePath and creates its class ClassName with the connection, for
        ''' late-bound calls.
        ''' </summary>
        Public Function DllRef(ByVal DllName As String, ByVal ClassName As String, ByVal Con As Object) As Object
            Dim Asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(IO.Path.Combine(BasePath, DllName))
            Dim ClassType As Type = Asm.GetType(IO.Path.GetFileNameWithoutExtension(DllName) & "." & ClassName, True)
            Return Activator.CreateInstance(ClassType, New Object() {Con})
        End Function

    End Module

    ''' <summary>
    ''' A Windows shortcut file, made through the Windows Script Host's WScript.Shell.
    ''' </summary>
    Public Class ShortcutController
        Implements IDisposable

        Private Shortcut As Object

        Public Property Description As String
        Public Property Hotkey As String
        Public Property TargetPath As String
        Public Property WorkingDirectory As String
        Public Property Arguments As String

        Public Sub New(ByVal LnkPath As String)
            Shortcut = CreateObject("WScript.Shell").CreateShortcut(LnkPath)
        End Sub

        Public Sub Save()
            Shortcut.Description = Description
            Shortcut.Hotkey = Hotkey
            Shortcut.TargetPath = TargetPath
            Shortcut.WorkingDirectory = WorkingDirectory
            Shortcut.Arguments = Arguments
            Shortcut.Save()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Shortcut = Nothing
        End Sub

    End Class

End Namespace
