Imports System
Imports System.Diagnostics
Imports System.Windows.Forms

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ' --------------------------
    ' PROPERTIES AND FUNCTIONS
    ' --------------------------

    ''' <summary>
    ''' Returns "UseSQL", "UseNT" or "Cancelled". The globals change only when the dialog returns
    ''' OK.
    ''' </summary>
    Private Function GetLogin(ByVal SQLServerName As String, ByVal dbname As String, ByVal sqlid As String)
        '-- This subroutine prompts for connection information so that a secure connection to the SQL server
        '-- can be made using SQL authentication.

        Dim LoginDialog As Login
        Dim LoginResult As String

        '-- Initialize local strings.
        LoginResult = ""

        '-- Instansiate form object.
        LoginDialog = New Login

        '-- Set SQLServerLabel caption and two textboxes.
        LoginDialog.SQLServerLabel.Text = "SQL Server Name:  " & SQLServerName
        LoginDialog.TextBox1.Text = dbname
        LoginDialog.TextBox2.Text = sqlid

        '-- Set error message from a login failure.
        If Len(gloginerror) > 0 Then LoginDialog.TextBox4.Text = gloginerror

        '-- Set check boxes
        If gUseSQL = False Then
            LoginDialog.CheckBox1.CheckState = CheckState.Unchecked
        Else
            LoginDialog.CheckBox1.CheckState = CheckState.Checked
        End If

        '-- Show login dialog box.
        If LoginDialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            ' The database name is stored on OK whichever authentication mode is chosen.
            gAlternateDB = LoginDialog.TextBox1.Text

            ' The ID and password are stored only for SQL authentication. Choosing Windows
            ' authentication leaves earlier values in gSQLID and gSQLPW.
            If LoginDialog.CheckBox1.Checked Then
                gSQLID = LoginDialog.TextBox2.Text
                gSQLPW = LoginDialog.TextBox3.Text
                gUseSQL = True
                LoginResult = "UseSQL"
            Else
                gUseSQL = False
                LoginResult = "UseNT"
            End If
        Else
            LoginResult = "Cancelled"
        End If

        '-- Destroy form object and return value.
        LoginDialog.Dispose()
        ' Forms shown with ShowDialog are not disposed when they close, so Dispose must be called
        ' explicitly.
        GetLogin = LoginResult
    End Function

    ''' <summary>
    ''' Returns the site database name of the server's site, or "Failure" on any error.
    ''' </summary>
    Private Function GetDBName(ByVal servername As String) As String
        Return GetSiteDefinitionValue(servername, Function(definition) definition.SQLDatabaseName)
    End Function

    ''' <summary>
    ''' Returns the SQL Server host of the server's site, or "Failure" on any error.
    ''' </summary>
    Private Function GetSQLServer(ByVal servername As String) As String
        Return GetSiteDefinitionValue(servername, Function(definition) definition.SQLServerName)
    End Function

    ''' <summary>
    ''' Reads the site code from root/sms on the server, then the SMS_SCI_SiteDefinition of that
    ''' site from root/sms/site_ and the site code, and returns what read takes from it; "Failure"
    ''' when any of it cannot be read or the value is empty.
    ''' </summary>
    Private Function GetSiteDefinitionValue(ByVal servername As String, ByVal read As Func(Of Object, Object)) As String
        Dim wmiLocator, sMyConn, obj
        Dim definition As Object = Nothing
        Dim sitecode As String = ""

        Try
            wmiLocator = CreateObject("WbemScripting.SWbemLocator")
            sMyConn = wmiLocator.ConnectServer(servername, "root/sms")
            For Each obj In sMyConn.ExecQuery("Select * from sms_providerlocation")
                sitecode = obj.SiteCode
            Next
            sMyConn = wmiLocator.ConnectServer(servername, "root/sms/site_" & sitecode)
            For Each obj In sMyConn.ExecQuery("Select * from SMS_SCI_SiteDefinition where SiteCode = '" & sitecode & "'")
                definition = obj
            Next
            GetSiteDefinitionValue = CStr(read(definition))
        Catch ex As Exception
            GetSiteDefinitionValue = ""
        End Try
        If Len(GetSiteDefinitionValue) = 0 Then GetSiteDefinitionValue = "Failure"
    End Function


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        '-- On click of "Clear Messages" button, clear the message texts.

        gMessage = ""
        ' gMessage is cleared together with the text box so both start empty.
        StatusBox.Text = ""
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        '-- On click of "Copy Messages" button, select and copy to clipboard.

        StatusBox.SelectAll()
        ' Copy copies only the selection, so SelectAll must come first. An empty box copies
        ' nothing.
        StatusBox.Copy()
    End Sub

    ''' <summary>
    ''' Writes each outcome to the status log.
    ''' </summary>
    Private Sub BounceService(ByVal servicename As String, ByVal servername As String)
        '-- Used to stop and restart a service on the selected server.

        Dim Result As String

        '-- Call the stop service function.
        Result = StopService(servicename, servername)

        If Result = "Success" Then
            WriteStatus(servicename + " has stopped on " + servername + ".  Restarting " + servicename + ".")
        Else
            ' The start is attempted even when the stop failed, so a failed stop still leads to a
            ' restart attempt.
            WriteStatus("The following error occured while stopping " + servicename + " on " + servername + "." & vbCrLf & Result & vbCrLf & "Attempting to restart service.")
        End If

        '-- Now try to start the service again.
        Result = StartService(servicename, servername)

        If Result = "Success" Then
            WriteStatus(servicename + " has started on " + servername + ".")

        Else
            WriteStatus("The following error occured while starting " + servicename + " on " + servername + "." & vbCrLf & Result & vbCrLf & "Please address the issue as soon as possible.")
        End If

    End Sub

    Private Function StopService(ByVal servicename As String, ByVal servername As String) As String
        '-- Used to stop a service on the select server.

        Dim state As String = "Stop Pending"
        Dim leave As Boolean = False
        Dim svcObj As Object
        Dim returnCode As Integer

        ' Any exception, and a refused stop, is returned as its message text, so callers must
        ' compare the result to the exact literal "Success".
        Try
            '-- Get server name without the NetBIOS domain.
            If servername.IndexOf("\") > 0 Then
                ' IndexOf is zero-based and Mid is one-based, so the index is the length of the
                ' part before the first backslash: "SRV01\X" becomes "SRV01". A name starting with
                ' a backslash (index 0) is left as it is.
                servername = Mid(servername, 1, servername.IndexOf("\"))
            End If

            '-- Attempt to connect to server.
            svcObj = GetObject("winmgmts://" + servername + "/root/cimv2:win32_service.name='" + servicename + "'", Nothing)

            WriteStatus("Stopping SMS_Executive service on " + servername + ".")

            '-- Stop the service. A refused stop (return code other than 0) is reported as an error.
            returnCode = svcObj.stopservice()
            If returnCode <> 0 Then Throw New Exception("The stop request returned error code " & returnCode & ".")

            ' The loop has no delay and no limit. It ends only when the state leaves "Stop
            ' Pending" or a WMI call throws.
            Do While leave = False
                ' Keeps the form responsive while polling, but other event handlers, including
                ' another bounce, can run inside this loop.
                Application.DoEvents()

                '-- Test the state for "Stop Pending"
                svcObj = GetObject("winmgmts://" + servername + "/root/cimv2:win32_service.name='" + servicename + "'", Nothing)
                ' The service object is fetched again on each pass, so this reads the current
                ' state.
                state = svcObj.state

                '-- Leave the loop if the state is not "Stop Pending."
                If state <> "Stop Pending" Then
                    leave = True
                End If
            Loop

            '-- The service has changed it's state.  Send success to the user.
            StopService = "Success"

        Catch ex As Exception
            '-- Send the error message to the user.
            StopService = ex.Message

        End Try
    End Function

    Private Function StartService(ByVal servicename As String, ByVal servername As String) As String
        '-- Used to start a service on the select server.

        Dim state As String = "Start Pending"
        Dim leave As Boolean = False
        Dim svcObj As Object
        Dim returnCode As Integer

        Try
            '-- Get server name without the NetBIOS domain name.
            If servername.IndexOf("\") > 0 Then
                servername = Mid(servername, 1, servername.IndexOf("\"))
            End If

            '-- Attempt to connect to server.
            svcObj = GetObject("winmgmts://" + servername + "/root/cimv2:win32_service.name='" + servicename + "'", Nothing)

            WriteStatus("Starting SMS_Executive service on " + servername + ".")

            '-- Start the service. A refused start (return code other than 0) is reported as an error.
            returnCode = svcObj.startservice()
            If returnCode <> 0 Then Throw New Exception("The start request returned error code " & returnCode & ".")

            ' Same polling as in StopService: no delay or limit, and it ends only when the state
            ' leaves "Start Pending" or a call throws.
            Do While leave = False
                Application.DoEvents()

                '-- Test the state for "Start Pending"
                svcObj = GetObject("winmgmts://" + servername + "/root/cimv2:win32_service.name='" + servicename + "'", Nothing)
                state = svcObj.state

                '-- Leave the loop if the state is not "Start Pending."
                If state <> "Start Pending" Then
                    leave = True
                End If
            Loop

            '-- The service has changed it's state.  Send success to the user.
            StartService = "Success"

        Catch ex As Exception
            '-- Send the error message to the user.
            StartService = ex.Message

        End Try
    End Function

    ''' <summary>
    ''' Appends a time-stamped line to StatusBox; entries after the first are preceded by a blank
    ''' line.
    ''' </summary>
    Private Sub WriteStatus(ByVal themessage As String)
        Dim time As String

        '-- Set time variable to the system time.
        ' TimeOfDay.ToString gives "hh:mm:ss" plus seven fraction digits, e.g. "14:03:27.1234567"
        ' (16 characters); dropping the last 8 leaves "14:03:27".
        time = System.DateTime.Now.TimeOfDay.ToString

        '-- Format date to append current time and more to the log message.
        If StatusBox.Text.Length < 1 Then
            '-- This section formats the text box properly if this portion the first messages.
            StatusBox.AppendText(Mid(time, 1, time.Length - 8) + " >> " + themessage)
        Else
            '-- This section continues to append text with "date time >> message" format.
            StatusBox.AppendText(vbCrLf + vbCrLf + Mid(time, 1, time.Length - 8) + " >> " + themessage)
        End If
    End Sub

    Private Sub TORDAVIKLink_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles TORDAVIKLink.LinkClicked

        TORDAVIKLink.LinkVisited = True
        System.Diagnostics.Process.Start("http://www.toolsite.example")

    End Sub

    ''' <summary>
    ''' CheckedChanged also fires when the button is unchecked, so the Else branch sets up the
    ''' multiple-class layout.
    ''' </summary>
    Private Sub rbClassSelectSingle_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbClassSelectSingle.CheckedChanged
        '-- Determines how all the controls react based on class selection.  Actual criteria
        '-- validation will be handled when the GO button is clicked on.

        If rbClassSelectSingle.Checked = True Then
            '-- The the single query selection for class selection was chosen.
            ClassNameTextBox.Enabled = True
            CheckedListBox1.Enabled = False
            SearchButton.Enabled = False
            QueryServer.Enabled = False
            PictureUp.Visible = True
            PictureLeft.Visible = False
            ClassNameTextBox.Focus()

        Else
            '-- The the multi query selection for class selection was chosen.
            Me.AcceptButton = SearchButton
            ' Any class name typed earlier is discarded when switching to multiple-class queries.
            ClassNameTextBox.Clear()
            QueryServer.Enabled = True
            ClassNameTextBox.Enabled = False
            CheckedListBox1.Enabled = True
            SearchButton.Enabled = True
            PictureUp.Visible = False
            PictureLeft.Visible = True
            QueryServer.Focus()

        End If
    End Sub

    Private Sub rbServerSelectSingle_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbServerSelectSingle.CheckedChanged
        '-- Determines how all the controls react based on server selection.  Actual criteria
        '-- validation will be handled when the GO button is clicked on.

        If rbServerSelectSingle.Checked = True Then
            '-- The the single server selection for server selection was chosen.
            ServerListBox.Enabled = False
            AddServer.Enabled = False
            RemServer.Enabled = False
            ClearServer.Enabled = False
            CheckBox4.Enabled = False
            ' Focus goes to the name box in both modes, because a server name is typed there
            ' either way.
            ServerNameTextBox.Focus()
        Else
            '-- The multi-server selection radio button was chosen.
            ServerListBox.Enabled = True
            AddServer.Enabled = True
            RemServer.Enabled = True
            ClearServer.Enabled = True
            CheckBox4.Enabled = True
            ServerNameTextBox.Focus()
            ' Only this branch sets AcceptButton, so Enter adds a server in multi-server mode. The
            ' single-server branch leaves whatever AcceptButton was set before.
            Me.AcceptButton = AddServer
        End If
    End Sub

End Class
