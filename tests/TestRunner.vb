Imports System.Net
Imports System.Net.Sockets
Imports System.Data
Imports System.Reflection
Imports Mono.Data.Sqlite

''' <summary>
''' Runs every public shared Sub of the classes whose names end in "Tests", each on a new
''' repository and site databases, and ends with "N passed, N failed".
''' </summary>
Public Module TestRunner
    Friend Root As String
    Friend SqlPort As Integer
    Friend Const SqlLogin As String = "sweeper"
    Friend Const SqlPassword As String = "Secret1"
    Private sqlServer As Process

    <STAThread>
    Sub Main(ByVal args As String())
        Dim passed As Integer = 0
        Dim failed As Integer = 0
        Dim work As String = Path.Combine(Path.GetTempPath(), "sitesweep-tests-" & Process.GetCurrentProcess().Id)
        StartSqlServer(Path.Combine(work, "sql"))
        Dialogs.Reset()
        Try
            For Each type As Type In GetType(TestRunner).Assembly.GetTypes().Where(Function(t) t.Name.EndsWith("Tests")).OrderBy(Function(t) t.Name)
                For Each test As MethodInfo In type.GetMethods(BindingFlags.Public Or BindingFlags.Static).Where(Function(m) m.DeclaringType Is type).OrderBy(Function(m) m.MetadataToken)
                    If args.Length > 0 AndAlso Not test.Name.Contains(args(0)) Then Continue For
                    Root = Path.Combine(work, test.Name)
                    Environment.SetEnvironmentVariable("SITESWEEP_WMI_ROOT", Path.Combine(Root, "wmi"))
                    For Each database As String In Directory.GetFiles(Path.Combine(work, "sql"))
                        File.Delete(database)
                    Next
                    Try
                        test.Invoke(Nothing, Nothing)
                        passed += 1
                        Console.WriteLine("PASS " & type.Name & "." & test.Name)
                    Catch ex As TargetInvocationException
                        failed += 1
                        Console.WriteLine("FAIL " & type.Name & "." & test.Name & ": " & ex.InnerException.ToString())
                    Finally
                        Dialogs.Reset()
                        SqlClient.SqlConnection.ClearAllPools()
                        For Each form As Form In Application.OpenForms.Cast(Of Form).ToArray()
                            form.Dispose()
                        Next
                    End Try
                Next
            Next
        Finally
            sqlServer.Kill()
            Directory.Delete(work, True)
        End Try
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Environment.Exit(If(failed = 0, 0, 1))
    End Sub

    ''' <summary>The SQL Server stand-in on a free loopback port, with one SQL login.</summary>
    Private Sub StartSqlServer(ByVal data As String)
        Directory.CreateDirectory(data)
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        SqlPort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe") & """") With {.UseShellExecute = False}
        start.EnvironmentVariables("SITESWEEP_SQL_PORT") = CStr(SqlPort)
        start.EnvironmentVariables("SITESWEEP_SQL_DATA") = data
        start.EnvironmentVariables("SITESWEEP_SQL_LOGINS") = SqlLogin & ":" & SqlPassword
        sqlServer = Process.Start(start)
        WaitFor(Function()
                    Try
                        Using client As New TcpClient("localhost", SqlPort)
                            Return True
                        End Using
                    Catch ex As SocketException
                        Return False
                    End Try
                End Function, "the SQL Server stand-in to listen")
        SqlDataFolder = data
    End Sub

    Friend SqlDataFolder As String

    ' ---------- assertions ----------

    Friend Sub Check(ByVal condition As Boolean, ByVal what As String)
        If Not condition Then Throw New Exception("Expected: " & what)
    End Sub

    Friend Sub CheckContains(ByVal text As String, ByVal part As String)
        If text Is Nothing OrElse Not text.Contains(part) Then Throw New Exception("Expected """ & part & """ in:" & vbLf & text)
    End Sub

    Friend Sub CheckLacks(ByVal text As String, ByVal part As String)
        If text IsNot Nothing AndAlso text.Contains(part) Then Throw New Exception("Did not expect """ & part & """ in:" & vbLf & text)
    End Sub

    ''' <summary>Runs the message loop until the condition holds, for at most 20 seconds.</summary>
    Friend Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String)
        Dim limit As Date = Date.Now.AddSeconds(20)
        Do Until condition()
            If Date.Now > limit Then Throw New Exception("Timed out waiting for " & what)
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ' ---------- the program's windows ----------

    Friend Function Find(Of T As Control)(ByVal form As Control, ByVal name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    Friend Function Click(ByVal form As Control, ByVal name As String) As Control
        Find(Of Button)(form, name).PerformClick()
        Return form
    End Function

    Friend Function Status(ByVal main As Form) As String
        Return Find(Of TextBox)(main, "StatusBox").Text
    End Function

    ''' <summary>
    ''' Starts as the program does: the splash fades in, fills its bar and offers Ready, having
    ''' created the main window; that window is then shown for the test to use.
    ''' </summary>
    Friend Function StartMain() As MainForm
        Dim splash As New Form7
        splash.Show()
        Dim ready As Button = Find(Of Button)(splash, "btnReady")
        WaitFor(Function() ready.Visible, "Ready!")
        splash.Hide()
        Form7.mainWindow.Show()
        Application.DoEvents()
        Return Form7.mainWindow
    End Function

    ' ---------- what the tests lay out ----------

    ''' <summary>Writes one class file of the WMI stand-in's repository.</summary>
    Friend Sub WriteClass(ByVal server As String, ByVal wmiNamespace As String, ByVal className As String, ParamArray instances As String())
        Dim folder As String = Path.Combine(Root, "wmi", server, wmiNamespace.Replace("\", "/"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, className & ".txt"), String.Join("", instances.Select(Function(i) "[instance]" & vbLf & i.Replace(";", vbLf) & vbLf)))
    End Sub

    Friend Function ReadClass(ByVal server As String, ByVal wmiNamespace As String, ByVal className As String) As String
        Dim file As String = Path.Combine(Root, "wmi", server, wmiNamespace, className & ".txt")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
    End Function

    ''' <summary>
    ''' A primary site server: its provider location, its site, its site definition pointing at
    ''' the SQL Server stand-in, and its SMS_Executive service.
    ''' </summary>
    Friend Sub LayOutSiteServer(ByVal server As String, ByVal siteCode As String, Optional ByVal database As String = Nothing)
        WriteClass(server, "root/sms", "sms_providerlocation", "SiteCode=" & siteCode)
        WriteClass(server, "root/sms/site_" & siteCode, "sms_site", "ServerName=" & server & ";SiteCode=" & siteCode)
        WriteClass(server, "root/sms/site_" & siteCode, "SMS_SCI_SiteDefinition", "SiteCode=" & siteCode & ";SQLServerName=localhost," & SqlPort & If(database Is Nothing, "", ";SQLDatabaseName=" & database))
        WriteClass(server, "root/cimv2", "win32_service", "Name=SMS_Executive;State=Running")
    End Sub

    ''' <summary>Runs statements on a site database of the SQL Server stand-in, creating it.</summary>
    Friend Function RunSql(ByVal database As String, ByVal sql As String) As Object
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(SqlDataFolder, database & ".db"))
            connection.Open()
            Using command As New SqliteCommand("CREATE TABLE IF NOT EXISTS GroupMap (GroupKey int, GroupClass nvarchar(255), GroupName nvarchar(255), SpecificTableName nvarchar(255), HistoryTableName nvarchar(255));" &
                                               "CREATE TABLE IF NOT EXISTS sitesweep_procedures (name TEXT PRIMARY KEY, definition TEXT);" & sql, connection)
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    Friend Function Names(ByVal database As String) As String
        Return CStr(RunSql(database, "SELECT group_concat(name, ' ') FROM (SELECT name FROM sqlite_master WHERE name <> 'sitesweep_procedures' AND name NOT LIKE 'sqlite%' UNION ALL SELECT name FROM sitesweep_procedures ORDER BY 1)"))
    End Function

