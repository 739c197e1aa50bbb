' Runs a class sweep across one or more servers. After an optional confirmation and some input
' checks, each chosen server gets a site code, database name and SQL host. It then opens a
' SqlConnection, looks up the GroupKey rows for each chosen class in GroupMap, and either reports
' them (test run) or hands them to CleanClass (live run). The four branches of ApplyButton_Click
' cover single or listed class with single or listed server, and they repeat the same steps per
' server: BetaVerify when gIsBeta is set, site code from the gServerNameArray/gSiteCodeArray cache
' or a WMI query, fallbacks for GetDBName and GetSQLServer, a connection retry loop that can end
' in a GetLogin prompt, and a FrameworkSettings write. gENABLESWEEP is set at the start and read
' by every later step, and form controls stay disabled until the end of the handler.
Imports System.Data.SqlClient

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Everything runs synchronously on the UI thread inside this one call, so the form only
    ''' repaints at the explicit Refresh calls; a long list of servers keeps the window unresponsive
    ''' until the last one is done.
    ''' </summary>
    Private Sub ApplyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ApplyButton.Click
        Dim vClass, vServerName, vDBName, vServerSiteCode, vConnect As String
        Dim vClassKey As String
        Dim i, b, vReturn As Integer
        ' modCount holds the validation result: it starts at 1, and any failed check sets it to 0,
        ' which skips all four sweep branches while still writing the closing status line.
        Dim modCount As Integer = 1
        ' These are late-bound COM objects used for the WMI calls; their member calls are resolved
        ' at run time, which needs Option Strict off.
        Dim objLocator, objWSVC As Object
        Dim objNameSpace, objInstance, objProvider As Object
        Dim vAlternateDB, vSQLServer As String
        ' vConnectID drives the connection loop: 0 means not yet connected, 1 means a connection
        ' opened, and 2 means the user cancelled the GetLogin prompt.
        Dim vInt, vConnectID As Integer
        Dim objSQL As SqlConnection
        ' FlagCount only ever becomes 1, and only once at least one list item is checked; it is
        ' not a count of checked items.
        Dim FlagCount As Integer = 0
        Dim FlagState As Boolean
        Dim IsCheck As Boolean
        ' ErrorOccured is True when a server may be processed. It is set when gIsBeta is off, or
        ' when BetaVerify returns anything other than "Expired" or "Failed".
        Dim ErrorOccured As Boolean
        Dim vBetaComplete As String
        Dim vAnswer As MsgBoxResult

        ' b is used first as the index for scanning the checked list and later as the server list
        ' index in the list-server branches.
        b = 0
        FlagCount = 0
        FlagState = False
        ' Only Cursor.Current is set, which holds while this handler blocks the message loop; the
        ' default cursor is put back at the end of the handler.
        Cursor.Current = Cursors.WaitCursor

        ' Only a live run (CheckBox1 checked) asks for confirmation; a test run goes ahead as if
        ' Yes had been answered.
        If CheckBox1.Checked Then
            vAnswer = MsgBox("Are you SURE you want to proceed?", MsgBoxStyle.YesNo, "Confirm Site Sweep")
        Else
            vAnswer = MsgBoxResult.Yes
        End If

        If vAnswer = MsgBoxResult.Yes Then
            'Disabled form controls for duration of sweep
            GroupBox1.Enabled = False
            ' The controls that could change the inputs or start another run are disabled for the
            ' whole sweep, and the same set is re-enabled at the end.
            GroupBox2.Enabled = False
            ApplyButton.Enabled = False
            CloseButton.Enabled = False
            BounceCheckBox.Enabled = False
            CheckBox1.Enabled = False
            Button1.Enabled = False
            Button2.Enabled = False
            ' Forces a repaint now, so the disabled controls show before the long synchronous work
            ' starts.
            Me.Refresh()
            If CheckBox1.Checked Then
                ' gENABLESWEEP is the mode flag read everywhere below: 1 sends keys to CleanClass
                ' and allows BounceService, while 0 only writes what would be removed.
                gENABLESWEEP = 1
                WriteStatus("Starting LIVE run.")
            Else
                gENABLESWEEP = 0
                WriteStatus("Starting TEST run.")
            End If
            'Client side validation of form data
            If rbClassSelectSingle.Checked Then
                ' The class check runs first, and the server check below runs only if this one
                ' passed, so at most one message box appears per click.
                If ClassNameTextBox.Text.Length < 1 Then
                    MsgBox("A value needs to be entered in the Class Name text box.", MsgBoxStyle.Information, gApplicationName)
                    ClassNameTextBox.Focus()
                    modCount = 0
                End If
            Else
                For b = 0 To CheckedListBox1.Items.Count - 1
                    ' Assigning the CheckState to a Boolean makes Unchecked False and both Checked
                    ' and Indeterminate True, so indeterminate items count as selected.
                    FlagState = CheckedListBox1.GetItemCheckState(b)
                    If FlagState Then
                        FlagCount = 1
                    End If
                Next b
                ' This fails when nothing is checked or when the list is empty; FlagCount can only
                ' be 0 or 1 at this point.
                If FlagCount <> 1 Or CheckedListBox1.Items.Count < 1 Then
                    MsgBox("No classes have been selected to be removed.", MsgBoxStyle.Information, gApplicationName)
                    QueryServer.Focus()
                    modCount = 0
                End If
            End If
            If modCount = 1 Then
                If rbServerSelectSingle.Checked Then
                    If ServerNameTextBox.Text.Length < 1 Then
                        MsgBox("A value needs to be entered in the Server Name text box.", MsgBoxStyle.Information, gApplicationName)
                        ServerNameTextBox.Focus()
                        modCount = 0
                    End If
                Else
                    ' In list mode only the item count is checked; the server names themselves are
                    ' not validated until each one is processed.
                    If ServerListBox.Items.Count < 1 Then
                        MsgBox("There are no servers in the Server List", MsgBoxStyle.Information, gApplicationName)
                        ServerNameTextBox.Focus()
                        modCount = 0
                    End If
                End If
            End If
            If modCount = 1 Then
                b = 0
                i = 0
                vReturn = 0
                ErrorOccured = False
                ' The single-class reports name the typed class; the list branches set it per item.
                vClass = ClassNameTextBox.Text
                'Execute SQL cleanup with Client initiated single class removal and single server
                If rbClassSelectSingle.Checked And rbServerSelectSingle.Checked Then
                    ' Starts the connection loop in the not-connected state; the loop below runs
                    ' until this becomes 1 or 2.
                    vConnectID = 0
                    vServerName = ServerNameTextBox.Text
                    ' The name is upper-cased before the cache lookup. Array.IndexOf compares
                    ' strings exactly, so only an entry with the same case matches.
                    vServerName = vServerName.ToUpper
                    If gIsBeta Then
                        ' Only "Expired" and "Failed" stop this server, each with its own status
                        ' message; any other return lets processing continue.
                        vBetaComplete = BetaVerify(vServerName)
                        If vBetaComplete = "Expired" Then
                            WriteStatus("This Demo copy of " & gApplicationName & " has expired.  Licenses will be available" & vbNewLine & "for purchase at www.vendor.example.  Thank you!")
                        ElseIf vBetaComplete = "Failed" Then
                            WriteStatus("This Demo copy of " & gApplicationName & " was unable to verify the date/time on " & vServerName & ".  Please verify that you have" & vbNewLine & "appropriate privileges on the server.  Thank you!")
                        Else
                            ErrorOccured = True
                        End If
                    Else
                        ' With gIsBeta off, every server is processed without a BetaVerify call.
                        ErrorOccured = True
                    End If

                    If ErrorOccured Then

                        ' gServerNameArray and gSiteCodeArray are read as parallel arrays: the
                        ' index of the server name gives its site code, and a hit skips the WMI
                        ' query entirely.
                        vInt = Array.IndexOf(gServerNameArray, vServerName)
                        If vInt <> -1 Then
                            vServerSiteCode = gSiteCodeArray(vInt)
                        Else
                            Try
                                WriteStatus("Retrieving Site Code for " & vServerName & ".")
                                ' Late-bound WMI connects to the root/sms namespace on the named
                                ' server itself and reads sms_providerlocation to obtain the site
                                ' code.
                                objLocator = CreateObject("WbemScripting.SWbemLocator")
                                objNameSpace = objLocator.ConnectServer(vServerName, "root/sms")
                                objWSVC = objNameSpace.ExecQuery("Select * from sms_providerlocation")
                                ' Each returned provider overwrites the site code, so the last one
                                ' enumerated wins. With no rows the site code stays unset, and the
                                ' status line below shows it as empty because concatenating
                                ' Nothing yields an empty string.
                                If objWSVC.count > 0 Then
                                    For Each objProvider In objWSVC
                                        vServerSiteCode = objProvider.sitecode
                                    Next objProvider
                                End If
                                WriteStatus("Site code '" & vServerSiteCode & "' has been retrieved for " & vServerName & ".")
                            Catch ex As Exception
                                WriteStatus("Site Code for " & vServerName & " could not be retrieved.  Either the server is unavailable, or a Secondary Site.")
                                ' Any failure in the WMI calls, such as an unreachable server,
                                ' lands in this Catch, and vReturn = 1 skips all database steps
                                ' for this server.
                                vReturn = 1
                            End Try
                        End If

                        If vReturn = 0 Then
                            ' GetDBName and GetSQLServer report failure with the string "Failure".
                            ' The fallbacks then build the database name from the site code (site
                            ' code S01 gives SMS_S01) and use the server name itself as the SQL
                            ' host.
                            vDBName = GetDBName(vServerName)
                            If vDBName = "Failure" Then
                                vDBName = "SMS_" & vServerSiteCode
                            End If

                            vSQLServer = GetSQLServer(vServerName)
                            If vSQLServer = "Failure" Then
                                vSQLServer = vServerName
                            End If

                            ' SecureConnection selects the string for each attempt. Attempts 1 and
                            ' 2 use Windows authentication against vDBName and gAlternateDB,
                            ' attempts 3 and 4 use gSQLID/gSQLPW against the same two databases,
                            ' and any higher value prompts through GetLogin.
                            Dim SecureConnection As Integer = 1
                            vConnect = ""

                            While vConnectID = 0

                                Select Case SecureConnection

                                    Case 1
                                        ' gInstance is appended directly after the host name with
                                        ' no separator, so its value must already be in Data
                                        ' Source form.
                                        vConnect = "Data Source=" & vSQLServer & gInstance & ";Integrated Security=SSPI;" & "Initial Catalog=" & vDBName
                                    Case 2
                                        ' Attempts 2 and 4 use gAlternateDB as the catalog exactly
                                        ' as it stands; if Open fails, the loop simply moves on to
                                        ' the next attempt.
                                        vConnect = "Data Source=" & vSQLServer & gInstance & ";Integrated Security=SSPI;" & "Initial Catalog=" & gAlternateDB
                                    Case 3
                                        ' Cases 3 and 4 read gSQLID and gSQLPW afresh on every
                                        ' pass, so each round of the cycle uses whatever values
                                        ' those globals hold at that moment.
                                        vConnect = "user id=" & gSQLID & ";password=" & gSQLPW & ";Data Source=" & vSQLServer & gInstance & ";Initial Catalog=" & vDBName
                                    Case 4
                                        vConnect = "user id=" & gSQLID & ";password=" & gSQLPW & ";Data Source=" & vSQLServer & gInstance & ";Initial Catalog=" & gAlternateDB
                                    Case Else
                                        ' After four failed attempts this case asks for a login.
                                        ' Unless GetLogin returns "Cancelled", it resets the
                                        ' counter to 1 and tries the Windows-authentication string
                                        ' on vDBName once more; the increment below then moves the
                                        ' cycle on to attempt 2.
                                        vConnect = "Data Source=" & vSQLServer & gInstance & ";Integrated Security=SSPI;" & "Initial Catalog=" & vDBName
                                        If gAlternateDB = "none" Then
                                            ' GetLogin receives gAlternateDB unless it equals
                                            ' "none", in which case it receives the resolved
                                            ' vDBName; only a return of "Cancelled" is examined
                                            ' here.
                                            vAlternateDB = GetLogin(vSQLServer, vDBName, gSQLID)
                                        Else
                                            vAlternateDB = GetLogin(vSQLServer, gAlternateDB, gSQLID)
                                        End If
                                        If vAlternateDB = "Cancelled" Then
                                            ' Setting vConnectID to 2 both skips the connection
                                            ' attempt below and ends the loop; apart from a
                                            ' successful Open, this is the only way out.
                                            vConnectID = 2
                                        End If
                                        SecureConnection = 1
                                End Select

                                If vConnectID <> 2 Then
                                    Try
                                        ' Any failure to open, whether bad credentials or an
                                        ' unreachable host, is swallowed and counts as one failed
                                        ' attempt.
                                        objSQL = New SqlConnection(vConnect)
                                        objSQL.Open()
                                        vConnectID = 1
                                    Catch ex As Exception
                                        vConnectID = 0
                                    End Try
                                    ' Worked trace: if only the SQL-login string on vDBName works,
                                    ' attempts 1 and 2 fail and attempt 3 opens. vConnectID then
                                    ' becomes 1, the counter reaches 4, and the loop exits without
                                    ' using it.
                                    SecureConnection = SecureConnection + 1
                                End If

                            End While

                            ' vConnectID is 1 here unless the user cancelled, because the loop
                            ' only ends on 1 or 2.
                            If vConnectID <> 2 Then

                                ' The class name goes in as a parameter, so quotes or other
                                ' characters in it are sent as data rather than as SQL text.
                                Dim objGetClass As New SqlCommand("SELECT GroupKey FROM GroupMap where GroupClass = @GroupClass", objSQL)
                                objGetClass.Parameters.AddWithValue("@GroupClass", ClassNameTextBox.Text)
                                ' The reader opens before the WMI write below and stays open
                                ' through the row loop; it is closed before the connection is
                                ' disposed.
                                Dim objDSReader As SqlDataReader = objGetClass.ExecuteReader
                                Dim blnMoreData As Boolean = True

                                WriteStatus("Database located.  Retrieving class key for " & ClassNameTextBox.Text & ".")
                                ' Writes a FrameworkSettings instance with ID 1 into
                                ' root\cimv2\smsexpert, recording the server, database name, SQL
                                ' login and gUseSQL used for this sweep.
                                objNameSpace = GetObject("Winmgmts:root\cimv2\smsexpert")
                                objInstance = objNameSpace.Get("FrameworkSettings").SpawnInstance_()
                                objInstance.ID = 1
                                objInstance.PrimaryServer = vServerName.ToUpper
                                objInstance.AlternateDB = vDBName
                                objInstance.AlternateSQLID = gSQLID
                                objInstance.UseSQLSecurity = gUseSQL
                                objInstance.Put_()

                                ' The outer loop walks each result set through NextResult and the
                                ' inner loop each row in it; rows with a NULL key are skipped.
                                While (blnMoreData)
                                    While (objDSReader.Read())
                                        If Not objDSReader.IsDBNull(0) Then
                                            ' Str leaves a leading space on non-negative numbers,
                                            ' so a key of 42 becomes " 42", both in the status
                                            ' text and in the value passed to CleanClass.
                                            vClassKey = Str(objDSReader.GetInt32(0))
                                            If gENABLESWEEP = 0 Then
                                                WriteStatus("Class Removal TEST" & vbNewLine & "Class: " & vbTab & vClass & vbNewLine & "Key: " & vbTab & vClassKey & vbNewLine & "Site: " & vbTab & vServerName & "-" & vServerSiteCode)
                                            Else
                                                ' A live run calls CleanClass once per key row, so a
                                                ' class that maps to several GroupKey rows is
                                                ' cleaned once for each of them.
                                                CleanClass(vServerName, vServerSiteCode, vClassKey)
                                            End If
                                        End If
                                    End While
                                    blnMoreData = objDSReader.NextResult()
                                End While

                                objDSReader.Close()
                                ' Disposing the connection closes it; objSQL is not used again in
                                ' this branch.
                                objSQL.Dispose()

                                ' BounceService is called for SMS_Executive only on a live run,
                                ' and only once per server, after all of that server's keys are
                                ' handled.
                                If BounceCheckBox.CheckState = CheckState.Checked And gENABLESWEEP = 1 Then
                                    BounceService("SMS_Executive", vServerName)
                                End If
                            Else
                                ' Reached only when the user cancelled the login prompt for this
                                ' server.
                                WriteStatus("Failed to connect to SMS SQL Database on " & vServerName & ".")
                            End If

                        End If

                    End If

                ElseIf rbClassSelectSingle.Checked And rbServerSelectList.Checked Then

                    'Execute SQL cleanup with Client initiated single class removal and multiple server
                    For b = 0 To ServerListBox.Items.Count - 1
                        ' Items are read in list order, and each one goes through its own licence
                        ' check, site code lookup, connection and key query.
                        vServerName = ServerListBox.Items.Item(b)
                        If gIsBeta Then
                            vBetaComplete = BetaVerify(vServerName)
                            If vBetaComplete = "Expired" Then
                                WriteStatus("This Demo copy of " & gApplicationName & " has expired.  Licenses will be available" & vbNewLine & "for purchase at www.vendor.example.  Thank you!")
                            ElseIf vBetaComplete = "Failed" Then
                                WriteStatus("This Demo copy of " & gApplicationName & " was unable to verify the date/time on " & vServerName & ".  Please verify that you have" & vbNewLine & "appropriate privileges on the server.  Thank you!")
                            Else
                                ErrorOccured = True
                            End If
                        Else
                            ErrorOccured = True
                        End If

                        If ErrorOccured Then

                            ' vConnectID, vReturn and the site code start afresh for each server.
                            ' The previous server's values would skip the connection loop, skip
                            ' this server after a failed lookup, or name the wrong site.
                            vConnectID = 0
                            vReturn = 0
                            vServerSiteCode = Nothing
                            ' This is the same cache lookup as the single-server branch, but the
                            ' list name is used as stored, without upper-casing.
                            vInt = Array.IndexOf(gServerNameArray, vServerName)
                            If vInt <> -1 Then
                                vServerSiteCode = gSiteCodeArray(vInt)
                            Else
                                Try
                                    WriteStatus("Retrieving Site Code for " & vServerName & ".")
                                    objLocator = CreateObject("WbemScripting.SWbemLocator")
                                    objNameSpace = objLocator.ConnectServer(vServerName, "root/sms")
                                    objWSVC = objNameSpace.ExecQuery("Select * from sms_providerlocation")
                                    If objWSVC.count > 0 Then
                                        For Each objProvider In objWSVC
                                            vServerSiteCode = objProvider.sitecode
                                        Next objProvider
                                    End If

                                    'Retrieve Nett Framework location object and assign values
                                    objNameSpace = GetObject("Winmgmts:root\cimv2\smsexpert")
                                    ' When the site code comes from WMI, a ServerList instance
                                    ' pairing the upper-cased name and site code is written to
                                    ' root\cimv2\smsexpert. If the query returned no provider,
                                    ' vServerSiteCode is still Nothing, so ToUpper throws and the
                                    ' Catch reports the server as unreadable.
                                    objInstance = objNameSpace.Get("ServerList").SpawnInstance_
                                    objInstance.Name = vServerName.ToUpper
                                    objInstance.SiteCode = vServerSiteCode.ToUpper
                                    objInstance.Put_()
                                    WriteStatus("Site Code " & vServerSiteCode & " has been retrieved for " & vServerName & ".")
                                Catch ex As Exception
                                    WriteStatus("Site Code for " & vServerName & " could not be retrieved.  Either the server is unavailable, or a Secondary Site.")
                                    ' vReturn = 1 skips only this server; the loop moves on to the
                                    ' next list item.
                                    vReturn = 1
                                End Try
                            End If

                            If vReturn = 0 Then
                                ' Fallbacks as in the single-server branch, computed afresh for
                                ' each server in the list.
                                vDBName = GetDBName(vServerName)
                                If vDBName = "Failure" Then
                                    vDBName = "SMS_" & vServerSiteCode
                                End If

                                vSQLServer = GetSQLServer(vServerName)
                                If vSQLServer = "Failure" Then
                                    vSQLServer = vServerName
                                End If

                                Dim SecureConnection As Integer = 1
                                vConnect = ""

                                ' Same four-string cycle, with the GetLogin prompt after attempt
                                ' 4; a cancel here ends the loop for this server only.
                                While vConnectID = 0

                                    Select Case SecureConnection

                                        Case 1
                                            vConnect = "Data Source=" & vSQLServer & gInstance & ";Integrated Security=SSPI;" & "Initial Catalog=" & vDBName
                                        Case 2
                                            vConnect = "Data Source=" & vSQLServer & gInstance & ";Integrated Security=SSPI;" & "Initial Catalog=" & gAlternateDB
                                        Case 3
                                            vConnect = "user id=" & gSQLID & ";password=" & gSQLPW & ";Data Source=" & vSQLServer & gInstance & ";Initial Catalog=" & vDBName
                                        Case 4
                                            vConnect = "user id=" & gSQLID & ";password=" & gSQLPW & ";Data Source=" & vSQLServer & gInstance & ";Initial Catalog=" & gAlternateDB
                                        Case Else
                                            vConnect = "Data Source=" & vSQLServer & gInstance & ";Integrated Security=SSPI;" & "Initial Catalog=" & vDBName
                                            If gAlternateDB = "none" Then
                                                vAlternateDB = GetLogin(vSQLServer, vDBName, gSQLID)
                                            Else
                                                vAlternateDB = GetLogin(vSQLServer, gAlternateDB, gSQLID)
                                            End If
                                            If vAlternateDB = "Cancelled" Then
                                                vConnectID = 2
                                            End If
                                            SecureConnection = 1
                                    End Select

                                    If vConnectID <> 2 Then
                                        Try
                                            objSQL = New SqlConnection(vConnect)
                                            objSQL.Open()
                                            vConnectID = 1
                                        Catch ex As Exception
                                            vConnectID = 0
                                        End Try
                                        SecureConnection = SecureConnection + 1
                                    End If

                                End While

                                If vConnectID <> 2 Then
                                    ' Unlike the single-server branch, FrameworkSettings is
                                    ' written before the key query; each server writes ID 1 again
                                    ' with its own server and database values.
                                    WriteStatus("Retrieving class key for " & ClassNameTextBox.Text & ".")
                                    objNameSpace = GetObject("Winmgmts:root\cimv2\smsexpert")
                                    objInstance = objNameSpace.Get("FrameworkSettings").SpawnInstance_()
                                    objInstance.ID = 1
                                    objInstance.PrimaryServer = vServerName.ToUpper
                                    objInstance.AlternateDB = vDBName
                                    objInstance.AlternateSQLID = gSQLID
                                    objInstance.UseSQLSecurity = gUseSQL
                                    objInstance.Put_()

                                    ' The class name comes from the text box for every server,
                                    ' while the test report takes vClass, which was set from the
                                    ' same text box before the branches.
                                    Dim objGetClass As New SqlCommand("SELECT GroupKey FROM GroupMap where GroupClass = @GroupClass", objSQL)
                                    objGetClass.Parameters.AddWithValue("@GroupClass", ClassNameTextBox.Text)
                                    Dim objDSReader As SqlDataReader = objGetClass.ExecuteReader
                                    Dim blnMoreData As Boolean = True

                                    While (blnMoreData)
                                        While (objDSReader.Read())
                                            If Not objDSReader.IsDBNull(0) Then
                                                vClassKey = Str(objDSReader.GetInt32(0))
                                                If gENABLESWEEP = 0 Then
                                                    WriteStatus("Class Removal TEST" & vbNewLine & "Class: " & vbTab & vClass & vbNewLine & "Key: " & vbTab & vClassKey & vbNewLine & "Site: " & vbTab & vServerName & "-" & vServerSiteCode)
                                                Else
                                                    CleanClass(vServerName, vServerSiteCode, vClassKey)
                                                End If

                                            End If
                                        End While
                                        ' NextResult returns False after the last result set,
                                        ' which ends the outer loop for this server.
                                        blnMoreData = objDSReader.NextResult()
                                    End While

                                    objDSReader.Close()
                                    ' Each server's connection is disposed before the next list
                                    ' item opens its own.
                                    objSQL.Dispose()

                                    If BounceCheckBox.CheckState = CheckState.Checked And gENABLESWEEP = 1 Then
                                        BounceService("SMS_Executive", vServerName)
                                    End If
                                Else
                                    ' Reached only after a cancelled login prompt; the For loop
                                    ' still goes on to the next server.
                                    WriteStatus("Failed to connect to SMS SQL Database on " & vServerName & ".")
                                End If

                            End If

                        End If

                    Next b
                ElseIf rbClassSelectList.Checked And rbServerSelectSingle.Checked Then

                    'Execute SQL cleanup with multiple class removal and single server
                    vServerName = ServerNameTextBox.Text
                    ' vServerName is the text box value as typed, without the upper-casing used in
                    ' the single-class branch, so the exact-match cache lookup depends on the
                    ' typed case.
                    If gIsBeta Then
                        vBetaComplete = BetaVerify(vServerName)
                        If vBetaComplete = "Expired" Then
                            WriteStatus("This Demo copy of " & gApplicationName & " has expired.  Licenses will be available" & vbNewLine & "for purchase at www.vendor.example.  Thank you!")
                        ElseIf vBetaComplete = "Failed" Then
                            WriteStatus("This Demo copy of " & gApplicationName & " was unable to verify the date/time on " & vServerName & ".  Please verify that you have" & vbNewLine & "appropriate privileges on the server.  Thank you!")
                        Else
                            ErrorOccured = True
                        End If
                    Else
                        ErrorOccured = True
                    End If

                    If ErrorOccured Then

                        ' Same parallel-array lookup; a hit skips both the WMI query and the
                        ' ServerList write.
                        vInt = Array.IndexOf(gServerNameArray, vServerName)
                        If vInt <> -1 Then
                            vServerSiteCode = gSiteCodeArray(vInt)
                        Else
                            Try
                                WriteStatus("Retrieving Site Code for " & vServerName & ".")
                                objLocator = CreateObject("WbemScripting.SWbemLocator")
                                objNameSpace = objLocator.ConnectServer(vServerName, "root/sms")
                                objWSVC = objNameSpace.ExecQuery("Select * from sms_providerlocation")
                                If objWSVC.count > 0 Then
                                    For Each objProvider In objWSVC
                                        vServerSiteCode = objProvider.sitecode
                                    Next objProvider
                                End If

                                'Retrieve Nett Framework location object and assign values
                                objNameSpace = GetObject("Winmgmts:root\cimv2\smsexpert")
                                objInstance = objNameSpace.Get("ServerList").SpawnInstance_
                                objInstance.Name = vServerName.ToUpper
                                ' If no provider was returned, vServerSiteCode is still unset
                                ' here, so ToUpper throws and this server is reported as
                                ' unreadable.
                                objInstance.SiteCode = vServerSiteCode.ToUpper
                                objInstance.Put_()
                                WriteStatus("Site Code " & vServerSiteCode & " has been retrieved for " & vServerName & ".")

                            Catch ex As Exception
                                WriteStatus("Site Code for " & vServerName & " could not be retrieved.  Either the server is unavailable, or a Secondary Site.")
                                ' vReturn was zeroed before the branches, so this Catch is the
                                ' only place it becomes 1 in this branch.
                                vReturn = 1
                            End Try
                        End If

                        If vReturn = 0 Then
                            ' vConnectID is reset only once the site code is known, just before
                            ' the connection loop.
                            vConnectID = 0
                            vDBName = GetDBName(vServerName)
                            If vDBName = "Failure" Then
                                vDBName = "SMS_" & vServerSiteCode
                            End If

                            vSQLServer = GetSQLServer(vServerName)
                            If vSQLServer = "Failure" Then
                                vSQLServer = vServerName
                            End If

                            Dim SecureConnection As Integer = 1
                            vConnect = ""

                            While vConnectID = 0

                                Select Case SecureConnection

                                    Case 1
                                        vConnect = "Data Source=" & vSQLServer & gInstance & ";Integrated Security=SSPI;" & "Initial Catalog=" & vDBName
                                    Case 2
                                        vConnect = "Data Source=" & vSQLServer & gInstance & ";Integrated Security=SSPI;" & "Initial Catalog=" & gAlternateDB
                                    Case 3
                                        vConnect = "user id=" & gSQLID & ";password=" & gSQLPW & ";Data Source=" & vSQLServer & gInstance & ";Initial Catalog=" & vDBName
                                    Case 4
                                        vConnect = "user id=" & gSQLID & ";password=" & gSQLPW & ";Data Source=" & vSQLServer & gInstance & ";Initial Catalog=" & gAlternateDB
                                    Case Else
                                        vConnect = "Data Source=" & vSQLServer & gInstance & ";Integrated Security=SSPI;" & "Initial Catalog=" & vDBName
                                        If gAlternateDB = "none" Then
                                            vAlternateDB = GetLogin(vSQLServer, vDBName, gSQLID)
                                        Else
                                            vAlternateDB = GetLogin(vSQLServer, gAlternateDB, gSQLID)
                                        End If
                                        If vAlternateDB = "Cancelled" Then
                                            vConnectID = 2
                                        End If
                                        SecureConnection = 1
                                End Select
                                ' Logs every attempted connection string. The Replace masks the
                                ' password in cases 3 and 4, whose strings contain ";password="
                                ' followed by gSQLPW and a semicolon; strings without a password
                                ' pass through unchanged.
                                WriteStatus("ConnectString: " & Replace(vConnect, ";password=" & gSQLPW & ";", ";password=*****;"))

                                If vConnectID <> 2 Then
                                    Try
                                        objSQL = New SqlConnection(vConnect)
                                        objSQL.Open()
                                        vConnectID = 1
                                    Catch ex As Exception
                                        vConnectID = 0
                                    End Try
                                    SecureConnection = SecureConnection + 1
                                End If

                            End While

                            If vConnectID <> 2 Then
                                Dim blnMoreData As Boolean = True
                                ' gPrimaryServer is set only in this branch; the other three
                                ' branches leave it as it was.
                                gPrimaryServer = vServerName.ToUpper

                                'Retrieve Nett Framework location object and assign values
                                objNameSpace = GetObject("Winmgmts:root\cimv2\smsexpert")
                                objInstance = objNameSpace.Get("FrameworkSettings").SpawnInstance_()
                                objInstance.ID = 1
                                objInstance.PrimaryServer = vServerName.ToUpper
                                objInstance.AlternateDB = vDBName
                                objInstance.AlternateSQLID = gSQLID
                                objInstance.UseSQLSecurity = gUseSQL
                                objInstance.Put_()

                                'Loop through list of classes to send to Cleanup process
                                For i = 0 To CheckedListBox1.Items.Count - 1

                                    ' GetItemCheckState becomes a Boolean here, so indeterminate
                                    ' items count as checked, just as in the validation loop.
                                    IsCheck = CheckedListBox1.GetItemCheckState(i)
                                    vClass = CheckedListBox1.Items(i)

                                    ' And evaluates both sides; an empty item text is skipped even
                                    ' when its box is checked.
                                    If vClass.Length > 0 And IsCheck Then

                                        ' Each class gets a new command on the one open
                                        ' connection. Its reader must be closed before the next
                                        ' ExecuteReader, because a SqlConnection without multiple
                                        ' active result sets allows only one open reader at a
                                        ' time.
                                        Dim objGetClass As New SqlCommand("SELECT GroupKey FROM GroupMap where GroupClass = @GroupClass", objSQL)
                                        objGetClass.Parameters.AddWithValue("@GroupClass", vClass)
                                        Dim objDSReader As SqlDataReader = objGetClass.ExecuteReader
                                        blnMoreData = True
                                        ' Cleared for each class; it is only assigned from
                                        ' non-NULL rows of this class's query.
                                        vClassKey = ""

                                        Do While (blnMoreData = True)
                                            Do While (objDSReader.Read())
                                                If Not objDSReader.IsDBNull(0) Then
                                                    vClassKey = Str(objDSReader.GetInt32(0))
                                                    If gENABLESWEEP = 0 Then
                                                        WriteStatus("Class Removal TEST" & vbNewLine & "Class: " & vbTab & vClass & vbNewLine & "Key: " & vbTab & vClassKey & vbNewLine & "Site: " & vbTab & vServerName & "-" & vServerSiteCode)
                                                    Else
                                                        ' Live runs log each key before it is passed to
                                                        ' CleanClass, with one call per row.
                                                        WriteStatus("Class Key retrieved for: " & vClass & " - " & vClassKey & ".")
                                                        CleanClass(vServerName, vServerSiteCode, vClassKey)
                                                    End If
                                                End If
                                            Loop

                                            blnMoreData = objDSReader.NextResult()
                                        Loop

                                        ' Closing here frees the connection for the next checked
                                        ' class's reader.
                                        objDSReader.Close()
                                    End If
                                Next i

                                ' The connection is disposed once, after every checked class is
                                ' handled; the optional SMS_Executive call then runs once for this
                                ' single server.
                                objSQL.Dispose()
                                If BounceCheckBox.CheckState = CheckState.Checked And gENABLESWEEP = 1 Then
                                    BounceService("SMS_Executive", vServerName)
                                End If
                            Else
                                WriteStatus("Failed to connect to SMS SQL Database on " & vServerName & ".")
                            End If
                        End If

                    End If

                Else

                    'Execute SQL cleanup with multiple class removal and multiple server
                    For b = 0 To ServerListBox.Items.Count - 1

                        ' Every listed server gets the full checked-class list, so n servers and k
                        ' checked classes mean up to n times k key queries.
                        vServerName = ServerListBox.Items.Item(b)
                        If gIsBeta Then
                            vBetaComplete = BetaVerify(vServerName)
                            If vBetaComplete = "Expired" Then
                                WriteStatus("This Demo copy of " & gApplicationName & " has expired.  Licenses will be available" & vbNewLine & "for purchase at www.vendor.example.  Thank you!")
                            ElseIf vBetaComplete = "Failed" Then
                                WriteStatus("This Demo copy of " & gApplicationName & " was unable to verify the date/time on " & vServerName & ".  Please verify that you have" & vbNewLine & "appropriate privileges on the server.  Thank you!")
                            Else
                                ErrorOccured = True
                            End If
                        Else
                            ErrorOccured = True
                        End If

                        If ErrorOccured Then

                            ' vReturn and the site code are reset for each server; vConnectID is
                            ' reset further down, just before the connection loop.
                            vReturn = 0
                            vServerSiteCode = Nothing
                            vInt = Array.IndexOf(gServerNameArray, vServerName)
                            If vInt <> -1 Then
                                vServerSiteCode = gSiteCodeArray(vInt)
                            Else
                                Try
                                    WriteStatus("Retrieving Site Code for " & vServerName & ".")
                                    objLocator = CreateObject("WbemScripting.SWbemLocator")
                                    objNameSpace = objLocator.ConnectServer(vServerName, "root/sms")
                                    objWSVC = objNameSpace.ExecQuery("Select * from sms_providerlocation")
                                    If objWSVC.count > 0 Then
                                        For Each objProvider In objWSVC
                                            vServerSiteCode = objProvider.sitecode
                                        Next objProvider
                                    End If
                                    'Retrieve Nett Framework location object and assign values
                                    objNameSpace = GetObject("Winmgmts:root\cimv2\smsexpert")
                                    ' ServerList is written only for servers whose site code came
                                    ' from WMI; cached servers skip this write.
                                    objInstance = objNameSpace.Get("ServerList").SpawnInstance_
                                    objInstance.Name = vServerName.ToUpper
                                    objInstance.SiteCode = vServerSiteCode.ToUpper
                                    objInstance.Put_()
                                    WriteStatus("Site Code " & vServerSiteCode & " has been retrieved for " & vServerName & ".")
                                Catch ex As Exception
                                    WriteStatus("Site Code for " & vServerName & " could not be retrieved.  Either the server is unavailable, or a Secondary Site.")
                                    vReturn = 1
                                End Try
                            End If

                            If vReturn = 0 Then
                                ' Reset here so each server's connection loop starts from the
                                ' not-connected state.
                                vConnectID = 0
                                vDBName = GetDBName(vServerName)
                                If vDBName = "Failure" Then
                                    vDBName = "SMS_" & vServerSiteCode
                                End If

                                vSQLServer = GetSQLServer(vServerName)
                                If vSQLServer = "Failure" Then
                                    vSQLServer = vServerName
                                End If

                                Dim SecureConnection As Integer = 1
                                vConnect = ""

                                ' Connection loop for this server; cancelling the login prompt
                                ' skips only this server's classes.
                                While vConnectID = 0

                                    Select Case SecureConnection

                                        Case 1
                                            vConnect = "Data Source=" & vSQLServer & gInstance & ";Integrated Security=SSPI;" & "Initial Catalog=" & vDBName
                                        Case 2
                                            vConnect = "Data Source=" & vSQLServer & gInstance & ";Integrated Security=SSPI;" & "Initial Catalog=" & gAlternateDB
                                        Case 3
                                            vConnect = "user id=" & gSQLID & ";password=" & gSQLPW & ";Data Source=" & vSQLServer & gInstance & ";Initial Catalog=" & vDBName
                                        Case 4
                                            vConnect = "user id=" & gSQLID & ";password=" & gSQLPW & ";Data Source=" & vSQLServer & gInstance & ";Initial Catalog=" & gAlternateDB
                                        Case Else
                                            vConnect = "Data Source=" & vSQLServer & gInstance & ";Integrated Security=SSPI;" & "Initial Catalog=" & vDBName
                                            If gAlternateDB = "none" Then
                                                vAlternateDB = GetLogin(vSQLServer, vDBName, gSQLID)
                                            Else
                                                vAlternateDB = GetLogin(vSQLServer, gAlternateDB, gSQLID)
                                            End If
                                            If vAlternateDB = "Cancelled" Then
                                                vConnectID = 2
                                            End If
                                            SecureConnection = 1
                                    End Select

                                    If vConnectID <> 2 Then
                                        Try
                                            objSQL = New SqlConnection(vConnect)
                                            objSQL.Open()
                                            vConnectID = 1
                                        Catch ex As Exception
                                            vConnectID = 0
                                        End Try
                                        SecureConnection = SecureConnection + 1
                                    End If

                                End While

                                If vConnectID <> 2 Then

                                    Dim blnMoreData As Boolean = True

                                    'Retrieve Nett Framework location object and assign values
                                    objNameSpace = GetObject("Winmgmts:root\cimv2\smsexpert")
                                    ' FrameworkSettings ID 1 is written once per connected server,
                                    ' before its classes are queried.
                                    objInstance = objNameSpace.Get("FrameworkSettings").SpawnInstance_()
                                    objInstance.ID = 1
                                    objInstance.PrimaryServer = vServerName.ToUpper
                                    objInstance.AlternateDB = vDBName
                                    objInstance.AlternateSQLID = gSQLID
                                    objInstance.UseSQLSecurity = gUseSQL
                                    objInstance.Put_()

                                    'Loop through list of classes to send to Cleanup process
                                    For i = 0 To CheckedListBox1.Items.Count - 1
                                        ' The checked state is read afresh for each server, but
                                        ' the controls are disabled, so the selection cannot
                                        ' change during the run.
                                        IsCheck = CheckedListBox1.GetItemCheckState(i)
                                        vClass = CheckedListBox1.Items(i)

                                        If vClass.Length > 0 And IsCheck Then
                                            Dim objGetClass As New SqlCommand("SELECT GroupKey FROM GroupMap where GroupClass = @GroupClass", objSQL)
                                            objGetClass.Parameters.AddWithValue("@GroupClass", vClass)
                                            Dim objDSReader As SqlDataReader = objGetClass.ExecuteReader
                                            blnMoreData = True
                                            vClassKey = ""

                                            While (blnMoreData)
                                                While (objDSReader.Read())
                                                    If Not objDSReader.IsDBNull(0) Then
                                                        vClassKey = Str(objDSReader.GetInt32(0))
                                                        If gENABLESWEEP = 0 Then
                                                            ' The test report here begins "TEST Class Removal",
                                                            ' while the other branches begin "Class Removal
                                                            ' TEST".
                                                            WriteStatus("TEST Class Removal" & vbNewLine & "Class: " & vbTab & vClass & vbNewLine & "Key: " & vbTab & vClassKey & vbNewLine & "Site: " & vbTab & vServerName & "-" & vServerSiteCode)
                                                        Else
                                                            WriteStatus("Class Key retrieved for " & vClass & " - " & vClassKey & ".")
                                                            CleanClass(vServerName, vServerSiteCode, vClassKey)
                                                        End If
                                                    End If
                                                End While
                                                blnMoreData = objDSReader.NextResult()
                                            End While

                                            ' Closed for each class so that the next class's
                                            ' ExecuteReader can use the same connection.
                                            objDSReader.Close()
                                        End If
                                    Next i

                                    ' The connection is disposed after this server's classes are
                                    ' done; the next list item opens a new one.
                                    objSQL.Dispose()
                                    If BounceCheckBox.CheckState = CheckState.Checked And gENABLESWEEP = 1 Then
                                        BounceService("SMS_Executive", vServerName)
                                    End If
                                Else
                                    WriteStatus("Failed to connect to SMS SQL Database on " & vServerName & ".")
                                End If

                            End If

                        End If

                    Next b
                End If

            End If

            ' This closing line is written whenever the run went ahead, whether or not validation
            ' passed or any server connected.
            If gENABLESWEEP = 0 Then
                WriteStatus("TEST run has successfully completed.")
            Else
                WriteStatus("Class removal has been successful!")
            End If
        Else
            ' Reached only when a live run's confirmation was answered No; nothing was queried or
            ' changed.
            WriteStatus("No classes deleted.  Task cancelled by user.")
        End If

        ' These lines sit after the If, so the controls are re-enabled on both the confirmed and
        ' the cancelled path.
        GroupBox1.Enabled = True
        GroupBox2.Enabled = True
        ApplyButton.Enabled = True
        CloseButton.Enabled = True
        BounceCheckBox.Enabled = True
        CheckBox1.Enabled = True
        Button1.Enabled = True
        Button2.Enabled = True

        ' The search is run only when QueryServer has text, is enabled and gENABLESWEEP is 1. On
        ' the cancelled path gENABLESWEEP is not set by this handler, so it keeps whatever value
        ' it already had.
        If QueryServer.Text.Length > 0 And QueryServer.Enabled And gENABLESWEEP = 1 Then
            SearchButton.PerformClick()
        End If

        ' Restores the default cursor and repaints so the re-enabled controls show.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Me.Refresh()

    End Sub

End Class
