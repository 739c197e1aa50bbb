' Keeps a list of site servers in two places: the ServerList list box on the form, and ServerList
' instances in the custom root\cimv2\smsexpert WMI namespace, which are named by the upper-case
' server name and carry a site code. AddServer_Click either checks one server through its root/sms
' provider location and records it, or, when CheckBox4 is set, passes the name to Server_Recurse.
' Server_Recurse walks the site hierarchy through sms_site queries and calls itself for each other
' server it finds. RemServer_Click deletes one entry from both places, ClearServer_Click empties
' only the list box, and CloseButton_Click writes the global settings to a FrameworkSettings
' instance before ending the application.
Option Explicit On
Imports Microsoft.Win32
Imports System.Data.Odbc
Imports System.Data.SqlClient
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' Spawns a FrameworkSettings instance with ID 1 on every close and fills it from the global
    ''' settings. An exception from the WMI calls leaves the handler before Me.Close runs.
    ''' </summary>
    Private Sub CloseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseButton.Click

        Dim sWSH As Object
        Dim sMyCfg As Object


        'Federated Recurse
        sWSH = GetObject("Winmgmts:root\cimv2\smsexpert")
        'Connect to the correct WMI class
        sMyCfg = sWSH.Get("FrameworkSettings").SpawnInstance_

        sMyCfg.ID = 1
        sMyCfg.PrimaryServer = gPrimaryServer
        sMyCfg.AlternateDB = gAlternateDB
        sMyCfg.AlternateSQLID = gSQLID
        sMyCfg.UseSQLSecurity = gUseSQL

        sMyCfg.Put_()
        'End Federated recurse


        Me.Close()
        ' Application.Exit ends the message loop for every open form, not only this one.
        Application.Exit()

    End Sub

    ''' <summary>
    ''' Walks one server: it reads the site code from sms_providerlocation, opens that site's
    ''' namespace, and sorts the sms_site rows it returns. With several rows, the row naming this
    ''' server is recorded and every other server gets a recursive call. With one row, that row is
    ''' recorded. With none, only the list box gets the server. Connection and query errors are
    ''' reported through WriteStatus instead of being thrown to the caller.
    ''' </summary>
    Private Sub Server_Recurse(ByVal Servername)


        '******************************
        'Code to recurse through all sites
        '******************************
        Dim iStatus = 0
        Dim wmiLocator
        Dim sMyConn
        Dim sMyProviders
        Dim obj
        Dim childname
        Dim parentcode


        WriteStatus("Recursing through " & Servername & ".")


        ' iStatus marks a failed connection so the message is written outside the Try; the locator
        ' is reused below for the site namespace.
        Try
            wmiLocator = CreateObject("WbemScripting.SWbemLocator")
            sMyConn = wmiLocator.ConnectServer(Servername, "root/sms")
        Catch ex As Exception
            iStatus = 1
        End Try
        If (iStatus <> 0) Then
            WriteStatus("Error connecting to " & Servername & ".  Server may be unavailable, or a Secondary site.")
        Else

            Try
                sMyProviders = sMyConn.ExecQuery("Select * from sms_providerlocation")
            Catch ex As Exception
                WriteStatus("Error connecting to " & Servername & ".")
                Exit Sub
            End Try

            ' The site code is taken only when exactly one provider location is returned;
            ' otherwise parentcode keeps no value.
            If (sMyProviders.count = 1) Then
                For Each obj In sMyProviders
                    parentcode = obj.sitecode
                Next
            End If

            WriteStatus("Site Code " & parentcode & " obtained from " & Servername & ".")

            Try
                ' The site namespace is root/sms/site_ followed by the code; for site code ABC
                ' this opens root/sms/site_ABC.
                sMyConn = wmiLocator.connectserver(Servername, "root/sms/site_" & parentcode)
            Catch ex As Exception
                iStatus = 1
            End Try

            If (iStatus <> 0) Then
                WriteStatus("Error connecting to " & Servername & " - " & parentcode & ".")
            Else
                Try
                    sMyProviders = sMyConn.execquery("select * from sms_site")
                    ' More than one sms_site row means the site has child sites. The row whose
                    ' ServerName matches the walked server is this site, and every other row is
                    ' another server to walk.
                    If sMyProviders.Count > 1 Then
                        For Each obj In sMyProviders
                            ' Both names are upper-cased, so a site that reports its own server
                            ' name in another case still matches and is not walked again.
                            If UCase(obj.ServerName) = Servername.ToUpper() Then
                                parentcode = obj.SiteCode
                                childname = obj.ServerName
                                ' ListBox.FindStringExact ignores case, so a name already added in
                                ' upper case is found again; the store is written only for names
                                ' not yet listed.
                                If ServerListBox.FindStringExact(childname) <> -1 Then
                                    WriteStatus(childname & " already exists in the server list.")
                                Else
                                    ServerListBox.Items.Add(childname.toupper)
                                    WriteStatus(childname & " has been entered into the Server List.")
                                    Dim sWSH As Object
                                    Dim sMyCfg As Object

                                    sWSH = GetObject("Winmgmts:root\cimv2\smsexpert")
                                    'Connect to the correct WMI class
                                    sMyCfg = sWSH.Get("ServerList").SpawnInstance_

                                    sMyCfg.Name = childname.ToUpper()
                                    sMyCfg.SiteCode = parentcode.ToUpper()

                                    sMyCfg.Put_()
                                End If
                            Else
                                ' Each other server name starts a nested walk with its own locator
                                ' and queries; this loop resumes when that walk returns.
                                Server_Recurse(obj.ServerName)
                            End If
                        Next
                    ElseIf sMyProviders.count = 1 Then
                        For Each obj In sMyProviders
                            parentcode = obj.SiteCode
                            childname = obj.ServerName
                            Dim wsh As Object
                            Dim cfg As Object

                            wsh = GetObject("Winmgmts:root\cimv2\smsexpert")
                            'Connect to the correct WMI class
                            cfg = wsh.Get("ServerList").SpawnInstance_

                            cfg.Name = childname.ToUpper()
                            cfg.SiteCode = parentcode.ToUpper()

                            cfg.Put_()
                        Next
                        If ServerListBox.FindStringExact(childname) <> -1 Then
                            WriteStatus(childname & " already exists in the Server List.")
                        Else
                            ServerListBox.Items.Add(childname.toupper)
                            WriteStatus(childname & " has been entered into the Server List.")
                        End If
                    Else
                        ' With no sms_site rows, the server is listed but no ServerList entry or
                        ' site code is written for it.
                        WriteStatus("No child SMS sites found on " & Servername & ".")
                        If ServerListBox.FindStringExact(Servername) <> -1 Then
                            WriteStatus(Servername & " already exists in the Server List.")
                        Else
                            ServerListBox.Items.Add(Servername.toupper)
                            WriteStatus(Servername & " has been entered into the Server List.")
                        End If
                    End If

                Catch ex As Exception
                    WriteStatus("Error querying " & Servername & ".")
                End Try

            End If
        End If
        '**************************
        'End recursive code
        '**************************
    End Sub

    ''' <summary>
    ''' Checks that a name was typed and has no backslash, then either starts a recursive walk or
    ''' checks just this server. In both cases the text box is cleared afterwards, while a name with
    ''' a backslash stays in the box for editing.
    ''' </summary>
    Private Sub AddServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddServer.Click

        Dim sWSH As Object
        Dim sMyCfg As Object



        Dim fieldLen = ServerNameTextBox.Text.Length
        Dim Servername As String = ServerNameTextBox.Text
        Dim existence
        Dim iStatus As Integer
        Dim wmiLocator
        Dim sMyConn
        Dim sMyProviders
        Dim obj
        Dim parentcode


        ' The wait cursor covers the WMI calls, which run on the UI thread and can take a while
        ' for each server.
        Cursor.Current = Cursors.WaitCursor


        If fieldLen > 0 Then
            existence = ServerNameTextBox.Text.IndexOf("\")
            If existence <> -1 Then
                WriteStatus("Please remove any slashes from " & Servername & " to ensure the proper server is used.")
                ServerNameTextBox.Focus()
            Else
                ' The controls are disabled only for the walk and enabled again afterwards.
                ' CheckBox4 is then unchecked, so the next add checks a single server unless the
                ' box is checked again.
                If CheckBox4.Enabled = True And CheckBox4.Checked = True Then
                    GroupBox2.Enabled = False
                    GroupBox1.Enabled = False
                    CheckBox1.Enabled = False
                    ApplyButton.Enabled = False
                    CloseButton.Enabled = False 'Try to remove focus to prevent smashing keys while recursing
                    WriteStatus("RECURSING THROUGH THE REQUESTED SITE STRUCTURE.")
                    Server_Recurse(Servername)
                    CheckedListBox1.Enabled = True
                    GroupBox2.Enabled = True
                    GroupBox1.Enabled = True
                    CheckBox1.Enabled = True
                    ApplyButton.Enabled = True
                    CloseButton.Enabled = True
                    CheckBox4.CheckState = CheckState.Unchecked

                Else
                    ' One Try covers both the connection and the provider query, so a failure in
                    ' either gives the same message.
                    iStatus = 0
                    WriteStatus("Verifying the status of " & Servername & ".  Please be patient.")
                    Try
                        wmiLocator = CreateObject("WbemScripting.SWbemLocator")
                        sMyConn = wmiLocator.ConnectServer(Servername, "root/sms")
                        sMyProviders = sMyConn.ExecQuery("Select * from sms_providerlocation")
                    Catch ex As Exception
                        iStatus = 1
                    End Try

                    If (iStatus <> 0) Then
                        WriteStatus("Error connecting to " & Servername & ".  Server may be unavailable, or a Secondary site.")
                    Else


                        If (sMyProviders.count = 1) Then
                            For Each obj In sMyProviders
                                parentcode = obj.sitecode
                            Next
                        End If

                        ' The server is listed only after it answered the provider query. Its
                        ' stored SiteCode is the code as returned, not upper-cased as in
                        ' Server_Recurse.
                        If ServerListBox.FindStringExact(Servername) <> -1 Then
                            WriteStatus(Servername & " already exists in the server list.")
                        Else
                            ServerListBox.Items.Add(Servername.ToUpper())
                            WriteStatus(Servername & " has been entered into the Server List.")

                            sWSH = GetObject("Winmgmts:root\cimv2\smsexpert")
                            sMyCfg = sWSH.Get("ServerList").SpawnInstance_

                            sMyCfg.Name = Servername.ToUpper()
                            sMyCfg.SiteCode = parentcode
                            sMyCfg.Put_()
                        End If
                    End If
                End If
                ServerNameTextBox.Focus()
                ServerNameTextBox.Clear()
            End If
        Else
            WriteStatus("You must enter a server name.")
            ServerNameTextBox.Focus()
        End If

        Cursor.Current = Cursors.Default

    End Sub

    Private Sub RemServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemServer.Click

        Dim sMyCfg
        If ServerListBox.SelectedIndex <> -1 Then
            Dim tempitem = ServerListBox.Items.Item(ServerListBox.SelectedIndex)
            ' The store entry is addressed by its Name key, using the listed upper-case name that
            ' was saved. A server listed without a store entry (a site with no sms_site rows in
            ' Server_Recurse) has none to delete, and is still removed from the list.
            Try
                sMyCfg = GetObject("winmgmts://./root/cimv2/SMSExpert:ServerList.Name='" & tempitem & "'") 'gets the selected server's entry
                sMyCfg.Delete_()
            Catch ex As Exception
            End Try
            ' After the removal, the first remaining entry is selected, or focus returns to the
            ' name box when the list is empty.
            ServerListBox.Items.RemoveAt(ServerListBox.SelectedIndex)
            If ServerListBox.Items.Count > 0 Then
                ServerListBox.SelectedIndex = 0
            Else
                ServerNameTextBox.Focus()
            End If
            WriteStatus("The selected server has been removed.")
            tempitem = Nothing
            sMyCfg = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Only the list box is emptied; no ServerList entries are deleted from the WMI store here.
    ''' </summary>
    Private Sub ClearServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearServer.Click

        ServerListBox.Items.Clear()
        ServerNameTextBox.Focus()
        WriteStatus("The Server List has been cleared.")

    End Sub

End Class
