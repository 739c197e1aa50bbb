''' <summary>Jobs 4 to 7, 11 and 13: the server list, the status box and the link.</summary>
Public Class ServerListTests

    ''' <summary>
    ''' Starts the form with rbServerSelectList ticked, which is the state every Add and Remove test
    ''' below begins from.
    ''' </summary>
    Private Shared Function MultipleServers() As MainForm
        Dim main As MainForm = StartMain()
        Find(Of RadioButton)(main, "rbServerSelectList").Checked = True
        Return main
    End Function

    ''' <summary>
    ''' Each call is one press of AddServer with the given text. Nothing here clears the text box
    ''' first, so each call overwrites whatever a refusal left there.
    ''' </summary>
    Private Shared Sub Add(ByVal main As MainForm, ByVal server As String)
        Find(Of TextBox)(main, "ServerNameTextBox").Text = server
        Click(main, "AddServer")
    End Sub

    ''' <summary>
    ''' Joins the list box items with commas. An empty list gives "", and comparisons such as
    ''' "CEN,PRI" depend on the order in which the items were added.
    ''' </summary>
    Private Shared Function Listed(ByVal main As MainForm) As String
        Return String.Join(",", Find(Of ListBox)(main, "ServerListBox").Items.Cast(Of String))
    End Function

    Public Shared Sub AddServerListsAndSavesIt()
        LayOutSiteServer("SMS01", "AB1")
        Dim main As MainForm = MultipleServers()
        Add(main, "sms01")
        Check(Listed(main) = "SMS01", "SMS01 listed")
        CheckContains(Status(main), "sms01 has been entered into the Server List.")
        ' The vbLf join requires Name and SiteCode as adjacent lines. Save writes an instance's
        ' values in the order they were first set, so the program must set Name just before
        ' SiteCode. The name is expected upper-cased even though sms01 was typed.
        CheckContains(ReadClass("localhost", "root/cimv2/SMSExpert", "ServerList"), "Name=SMS01" & vbLf & "SiteCode=AB1")
    End Sub

    Public Shared Sub AddServerRefusals()
        LayOutSiteServer("SMS01", "AB1")
        Dim main As MainForm = MultipleServers()
        Add(main, "")
        CheckContains(Status(main), "You must enter a server name.")
        Add(main, "DOM\SMS01")
        CheckContains(Status(main), "Please remove any slashes from DOM\SMS01")
        Check(Find(Of TextBox)(main, "ServerNameTextBox").Text = "DOM\SMS01", "the name kept for editing")
        Add(main, "SMS01")
        ' The second add differs only in case, so the duplicate check must ignore case.
        Add(main, "sms01")
        CheckContains(Status(main), "sms01 already exists in the server list.")
        Add(main, "NOWHERE")
        CheckContains(Status(main), "Error connecting to NOWHERE.  Server may be unavailable, or a Secondary site.")
        ' A reachable server whose provider query fails.
        Directory.CreateDirectory(Path.Combine(Root, "wmi", "BROKEN", "root", "sms"))
        Add(main, "BROKEN")
        CheckContains(Status(main), "Error connecting to BROKEN.  Server may be unavailable, or a Secondary site.")
        Check(Listed(main) = "SMS01", "only SMS01 listed")
    End Sub

    Public Shared Sub AddAllServersUnderASite()
        LayOutSiteServer("CEN", "CEN")
        ' The central site reports its own server in lower case.
        WriteClass("CEN", "root/sms/site_CEN", "sms_site", "ServerName=cen;SiteCode=CEN", "ServerName=PRI;SiteCode=P01")
        LayOutSiteServer("PRI", "P01")
        Dim main As MainForm = MultipleServers()
        Find(Of CheckBox)(main, "CheckBox4").Checked = True
        Add(main, "CEN")
        Check(Listed(main) = "CEN,PRI", "both site servers listed, not " & Listed(main))
        Dim stored As String = ReadClass("localhost", "root/cimv2/SMSExpert", "ServerList")
        CheckContains(stored, "Name=CEN" & vbLf & "SiteCode=CEN")
        CheckContains(stored, "Name=PRI" & vbLf & "SiteCode=P01")
        Check(Not Find(Of CheckBox)(main, "CheckBox4").Checked, "the box unticked after the walk")
        ' A reachable server whose provider query fails ends the walk with its status line.
        Directory.CreateDirectory(Path.Combine(Root, "wmi", "BROKEN", "root", "sms"))
        Find(Of CheckBox)(main, "CheckBox4").Checked = True
        Add(main, "BROKEN")
        CheckContains(Status(main), "Error connecting to BROKEN.")
        ' After the failed walk, the list is unchanged and GroupBox1 is enabled again, so the
        ' error path must restore the form.
        Check(Listed(main) = "CEN,PRI" AndAlso Find(Of GroupBox)(main, "GroupBox1").Enabled, "nothing added and the form enabled again")
    End Sub

    Public Shared Sub RemoveAndClearServers()
        LayOutSiteServer("SMS01", "AB1")
        LayOutSiteServer("SMS02", "AB2")
        Dim main As MainForm = MultipleServers()
        Add(main, "SMS01")
        Add(main, "SMS02")
        Find(Of ListBox)(main, "ServerListBox").SelectedItem = "SMS02"
        Click(main, "RemServer")
        Check(Listed(main) = "SMS01", "SMS02 removed from the list")
        CheckLacks(ReadClass("localhost", "root/cimv2/SMSExpert", "ServerList"), "SMS02")
        ' A site without sms_site rows is listed by the walk but never saved.
        LayOutSiteServer("LONE", "L01")
        ' LONE's sms_site class exists but has no instances.
        WriteClass("LONE", "root/sms/site_L01", "sms_site")
        Find(Of CheckBox)(main, "CheckBox4").Checked = True
        Add(main, "LONE")
        Find(Of ListBox)(main, "ServerListBox").SelectedItem = "LONE"
        Click(main, "RemServer")
        Check(Listed(main) = "SMS01", "LONE removed from the list")
        Click(main, "ClearServer")
        Check(Listed(main) = "", "an empty list")
        CheckContains(Status(main), "The Server List has been cleared.")
        ' ClearServer empties only the list box. The saved ServerList is expected to keep SMS01.
        CheckContains(ReadClass("localhost", "root/cimv2/SMSExpert", "ServerList"), "Name=SMS01")
    End Sub

    Public Shared Sub CopyAndClearStatus()
        Dim main As MainForm = StartMain()
        Find(Of RadioButton)(main, "rbServerSelectList").Checked = True
        ' Pressing AddServer with an empty name puts a known line in the status box to copy.
        Click(main, "AddServer")
        Dim text As String = Status(main)
        Click(main, "Button2")
        Check(Clipboard.GetText() = text, "the status on the clipboard")
        Click(main, "Button1")
        Check(Status(main) = "", "an empty status box")
    End Sub

    Public Shared Sub SampleToolsLinkOpensTheVendorAddress()
        Dim main As MainForm = StartMain()
        Dim link As LinkLabel = Find(Of LinkLabel)(main, "TORDAVIKLink")
        Try
            ' Calls the protected OnLinkClicked through reflection, which raises LinkClicked as a
            ' user's click would.
            GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))})
        Catch ex As Reflection.TargetInvocationException When TypeOf ex.InnerException Is ComponentModel.Win32Exception
            ' Mono's Process.Start hands a URL to no browser on this machine (see README).
        End Try
        ' This is checked after the catch. So when the start throws, the check passes only if the
        ' handler marked the link visited before starting the process.
        Check(link.LinkVisited, "the link handled and marked visited")
    End Sub

End Class
