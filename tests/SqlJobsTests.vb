''' <summary>Jobs 2, 3, 8, 9, 10 and 12: everything that reaches the site database.</summary>
Public Class SqlJobsTests

    ''' <summary>
    ''' Four GroupMap rows with keys 1, 2, 42 and 43. The class list is expected to leave out System
    ''' and Workstation Status, and the checks that expect 4 rows count these same rows.
    ''' </summary>
    Private Const Classes As String =
        "INSERT INTO GroupMap VALUES (1, 'System', 'System', 'System_DATA', 'System_HIST'), (2, 'Workstation Status', 'WS', 'WS_DATA', 'WS_HIST')," &
        " (42, 'MICROSOFT|DISK|1.0', 'Disk', 'Disk_DATA', 'Disk_HIST'), (43, 'SAMPLE|Widget-Info|1.0', 'Widget', 'Widget_DATA1', 'Widget_HIST1');"

    ''' <summary>
    ''' The SMS01/AB1 repository and the rows in SMS_AB1 are laid out before StartMain so the window
    ''' starts against them. The rows always go into SMS_AB1, even when database is Nothing and the
    ''' site definition carries no SQLDatabaseName.
    ''' </summary>
    Private Shared Function LayOutSite(Optional ByVal database As String = "SMS_AB1") As MainForm
        LayOutSiteServer("SMS01", "AB1", database)
        RunSql("SMS_AB1", Classes)
        Dialogs.OnLogin = AddressOf Dialogs.SqlLogin
        Return StartMain()
    End Function

    ''' <summary>
    ''' The result is the list items joined by commas, so an empty list gives "". The tests compare
    ''' it with an exact expected string.
    ''' </summary>
    Private Shared Function LoadClasses(ByVal main As MainForm, ByVal server As String) As String
        Find(Of RadioButton)(main, "rbClassSelectList").Checked = True
        Find(Of TextBox)(main, "QueryServer").Text = server
        Click(main, "SearchButton")
        Return String.Join(",", Find(Of CheckedListBox)(main, "CheckedListBox1").Items.Cast(Of String))
    End Function

    ''' <summary>
    ''' CheckBox1 selects the live run: with live True, the tests expect a confirmation message box
    ''' and real removals. With the default False, GroupMap keeps its 4 rows. Button1 is pressed
    ''' before ApplyButton, and the status box text is returned as the report.
    ''' </summary>
    Private Shared Function Proceed(ByVal main As MainForm, ByVal singleClass As Boolean, ByVal singleServer As Boolean, Optional ByVal live As Boolean = False) As String
        Find(Of RadioButton)(main, If(singleClass, "rbClassSelectSingle", "rbClassSelectList")).Checked = True
        Find(Of RadioButton)(main, If(singleServer, "rbServerSelectSingle", "rbServerSelectList")).Checked = True
        Find(Of CheckBox)(main, "CheckBox1").Checked = live
        Click(main, "Button1")
        Click(main, "ApplyButton")
        Return Status(main)
    End Function

    ''' <summary>
    ''' IndexOf gives -1 for a class that is not listed, and SetItemChecked then throws. LoadClasses
    ''' must therefore have filled the list with a database that holds the class.
    ''' </summary>
    Private Shared Sub Tick(ByVal main As MainForm, ByVal groupClass As String)
        Dim list As CheckedListBox = Find(Of CheckedListBox)(main, "CheckedListBox1")
        list.SetItemChecked(list.Items.IndexOf(groupClass), True)
    End Sub

    Public Shared Sub LoadClassesThroughTheLoginDialog()
        Dim shown As String = ""
        Dim main As MainForm = LayOutSite()
        ' Reads what the login dialog offers before filling it in with the valid login. Shown
        ' holds the label, the database box and the SQL ID box, joined by "|".
        Dialogs.OnLogin = Sub(login)
                              shown = Find(Of Label)(login, "SQLServerLabel").Text & "|" & Find(Of TextBox)(login, "TextBox1").Text & "|" & Find(Of TextBox)(login, "TextBox2").Text
                              Dialogs.SqlLogin(login)
                          End Sub
        Check(LoadClasses(main, "sms01") = "MICROSOFT|DISK|1.0,SAMPLE|Widget-Info|1.0", "the classes less System and Workstation Status")
        ' The server label comes from SQLServerName and the database from SQLDatabaseName, both
        ' written by LayOutSiteServer. With no stored settings yet, the ID box is expected to read
        ' none.
        Check(shown = "SQL Server Name:  localhost," & SqlPort & "|SMS_AB1|none", "the server, database and SQL ID in the login dialog, not " & shown)
        CheckContains(Status(main), "Class Query is complete.")
        CheckContains(ReadClass("localhost", "root/cimv2/SMSExpert", "FrameworkSettings"), "PrimaryServer=SMS01" & vbLf & "AlternateDB=SMS_AB1" & vbLf & "AlternateSQLID=sweeper" & vbLf & "UseSQLSecurity=True")
        ' The next attempts use the stored login.
        LoadClasses(main, "SMS01")
        ' Watch counts every visible Login form it meets, so 1 means the second query reused the
        ' stored login.
        Check(Dialogs.Logins = 1, "no second login dialog")
    End Sub

    Public Shared Sub LoadClassesFallbacksAndFailures()
        ' Without SQLDatabaseName the program must build the database name itself. Since the rows
        ' sit only in SMS_AB1, a non-empty list shows that "SMS_" plus the site code AB1 was used.
        Dim main As MainForm = LayOutSite(database:=Nothing)
        Check(LoadClasses(main, "SMS01") <> "", "classes from the SMS_ plus site code database")
        ' NOWHERE has no repository folder, so no site code can be read for it.
        LoadClasses(main, "NOWHERE")
        CheckContains(Status(main), "Warning:  No Site Code retrieved.")
        ' The refusal is a message box, whose text Watch records in Dialogs.Messages.
        LoadClasses(main, "")
        Check(Dialogs.Messages.Last() = "Please enter a Server Name in the text box beside this button.", "the empty-box message")
    End Sub

    Public Shared Sub WrongLoginFallsThroughToTheDialogAgain()
        Dim main As MainForm = LayOutSite()
        ' Only the first dialog gets the wrong password; later ones get the valid login. Watch
        ' cancels any dialog past the third, so a program that keeps asking still ends.
        Dialogs.OnLogin = Sub(login)
                              If Dialogs.Logins = 1 Then
                                  Find(Of CheckBox)(login, "CheckBox1").Checked = True
                                  Find(Of TextBox)(login, "TextBox2").Text = SqlLogin
                                  Find(Of TextBox)(login, "TextBox3").Text = "wrong"
                                  Click(login, "OK_Button")
                              Else
                                  Dialogs.SqlLogin(login)
                              End If
                          End Sub
        Check(LoadClasses(main, "SMS01") <> "", "classes after the second login")
        Check(Dialogs.Logins = 2, "a second login dialog after a wrong password")
    End Sub

    Public Shared Sub CancelledLoginEndsTheAttempts()
        Dim main As MainForm = LayOutSite()
        ' With no handler, Watch presses Cancel_Button on the first dialog. The checks expect no
        ' second dialog and no connection.
        Dialogs.OnLogin = Nothing
        Check(LoadClasses(main, "SMS01") = "", "no classes")
        Check(Dialogs.Logins = 1, "one login dialog")
        CheckLacks(Status(main), "Connection Established")
    End Sub

    Public Shared Sub CloseSavesTheSettings()
        Dim main As MainForm = LayOutSite()
        ' The database box is changed to SMS_OTHER before OK. The saved settings must then hold
        ' the typed name, not the one from the site definition.
        Dialogs.OnLogin = Sub(login)
                              Find(Of TextBox)(login, "TextBox1").Text = "SMS_OTHER"
                              Dialogs.SqlLogin(login)
                          End Sub
        LoadClasses(main, "SMS01")
        Click(main, "CloseButton")
        CheckContains(ReadClass("localhost", "root/cimv2/SMSExpert", "FrameworkSettings"), "PrimaryServer=SMS01" & vbLf & "AlternateDB=SMS_OTHER" & vbLf & "AlternateSQLID=sweeper" & vbLf & "UseSQLSecurity=True")
    End Sub

    ''' <summary>
    ''' Covers single and list classes, each against a single server and a server list.
    ''' </summary>
    Public Shared Sub TestRunInAllFourModes()
        Dim main As MainForm = LayOutSite()
        Find(Of RadioButton)(main, "rbServerSelectList").Checked = True
        ' A stored server that is unreachable today comes first; SMS01 is still swept.
        Find(Of ListBox)(main, "ServerListBox").Items.Add("GONE")
        ' AddServer puts SMS01 after GONE in the list. SMS01 is then typed again so the
        ' single-server runs also have a name.
        Find(Of TextBox)(main, "ServerNameTextBox").Text = "SMS01"
        Click(main, "AddServer")
        Find(Of TextBox)(main, "ServerNameTextBox").Text = "SMS01"
        Find(Of RadioButton)(main, "rbClassSelectSingle").Checked = True
        Find(Of TextBox)(main, "ClassNameTextBox").Text = "MICROSOFT|DISK|1.0"
        ' True runs the single-server mode, then False runs the server list with the same single
        ' class.
        For Each server As Boolean In {True, False}
            Dim report As String = Proceed(main, True, server)
            ' The report names the class, its GroupMap key with a leading space and
            ' "server-sitecode", so " 42" and "SMS01-AB1" come from the rows in Classes.
            CheckContains(report, "Class: " & vbTab & "MICROSOFT|DISK|1.0" & vbNewLine & "Key: " & vbTab & " 42" & vbNewLine & "Site: " & vbTab & "SMS01-AB1")
            CheckContains(report, "TEST run has successfully completed.")
        Next
        ' List-class mode needs the classes loaded and ticked. Only the Widget class is ticked, so
        ' the absence of " 42" shows unticked classes are not reported.
        LoadClasses(main, "SMS01")
        Tick(main, "SAMPLE|Widget-Info|1.0")
        Find(Of TextBox)(main, "ServerNameTextBox").Text = "SMS01"
        For Each server As Boolean In {True, False}
            Dim report As String = Proceed(main, False, server)
            CheckContains(report, "Class: " & vbTab & "SAMPLE|Widget-Info|1.0" & vbNewLine & "Key: " & vbTab & " 43" & vbNewLine & "Site: " & vbTab & "SMS01-AB1")
            CheckLacks(report, " 42")
        Next
        CheckContains(Names("SMS_AB1"), "GroupMap")
        ' A test run only reports: the table and all 4 rows stay.
        Check(CLng(RunSql("SMS_AB1", "SELECT count(*) FROM GroupMap")) = 4, "nothing removed by a test run")
    End Sub

    ''' <summary>
    ''' Each refusal is expected to raise exactly one message, in this order: an empty class box, no
    ''' ticked class, an empty server box, an empty server list.
    ''' </summary>
    Public Shared Sub ProceedRefusesWhatIsMissing()
        Dim main As MainForm = LayOutSite()
        Proceed(main, True, True)
        Proceed(main, False, True)
        Find(Of TextBox)(main, "ClassNameTextBox").Text = "MICROSOFT|DISK|1.0"
        Find(Of RadioButton)(main, "rbClassSelectSingle").Checked = True
        Find(Of TextBox)(main, "ServerNameTextBox").Text = ""
        ' Single class with a name, but the server box is emptied to raise the third message.
        Click(main, "ApplyButton")
        Find(Of RadioButton)(main, "rbServerSelectList").Checked = True
        Click(main, "ApplyButton")
        Check(String.Join("|", Dialogs.Messages) = "A value needs to be entered in the Class Name text box.|No classes have been selected to be removed.|" &
              "A value needs to be entered in the Server Name text box.|There are no servers in the Server List", "the four messages, not " & String.Join("|", Dialogs.Messages))
    End Sub

    ''' <summary>
    ''' Adds GroupMap row 50, the data and _HIST tables, v_GS_ and v_HS_ views named from viewName,
    ''' and procedure names "d" and "p" plus the table name. Names lists these procedure names too.
    ''' It also writes the class under three WMI prefixes on SMS01.
    ''' </summary>
    Private Shared Sub LayOutDiskClass(ByVal groupClass As String, ByVal table As String, ByVal wmiName As String, ByVal viewName As String)
        RunSql("SMS_AB1", "INSERT INTO GroupMap VALUES (50, '" & groupClass & "', 'Long', '" & table & "', '" & table & "_HIST');" &
               "CREATE TABLE " & table & " (x); CREATE TABLE " & table & "_HIST (x); CREATE VIEW v_GS_" & viewName & " AS SELECT 1; CREATE VIEW v_HS_" & viewName & " AS SELECT 1;" &
               "INSERT INTO sitesweep_procedures (name) VALUES ('d" & table & "'), ('p" & table & "');")
        For Each prefix As String In {"SMS_G_SYSTEM_", "SMS_GH_SYSTEM_", "SMS_GEH_SYSTEM_"}
            WriteClass("SMS01", "root/sms/site_AB1", prefix & wmiName)
        Next
    End Sub

    Public Shared Sub LiveRunRemovesTheClassEverywhere()
        LayOutSiteServer("SMS01", "AB1", "SMS_AB1")
        LayOutDiskClass("MICROSOFT|DISK|1.0", "Disk_DATA", "DISK", "DISK")
        ' All GroupMap rows, including row 50, are replaced. Key 42's history table becomes
        ' Disk_DATA_HIST, matching the table just created. Widget_DATA1 is created so that its
        ' survival shows only the ticked class is removed.
        RunSql("SMS_AB1", "DELETE FROM GroupMap; INSERT INTO GroupMap VALUES (42, 'MICROSOFT|DISK|1.0', 'Disk', 'Disk_DATA', 'Disk_DATA_HIST'), (43, 'SAMPLE|Widget-Info|1.0', 'Widget', 'Widget_DATA1', 'Widget_HIST1'); CREATE TABLE Widget_DATA1 (x);")
        Dialogs.OnLogin = AddressOf Dialogs.SqlLogin
        Dim main As MainForm = StartMain()
        LoadClasses(main, "SMS01")
        Tick(main, "MICROSOFT|DISK|1.0")
        ' Watch dequeues one answer per message box, so this "Yes" confirms the live run.
        Dialogs.Answers.Enqueue("Yes")
        Dim report As String = Proceed(main, False, True, live:=True)
        CheckContains(report, "Disk has been removed.")
        ' Names sorts the sqlite_master names with the procedure names. Only these two names left
        ' means Disk's tables, views and both procedures are gone.
        Check(Names("SMS_AB1") = "GroupMap Widget_DATA1", "only GroupMap and the other class's table left, not " & Names("SMS_AB1"))
        Check(CLng(RunSql("SMS_AB1", "SELECT count(*) FROM GroupMap WHERE GroupKey = 42")) = 0, "the GroupMap row deleted")
        Check(ReadClass("SMS01", "root/sms/site_AB1", "SMS_G_SYSTEM_DISK") Is Nothing AndAlso ReadClass("SMS01", "root/sms/site_AB1", "SMS_GH_SYSTEM_DISK") Is Nothing AndAlso
              ReadClass("SMS01", "root/sms/site_AB1", "SMS_GEH_SYSTEM_DISK") Is Nothing, "the three WMI classes deleted")
        ' After a live run the list is expected to be reloaded without the removed class.
        Check(String.Join(",", Find(Of CheckedListBox)(main, "CheckedListBox1").Items.Cast(Of String)) = "SAMPLE|Widget-Info|1.0", "the class list reloaded")
    End Sub

    Public Shared Sub AnsweringNoCancelsTheLiveRun()
        Dim main As MainForm = LayOutSite()
        LoadClasses(main, "SMS01")
        Tick(main, "MICROSOFT|DISK|1.0")
        ' "No" on the confirmation must stop the run before anything is dropped.
        Dialogs.Answers.Enqueue("No")
        CheckContains(Proceed(main, False, True, live:=True), "No classes deleted.  Task cancelled by user.")
        Check(CLng(RunSql("SMS_AB1", "SELECT count(*) FROM GroupMap")) = 4, "nothing removed")
    End Sub

    Public Shared Sub CleanClassNamesOtherAndLongClasses()
        LayOutSiteServer("SMS01", "AB1", "SMS_AB1")
        ' The WMI name expected for this class name drops the comma, space and slash and turns
        ' "|", "-" and "." into "_". Traced: "SAMPLE|Widget-Info, Pro/X|1.0" becomes
        ' "SAMPLE_Widget_InfoProX_1_0".
        LayOutDiskClass("SAMPLE|Widget-Info, Pro/X|1.0", "Widget_DATA1", "SAMPLE_Widget_InfoProX_1_0", "Widget1")
        Dialogs.OnLogin = AddressOf Dialogs.SqlLogin
        Dim main As MainForm = StartMain()
        Find(Of TextBox)(main, "ServerNameTextBox").Text = "SMS01"
        Find(Of TextBox)(main, "ClassNameTextBox").Text = "SAMPLE|Widget-Info, Pro/X|1.0"
        Dialogs.Answers.Enqueue("Yes")
        ' LayOutSite is not used here, so GroupMap holds only row 50 and the class is reached by
        ' its typed name.
        Proceed(main, True, True, live:=True)
        Check(Names("SMS_AB1") = "GroupMap", "the other class's tables, views and procedures dropped, not " & Names("SMS_AB1"))
        Check(ReadClass("SMS01", "root/sms/site_AB1", "SMS_GEH_SYSTEM_SAMPLE_Widget_InfoProX_1_0") Is Nothing, "its WMI classes deleted")

        ' The class name has 26 letters. Its WMI classes and views are laid out under the first
        ' 24, A through X.
        LayOutDiskClass("MICROSOFT|ABCDEFGHIJKLMNOPQRSTUVWXYZ|1.0", "LONG_DATA", "ABCDEFGHIJKLMNOPQRSTUVWX", "ABCDEFGHIJKLMNOPQRSTUVWX")
        ' A view under the full 26-letter name. It must survive, which shows that only the cut
        ' names are dropped.
        RunSql("SMS_AB1", "CREATE VIEW v_GS_ABCDEFGHIJKLMNOPQRSTUVWXYZ AS SELECT 1")
        Find(Of TextBox)(main, "ClassNameTextBox").Text = "MICROSOFT|ABCDEFGHIJKLMNOPQRSTUVWXYZ|1.0"
        ' The earlier "Yes" was already used, so each live run needs its own answer. Without one,
        ' Watch presses the first button it finds.
        Dialogs.Answers.Enqueue("Yes")
        Proceed(main, True, True, live:=True)
        Check(Names("SMS_AB1") = "GroupMap v_GS_ABCDEFGHIJKLMNOPQRSTUVWXYZ", "the names cut to 24 characters dropped, not " & Names("SMS_AB1"))
        Check(ReadClass("SMS01", "root/sms/site_AB1", "SMS_G_SYSTEM_ABCDEFGHIJKLMNOPQRSTUVWX") Is Nothing, "the cut WMI classes deleted")
    End Sub

    Public Shared Sub LiveRunRestartsTheService()
        Dim main As MainForm = LayOutSite()
        Find(Of TextBox)(main, "ServerNameTextBox").Text = "SMS01"
        ' No class matches this name, so the run exercises only the service restart chosen by
        ' BounceCheckBox.
        Find(Of TextBox)(main, "ClassNameTextBox").Text = "NO SUCH CLASS"
        Find(Of CheckBox)(main, "BounceCheckBox").Checked = True
        Dialogs.Answers.Enqueue("Yes")
        Dim report As String = Proceed(main, True, True, live:=True)
        CheckContains(report, "SMS_Executive has stopped on SMS01.  Restarting SMS_Executive.")
        CheckContains(report, "SMS_Executive has started on SMS01.")
        Dim service As String = ReadClass("SMS01", "root/cimv2", "win32_service")
        ' IndexOf equal to LastIndexOf means the restart left a single instance block, and that
        ' block must read Running.
        Check(service.IndexOf("[instance]") = service.LastIndexOf("[instance]") AndAlso service.Contains("State=Running"), "one SMS_Executive instance, running again:" & vbLf & service)
        ' A service that refuses to stop, then one that refuses to start.
        WriteClass("SMS01", "root/cimv2", "win32_service", "Name=SMS_Executive;State=Running;AcceptStop=False")
        Dialogs.Answers.Enqueue("Yes")
        report = Proceed(main, True, True, live:=True)
        ' A service that does not accept stop must put its stop error code into the report.
        CheckContains(report, "The following error occured while stopping SMS_Executive on SMS01." & vbCrLf & "The stop request returned error code 5.")
        ' A disabled service is replaced in place. Its start failure must put the start error code
        ' into the report.
        WriteClass("SMS01", "root/cimv2", "win32_service", "Name=SMS_Executive;State=Running;StartMode=Disabled")
        Dialogs.Answers.Enqueue("Yes")
        report = Proceed(main, True, True, live:=True)
        CheckContains(report, "The following error occured while starting SMS_Executive on SMS01." & vbCrLf & "The start request returned error code 14.")
    End Sub

End Class
