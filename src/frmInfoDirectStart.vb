' On load, reads the server address, driver choice and port from SuClient.ini in the startup
' folder. It opens a MySQL connection through either ODBC or the MySQL client library and stores
' it in the shared Con field. It then puts a shortcut to the executable in the user's Startup
' folder. Finally it passes a fixed user record and the machine name to DirectStart on the object
' that DllRef returns for cspInfo.dll, so the connection must be opened before that call.
Option Strict Off
Option Explicit On

Imports System.Data.Odbc
Imports MySql.Data.MySqlClient
Imports cspModCommon

Imports System.Security.Principal

Public Class frmInfoDirectStart
    Inherits System.Windows.Forms.Form

    Friend Declare Function GetInputState Lib "user32" () As Integer
    ''' <summary>
    ''' Win32 INI reader; nSize caps how many characters are copied into the pre-sized
    ''' StringBuilder.
    ''' </summary>
    Friend Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String,
                                                                     ByVal lpKeyName As String,
                                                                     ByVal lpDefault As String,
                                                                     ByVal lpReturnedString As System.Text.StringBuilder,
                                                                     ByVal nSize As Int32,
                                                                     ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' Typed Object so it can hold either an OdbcConnection or a MySqlConnection; with Option
    ''' Strict Off, calls on it are resolved at run time.
    ''' </summary>
    Friend Con As Object

    '운영서버 MySQL Data
    Friend Const DBPass As String = "DB_PASSWORD_PLACEHOLDER"
    Friend Const EnKey As String = "ENCRYPTION_KEY_PLACEHOLDER"

#Region "Shortcut to Startup"

    ''' <summary>
    ''' Builds a path such as ...\Startup\cspInfoDirectStart.lnk in the current user's Startup
    ''' folder, whose shortcuts Windows launches at logon.
    ''' </summary>
    Private ReadOnly Property GetLnkPath() As String
        Get
            Dim StartupPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Startup)
            Return String.Format("{0}\cspInfoDirectStart.lnk", StartupPath)
        End Get
    End Property

    ''' <summary>
    ''' Runs on every load; the target is a fixed folder rather than the running executable's own
    ''' folder.
    ''' </summary>
    Private Sub CreateShortcut()
        With New cspModCommon.ShortcutController(GetLnkPath)
            .Description = ""
            .Hotkey = ""
            .TargetPath = "c:\talnetro\bin\cspInfoDirectStart.exe"
            .WorkingDirectory = "c:\talnetro\bin"
            .Arguments = ""

            .Save()
            .Dispose()
        End With
    End Sub

#End Region

    ''' <summary>
    ''' Reads KeyName from section "0002" of SuClient.ini in the startup folder; a missing key
    ''' yields the default " ", which trims to empty for the callers' checks, and values past 80
    ''' characters are cut off.
    ''' </summary>
    Friend Function SuClientReadToString(ByVal KeyName As String, ByVal iniPath As String) As String
        Dim lpReturnedString As New System.Text.StringBuilder(80)

        Dim EffPath As String
        EffPath = System.Windows.Forms.Application.StartupPath & "\" & "SuClient.ini"

        GetPrivateProfileString("0002", KeyName, " ", lpReturnedString, lpReturnedString.Capacity, EffPath)
        Return RTrim(GetStr(lpReturnedString.ToString, 0))
    End Function

    Public Sub installing()
        Dim identity As WindowsIdentity
        Dim principal As WindowsPrincipal
        identity = WindowsIdentity.GetCurrent()
        principal = New WindowsPrincipal(identity)

        ' Applies only to non-administrators on Windows versions with major number 6 or above; the
        ' per-user Run key starts the program at logon without elevation.
        If principal.IsInRole(WindowsBuiltInRole.Administrator) = False And Environment.OSVersion.Version.Major >= 6 Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "DirectStart",
                                          System.Windows.Forms.Application.StartupPath & "\cspInfoDirectStart.exe")
        End If
    End Sub

    Private Sub frmInfoDirectStart_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        BasePath = System.Windows.Forms.Application.StartupPath
        Dim EffPath As String

        EffPath = System.Windows.Forms.Application.StartupPath & "\" & "SuClient.ini"

        WSREC.UserDir = SuClientReadToString("02", EffPath) 'SuClient.ini

        ' An empty server only produces a message; loading continues and the connection is still
        ' attempted.
        If Trim(WSREC.UserDir) = "" Then
            Msg("Client Setup 데이터베이스 IP를 확인하세요.", MessageBoxButtons.OK, 1, "")
        End If

        WSREC.DBDir = SuClientReadToString("04", EffPath)

        If Trim(WSREC.DBDir) = "" Then
            WSREC.DBDir = "cs2002"
        End If

        WSREC.DBEtc = SuClientReadToString("05", EffPath)

        WSREC.Setup248 = SuClientReadToString("106", EffPath)
        ' Port fallback when key 106 is empty: key 05 equal to "3" gives 3306, anything else such
        ' as "4" gives 3106; this comparison is untrimmed, unlike the one in DBCONLOAD.
        If Trim(WSREC.Setup248) = "" Then
            If WSREC.DBEtc = "3" Then
                WSREC.Setup248 = "3306"
            Else
                WSREC.Setup248 = "3106"
            End If
        End If

        ' Con is passed ByRef and replaced with the newly opened connection.
        DBCONLOAD(WSREC.DBEtc, Con, WSREC.UserDir, WSREC.Setup248, "csuser", DBPass)

        CreateShortcut()

        ' Fixed user ID "z" with every permission flag set to "1".
        Dim user As cspVarSetup.clsVarSetup.userRecord
        With user
            .ID = "z"
            .aInsert = "1"
            .aDelete = "1"
            .aSelect = "1"
            .aUpdate = "1"
            .All = "1"
        End With

        Dim comName As String = My.Computer.Name
        With DllRef("cspInfo.dll", "clsInfo", Con)
            Call .DirectStart(user, comName)
        End With

    End Sub

    ''' <summary>
    ''' Builds the connection string by concatenating the values, then opens it; if Open fails, the
    ''' exception goes back to the Load handler.
    ''' </summary>
    Public Sub DBCONLOAD(ByVal DBEtc As String, ByRef Connection As Object, ByVal Server As String, ByVal Port As String,
                          ByVal UID As String, ByVal PWD As String)

        Dim ConStr As String

        Select Case Trim(DBEtc)
            Case "3"
                Connection = New OdbcConnection
                ' Driver "3" uses the ODBC 3.51 driver with the given OPTION flags.
                ConStr = "DRIVER={MySQL ODBC 3.51 Driver};"
                ConStr = ConStr & "SERVER=" & Server & ";"
                ConStr = ConStr & "PORT=" & Port & ";"
                ConStr = ConStr & "UID=" & UID & ";"
                ConStr = ConStr & "PWD=" & PWD & ";"
                ConStr = ConStr & "OPTION=16427"
                Connection.ConnectionString = ConStr
                Connection.Open()

            Case "4"
                Connection = New MySqlConnection
                ConStr = "SERVER=" & Server & ";"
                ConStr = ConStr & "PORT=" & Port & ";"
                ConStr = ConStr & "UID=" & UID & ";"
                ConStr = ConStr & "PWD=" & PWD & ";"
                ' Lets SQL sent through this connection use @ user variables.
                ConStr = ConStr & "ALLOW USER VARIABLES=TRUE;"
                Connection.ConnectionString = ConStr
                Connection.Open()

            Case Else
                ' Any other driver value leaves Connection as it was passed in, and nothing is
                ' opened.
                Exit Sub
        End Select
    End Sub

End Class
