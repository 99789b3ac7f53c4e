Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit

' installing() changes the effective uid of the whole process, so no test runs beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class InstallingTests

    Private Declare Function seteuid Lib "libc" (ByVal euid As Integer) As Integer
    Private Declare Function chmod Lib "libc" (ByVal path As String, ByVal mode As Integer) As Integer
    Private Const RunKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"
    Private Const Nobody As Integer = 65534

    ''' <summary>
    ''' Under Mono, root is an administrator and the identity follows the effective uid. HKLM is kept
    ''' in MONO_REGISTRY_PATH and HKCU in the registry's user store, both set here before the
    ''' registry's first use; as on Windows, only an administrator (root) may write HKLM.
    ''' </summary>
    <Fact>
    Public Sub InstallingRegistersTheExePathForNonAdministratorsOnly()
        Dim Store As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "registry")
        If Directory.Exists(Store) Then Directory.Delete(Store, True)
        Directory.CreateDirectory(Path.Combine(Store, "machine"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Store, "machine"))
        GetType(Registry).Assembly.GetType("Microsoft.Win32.KeyHandler").GetField("user_store",
            BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Store)
        Dim Form As New frmInfoDirectStart()

        Form.installing()
        Assert.Null(Registry.CurrentUser.OpenSubKey(RunKey))
        chmod(Path.Combine(Store, "CurrentUser"), &O777)

        Assert.Equal(0, seteuid(Nobody))
        Try
            Form.installing()
        Finally
            seteuid(0)
        End Try
        Assert.Equal(System.Windows.Forms.Application.StartupPath & "\cspInfoDirectStart.exe",
                     Registry.CurrentUser.OpenSubKey(RunKey).GetValue("DirectStart"))
    End Sub

End Class
