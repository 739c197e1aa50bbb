''' <summary>Job 1, Start: the splash, the main window and the local store.</summary>
Public Class StartTests

    ''' <summary>
    ''' Form7 is the splash. WaitFor runs the message loop for up to 20 seconds until btnReady
    ''' shows.
    ''' </summary>
    Public Shared Sub FirstStartBuildsTheStoreAndReadyOpensTheMainWindow()
        Dim splash As New Form7
        splash.Show()
        Dim ready As Button = Find(Of Button)(splash, "btnReady")
        WaitFor(Function() ready.Visible, "Ready!")
        Check(Find(Of ProgressBar)(splash, "ProgressBar1").Value = 100 AndAlso splash.Opacity = 1, "a faded-in splash with a full bar")
        ' The first start writes both classes of the local store on localhost; FrameworkSettings
        ' gets ID=1.
        CheckContains(ReadClass("localhost", "root/cimv2/SMSExpert", "ServerList"), "Name=8 key")
        CheckContains(ReadClass("localhost", "root/cimv2/SMSExpert", "FrameworkSettings"), "ID=1")

        Dim title As String = Nothing
        ' The checks after PerformClick expect the title already read and every form closed. The
        ' timer therefore closes the main window from inside the message loop, and it is started
        ' before the click.
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    If Form7.mainWindow.Visible Then
                                        closer.Stop()
                                        title = Form7.mainWindow.Text
                                        Click(Form7.mainWindow, "CloseButton")
                                    End If
                                End Sub
        closer.Start()
        ready.PerformClick()
        Check(title = "Site Sweeper", "the main window titled Site Sweeper, not " & title)
        ' Closing the main window must leave no form open, the splash included.
        Check(Application.OpenForms.Count = 0, "no window left once the main window closes")
    End Sub

    Public Shared Sub LaterStartLoadsServersAndSettings()
        ' More servers than the site-code arrays first hold.
        WriteClass("localhost", "root/cimv2/SMSExpert", "ServerList", {"Name=SMS01;SiteCode=AB1", "Name=SMS02;SiteCode=???"}.Concat(Enumerable.Range(3, 31).Select(Function(n) "Name=SMS" & n & ";SiteCode=S" & n)).ToArray())
        WriteClass("localhost", "root/cimv2/SMSExpert", "FrameworkSettings", "ID=1;PrimaryServer=SMS01;AlternateDB=SMS_OLD;AlternateSQLID=sweeper;UseSQLSecurity=True")
        LayOutSiteServer("SMS01", "AB1", "SMS_AB1")
        ' An empty statement only creates SMS_AB1 with its GroupMap and sitesweep_procedures
        ' tables.
        RunSql("SMS_AB1", "")
        Dim seen As String = ""
        ' Records the database box, the ID box and the SQL security box, then cancels so no
        ' connection is made.
        Dialogs.OnLogin = Sub(login)
                              seen = Find(Of TextBox)(login, "TextBox1").Text & "|" & Find(Of TextBox)(login, "TextBox2").Text & "|" & Find(Of CheckBox)(login, "CheckBox1").Checked
                              Click(login, "Cancel_Button")
                          End Sub
        Dim main As MainForm = StartMain()
        Check(Find(Of ListBox)(main, "ServerListBox").Items.Count = 33, "all 33 stored servers listed")
        Check(Find(Of TextBox)(main, "QueryServer").Text = "SMS01" AndAlso Find(Of TextBox)(main, "ServerNameTextBox").Text = "SMS01", "the primary server in both boxes")
        Click(main, "SearchButton")
        ' The site code comes from the stored list, and the login offers the stored settings.
        CheckLacks(Status(main), "Retrieving Site Code")
        ' SMS_OLD comes from the stored settings, not from the site definition's SMS_AB1.
        Check(seen = "SMS_OLD|sweeper|True", "the stored database, SQL ID and SQL security in the login dialog, not " & seen)
    End Sub

    Public Shared Sub UnreadableSettingsAreRebuilt()
        WriteClass("localhost", "root/cimv2/SMSExpert", "ServerList")
        ' A ServerList with no instances and settings holding only ID=1 count as unreadable. The
        ' settings are expected to be rebuilt with an empty PrimaryServer.
        WriteClass("localhost", "root/cimv2/SMSExpert", "FrameworkSettings", "ID=1")
        Dim main As MainForm = StartMain()
        CheckContains(Status(main), "Reinitializing Framework Settings.")
        CheckContains(ReadClass("localhost", "root/cimv2/SMSExpert", "FrameworkSettings"), "PrimaryServer=" & vbLf)
        ' A store without the FrameworkSettings class gets it back.
        File.Delete(Path.Combine(Root, "wmi", "localhost", "root", "cimv2", "SMSExpert", "FrameworkSettings.txt"))
        ' A second start against the same store, now without the FrameworkSettings file.
        main = StartMain()
        CheckContains(Status(main), "Reinitializing Framework Settings.")
        CheckContains(ReadClass("localhost", "root/cimv2/SMSExpert", "FrameworkSettings"), "ID=1")
    End Sub

End Class