End Module

''' <summary>
''' Answers the modal windows that the program opens while a test runs: message boxes (their
''' text is kept in Messages) and the SQL login dialog.
''' </summary>
Public Class Dialogs
    Public Shared ReadOnly Messages As New List(Of String)
    ''' <summary>The button to press on the next message boxes, in turn; "OK" or "Yes" after that.</summary>
    Public Shared ReadOnly Answers As New Queue(Of String)
    ''' <summary>What to do with the login dialog; it is cancelled when this is Nothing.</summary>
    Public Shared OnLogin As Action(Of Form)
    Public Shared Logins As Integer
    Private Shared WithEvents watcher As Timer

    Public Shared Sub Reset()
        Messages.Clear()
        Answers.Clear()
        OnLogin = Nothing
        Logins = 0
        If watcher Is Nothing Then
            watcher = New Timer With {.Interval = 50}
            watcher.Start()
        End If
    End Sub

    Private Shared Sub Watch(ByVal sender As Object, ByVal e As EventArgs) Handles watcher.Tick
        For Each form As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If Not form.Visible OrElse form.IsDisposed Then Continue For
            If form.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)))
                Dim answer As String = If(Answers.Count > 0, Answers.Dequeue(), Nothing)
                For Each button As Button In form.Controls.OfType(Of Button)()
                    If answer Is Nothing OrElse button.Text.Replace("&", "") = answer Then
                        button.PerformClick()
                        Exit For
                    End If
                Next
            ElseIf TypeOf form Is Login Then
                Logins += 1
                If OnLogin Is Nothing OrElse Logins > 3 Then Click(form, "Cancel_Button") Else OnLogin(form)
            End If
        Next
    End Sub

    ''' <summary>Fills the login dialog with the stand-in's SQL login and presses OK.</summary>
    Public Shared Sub SqlLogin(ByVal login As Form)
        Find(Of CheckBox)(login, "CheckBox1").Checked = True
        Find(Of TextBox)(login, "TextBox2").Text = TestRunner.SqlLogin
        Find(Of TextBox)(login, "TextBox3").Text = SqlPassword
        Click(login, "OK_Button")
    End Sub
End Class
