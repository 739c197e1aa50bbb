Imports System.Text

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    '--------------------------------------------------------------
    '-  FORM-LEVEL VARIABLES
    '--------------------------------------------------------------

    '--------------------------------------------------------------
    '-  Variables that must be set before code is built
    '--------------------------------------------------------------


    '------------------------------------
    '- Cleanup Client Classes
    '------------------------------------

    Private Sub CleanClass(ByVal servername As String, ByVal sitecode As String, ByVal classid As String)

        Dim ConnectionString As Object = ""
        Dim connection As SqlClient.SqlConnection
        Dim SpecificTableName As String
        Dim command As SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader
        Dim RowCounter As Integer
        Dim hasrows As Boolean
        Dim dbname As String
        Dim connectionstatus As Object = 0
        Dim grpclass As String
        Dim grpname As String
        Dim histtablename As String
        Dim tablealias As String
        Dim settingsInstance
        Dim connectionAttempt As Object = 1
        Dim rowdata As String
        'SET WORKING CONSOLE TO READ FROM THE SERVER'S SQL CLIENT
        dbname = GetDBName(servername) 'Call common function GetDBName


        ' This falls back to "SMS_" plus the site code when GetDBName reports "Failure".
        If dbname = "Failure" Then dbname = "SMS_" & sitecode 'In case GetDBName could not ascertain the DB name

        Dim sqlserver As String = GetSQLServer(servername)
        'In case the call to return the true primary server fails
        If sqlserver = "Failure" Then sqlserver = servername

        ' connectionstatus is 0 while not connected, 1 once a connection is open, and 2 when the
        ' login prompt was cancelled. connectionAttempt 1 to 4 tries Windows login on dbname, then
        ' on gAlternateDB, then SQL login on each. The loop exits only on an open connection or a
        ' cancel.
        Do Until connectionstatus <> 0

            Select Case connectionAttempt
                Case 1
                    ConnectionString = "Data Source=" & sqlserver & gInstance & ";Integrated Security=SSPI;Initial Catalog=" & dbname
                Case 2
                    ConnectionString = "Data Source=" & sqlserver & gInstance & ";Integrated Security=SSPI;" & "Initial Catalog=" & gAlternateDB
                Case 3
                    ConnectionString = "user id=" & gSQLID & ";password=" & gSQLPW & ";Data Source=" & sqlserver & gInstance & ";Initial Catalog=" & dbname
                Case 4
                    ConnectionString = "user id=" & gSQLID & ";password=" & gSQLPW & ";Data Source=" & sqlserver & gInstance & ";Initial Catalog=" & gAlternateDB
                ' After the four automatic tries fail, the user is prompted. connectionAttempt is
                ' set back to 1 and then incremented below, so the case 1 string is tried now and
                ' cases 2 to 4 follow on the next passes.
                Case Else
                    'If dbname is used in first attempt than query the database for login.
                    'If this does not work, then the automatic process has failed so use the errordirect.
                    'If an alternate database name was specifically provided by the user use it.  No need to query by the errordirect.
                    ConnectionString = "Data Source=" & sqlserver & gInstance & ";Integrated Security=SSPI;Initial Catalog=" & dbname
                    If gAlternateDB = "none" Then
                        rowdata = CStr(GetLogin(sqlserver, dbname, gSQLID))
                    Else
                        rowdata = CStr(GetLogin(sqlserver, gAlternateDB, gSQLID))
                    End If
                    ' "Cancelled" is the only way out of the loop without a connection. Any other
                    ' answer starts another round of attempts.
                    If rowdata = "Cancelled" Then connectionstatus = 2
                    connectionAttempt = 1
            End Select


            'exit connection string check to prevent infinate loop...very bad
            If connectionstatus <> 2 Then

                Try

                    connection = New SqlClient.SqlConnection(ConnectionString)
                    connection.Open()
                    connectionstatus = 1

                Catch ex As Exception

                    connectionstatus = 0

                End Try

                ' This is skipped after a cancel, so connectionAttempt is not advanced past the
                ' prompt case.
                connectionAttempt += 1

            End If

        Loop

        ' Everything below needs the connection opened above.
        If connectionstatus <> 2 Then
            Dim tempclassid As Integer
            ' Convert.ToInt32 throws on a non-numeric classid. Rendering the Integer back with
            ' CStr means only a number goes into the query text.
            tempclassid = Convert.ToInt32(classid)

            '1)  GROUPMAP TABLE - Query Server for SpecificTableName based on GroupKey. Does not follow naming convention for groupmap table.
            '                     Also query for GroupName so related instances can be revoked.
            command = New SqlClient.SqlCommand("Select GroupName, SpecificTableName, GroupClass, HistoryTableName from GroupMap where GroupKey = " & CStr(tempclassid), connection)
            reader = command.ExecuteReader

            'Set variables needed to REVOKE related instances

            Dim manProv
            ' This writes the FrameworkSettings instance with ID 1. SearchButton_Click writes the
            ' same ID with the same fields, so the last caller's server and database settings are
            ' the ones stored.
            manProv = GetObject("Winmgmts:root\cimv2\smsexpert")
            settingsInstance = manProv.Get("FrameworkSettings").SpawnInstance_()
            settingsInstance.ID = 1
            settingsInstance.PrimaryServer = servername.ToUpper
            settingsInstance.AlternateDB = dbname
            settingsInstance.AlternateSQLID = gSQLID
            settingsInstance.UseSQLSecurity = gUseSQL
            settingsInstance.Put_()

            hasrows = True
            RowCounter = 0

            'Loop through data reader
            Do While hasrows

                ' If more than one GroupMap row has this key, the values of the last non-empty row
                ' are kept. RowCounter counts all such rows.
                Do While reader.Read()

                    rowdata = Trim(reader(0).ToString) 'the first field should alway be groupname

                    'If rowdata has length, then a row has been returned that has data in its first field
                    If Not reader.IsDBNull(0) And rowdata.Length > 0 Then

                        grpname = reader.GetString(0)
                        SpecificTableName = reader.GetString(1)
                        grpclass = reader.GetString(2)
                        histtablename = reader.GetString(3)

                        RowCounter += 1

                    End If

                Loop

                hasrows = reader.NextResult()

            Loop

            reader.Close()

            ' With no GroupMap row, nothing is dropped or deleted.
            If RowCounter > 0 Then

                Dim TrimmedTableName As String
                Dim tsview As String
                Dim tsviewh As String
                Dim tsgroup As String
                Dim tsgrouphist As String
                Dim tsgroupeh As String
                Dim tsgroupproc As String
                Dim tshistproc As String
                Dim delProg As Boolean = False
                Dim delGroupHist As Boolean = False
                Dim delViewG As Boolean = False
                Dim delViewGH As Boolean = False
                Dim delProgProc As Boolean = False
                Dim delHistProc As Boolean = False

                'SET TABLE NAME VARIABLES
                TrimmedTableName = SpecificTableName 'the user wants to use the default table
                tablealias = histtablename
                tshistproc = "d" & SpecificTableName
                tsgroupproc = "p" & SpecificTableName

                'Format tables based on the suffix of the group class because it can be different than the specificname
                If Mid(grpclass, 1, 10) = "MICROSOFT|" Then
                    Dim tsgrouphist_temp As String 'table name prior to replacing "." and "-"

                    ' This takes the text between the first ten characters and the last "|". For
                    ' "MICROSOFT|DISK|1.0" the last "|" is at index 14, so Mid reads 4 characters
                    ' from position 11 and gives "DISK".
                    tsgrouphist_temp = Mid(grpclass, 11, (grpclass.LastIndexOf("|") - 10))
                    ' The 24-character cut also carries into tsgroup, tsgrouphist and tsgroupeh
                    ' below, so the WMI class names use the shortened text too.
                    If tsgrouphist_temp.Length > 24 Then
                        tsgrouphist_temp = tsgrouphist_temp.Substring(0, 24)
                        tsview = "v_GS_" & tsgrouphist_temp
                        tsviewh = "v_HS_" & tsgrouphist_temp
                    Else
                        tsview = "v_GS_" & tsgrouphist_temp
                        tsviewh = "v_HS_" & tsgrouphist_temp
                    End If
                    tsgroup = "SMS_G_SYSTEM_" & tsgrouphist_temp
                    tsgrouphist = "SMS_GH_SYSTEM_" & tsgrouphist_temp
                    tsgroupeh = "SMS_GEH_SYSTEM_" & tsgrouphist_temp
                Else
                    Dim tsgrouphist_temp As String 'table name prior to replacing "." and "-"

                    ' The start is the underscore itself, because LastIndexOf is zero-based and
                    ' Mid is one-based. For "Disk_DATA1" the piece is "_DATA1" and the view is
                    ' "v_GS_Disk1". For "Disk_DATA" the piece is five characters and the view gets
                    ' "0". If the name has no "_", Mid gets a start of 0 and throws.
                    tsgrouphist_temp = Mid(SpecificTableName, (SpecificTableName.LastIndexOf("_") + 1), 6)
                    If tsgrouphist_temp.Length = 5 Then 'If the device version string is truncated, account for it when creating the group name
                        tsview = "v_GS_" & Mid(SpecificTableName, 1, SpecificTableName.LastIndexOf("_")) & "0"
                        tsviewh = "v_HS_" & Mid(SpecificTableName, 1, SpecificTableName.LastIndexOf("_")) & "0"
                    Else
                        tsview = "v_GS_" & Mid(SpecificTableName, 1, SpecificTableName.LastIndexOf("_")) & Mid(tsgrouphist_temp, 6, 1)
                        tsviewh = "v_HS_" & Mid(SpecificTableName, 1, SpecificTableName.LastIndexOf("_")) & Mid(tsgrouphist_temp, 6, 1)
                    End If

                    'Perform the table name conversion.
                    tsgrouphist_temp = grpclass.Replace("|", "_")
                    tsgrouphist_temp = tsgrouphist_temp.Replace(".", "_")
                    tsgrouphist_temp = tsgrouphist_temp.Replace("-", "_")
                    tsgrouphist_temp = tsgrouphist_temp.Replace("/", "")
                    Do While tsgrouphist_temp.IndexOf(" ") > -1
                        tsgrouphist_temp = tsgrouphist_temp.Remove(tsgrouphist_temp.IndexOf(" "), 1)
                    Loop
                    Do While tsgrouphist_temp.IndexOf(",") > -1
                        tsgrouphist_temp = tsgrouphist_temp.Remove(tsgrouphist_temp.IndexOf(","), 1)
                    Loop
                    tsgroup = "SMS_G_SYSTEM_" & tsgrouphist_temp
                    tsgrouphist = "SMS_GH_SYSTEM_" & tsgrouphist_temp
                    tsgroupeh = "SMS_GEH_SYSTEM_" & tsgrouphist_temp
                End If

                'Query the database to find all objects created

                Dim objectCount As Integer = 0
                ' Only names that exist come back from this lookup, so each DROP below targets an
                ' object known to be present. The three WMI class names are not part of this
                ' check.
                command = New SqlClient.SqlCommand("Select Name from sysobjects where (name = @tablename) OR (name = @alias) OR (name = @histproc) OR (name = @groupproc) OR (name = @view) OR (name = @histview)", connection)
                command.Parameters.AddWithValue("@tablename", TrimmedTableName)
                command.Parameters.AddWithValue("@alias", tablealias)
                command.Parameters.AddWithValue("@histproc", tshistproc)
                command.Parameters.AddWithValue("@groupproc", tsgroupproc)
                command.Parameters.AddWithValue("@view", tsview)
                command.Parameters.AddWithValue("@histview", tsviewh)
                reader = command.ExecuteReader

                hasrows = True

                'Loop through data reader
                Do While hasrows

                    Do While reader.Read()

                        rowdata = Trim(reader(0)) 'the first field should alway be groupname

                        'If rowdata has length, then a row has been returned that has data in its first field
                        If Not reader.IsDBNull(0) And rowdata.Length > 0 Then

                            ' Select Case takes the first match. If two derived names are equal,
                            ' only the earlier flag is set for that row.
                            Select Case reader.GetString(0)

                                Case TrimmedTableName
                                    delProg = True
                                Case tablealias
                                    delGroupHist = True
                                Case tsview
                                    delViewG = True
                                Case tsviewh
                                    delViewGH = True
                                Case tshistproc
                                    delHistProc = True
                                Case tsgroupproc
                                    delProgProc = True

                            End Select

                            objectCount = objectCount + 1

                        End If

                    Loop

                    hasrows = reader.NextResult()

                Loop

                reader.Close()
                'Query the objects found and delete those objects.

                If objectCount > 0 Then

                    ' The tables are dropped first, then the views, then the procedures. No Try
                    ' surrounds these, so a failed drop leaves this method before the GroupMap row
                    ' is deleted.
                    If delProg Then
                        ' Doubling "]" keeps the whole name inside one bracketed identifier.
                        command = New SqlClient.SqlCommand("Drop Table [" & TrimmedTableName.Replace("]", "]]") & "]", connection)
                        command.ExecuteNonQuery()
                    End If
                    If delGroupHist Then
                        command = New SqlClient.SqlCommand("Drop Table [" & tablealias.Replace("]", "]]") & "]", connection)
                        command.ExecuteNonQuery()
                    End If
                    If delViewG Then
                        command = New SqlClient.SqlCommand("Drop View [" & tsview.Replace("]", "]]") & "]", connection)
                        command.ExecuteNonQuery()
                    End If
                    If delViewGH Then
                        command = New SqlClient.SqlCommand("Drop View [" & tsviewh.Replace("]", "]]") & "]", connection)
                        command.ExecuteNonQuery()
                    End If
                    If delHistProc Then
                        command = New SqlClient.SqlCommand("Drop Procedure [" & tshistproc.Replace("]", "]]") & "]", connection)
                        command.ExecuteNonQuery()
                    End If
                    If delProgProc Then
                        command = New SqlClient.SqlCommand("Drop Procedure [" & tsgroupproc.Replace("]", "]]") & "]", connection)
                        command.ExecuteNonQuery()
                    End If

                Else

                    WriteStatus("No system objects found for this class ID.")

                End If

                '3) DELETE FROM GROUPMAP
                'delete the instance from the GroupMap table
                Try

                    ' The mapping row is deleted even when no database objects were found. A
                    ' failure here is only reported, and the WMI step still runs.
                    command = New SqlClient.SqlCommand("Delete From GroupMap where GroupKey = " & CStr(tempclassid), connection)
                    command.ExecuteNonQuery()

                Catch ex As Exception

                    WriteStatus("Error delete from GroupMap where GroupKey = " & CStr(tempclassid))

                End Try

                'Done modifying the database
                connection.Dispose()

                'Delete classes from WMI
                Dim tempLoc, objWMI, objColl

                Try

                    WriteStatus("Eliminating classes from WMI on " & servername & ".  Please wait...")

                    tempLoc = CreateObject("WbemScripting.SWbemLocator")
                    ' The classes live in the site namespace built from sitecode, on the server as
                    ' entered rather than the SQL server.
                    objWMI = tempLoc.ConnectServer(servername, "root/sms/site_" & sitecode)

                    ' The three classes are deleted in order. A failure on one skips the rest and
                    ' the success message.
                    objColl = objWMI.Get(tsgroup)
                    objColl.Delete_()

                    objColl = objWMI.Get(tsgrouphist)
                    objColl.Delete_()

                    objColl = objWMI.Get(tsgroupeh)
                    objColl.Delete_()

                    WriteStatus(grpname & " has been removed.")

                Catch err As Exception

                    WriteStatus("Error deleting classes from Server WMI " & err.Message)

                End Try


            Else

                WriteStatus("No Data for that ClassID could be retrieved.")
                connection.Dispose()

            End If

        End If

    End Sub


    Private Sub SearchButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SearchButton.Click

        'VARIABLE DECLARATION
        Dim ConnectionString As String = ""
        Dim servername As String = QueryServer.Text
        Dim connection As SqlClient.SqlConnection
        Dim command As SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader
        Dim hasrows As Boolean
        Dim dbname As String
        Dim connectionstatus As Integer = 0
        Dim grpclass As String
        Dim settingsInstance
        Dim connectionAttempt
        Dim rowdata As String
        Dim sitecode As String
        Dim getSiteCode As Integer = 0


        'CONVERT THE SERVER NAME TO UPPER CASE
        QueryServer.Text = QueryServer.Text.ToUpper

        If servername.Length > 0 Then

            'Query to find Site Code
            Dim serverIndex As Integer
            ' servername holds the text as typed, before the box was upper-cased. This lookup
            ' therefore matches the typed case. A hit reads the same index from gSiteCodeArray, so
            ' the two arrays must stay aligned.
            serverIndex = Array.IndexOf(gServerNameArray, servername)

            If serverIndex <> -1 Then 'sitecode is already retrieved
                sitecode = gSiteCodeArray(serverIndex)
            Else 'get sitecode
                Try

                    WriteStatus("Retrieving Site Code for " & servername & ".")
                    Dim tempLoc, objWMI, ColInst, instance
                    tempLoc = CreateObject("WbemScripting.SWbemLocator")
                    objWMI = tempLoc.ConnectServer(servername, "root/sms")
                    ColInst = objWMI.ExecQuery("Select * from sms_providerlocation")
                    ' With several provider locations, the last site code is kept. With none,
                    ' sitecode stays unset and retrieval still continues.
                    If ColInst.count > 0 Then

                        For Each instance In ColInst
                            sitecode = instance.sitecode
                        Next

                    End If
                    WriteStatus("Site Code " & sitecode & " found for " & servername & ".")

                Catch noSiteCode As Exception
                    WriteStatus("Warning:  No Site Code retrieved.  Verify that the server is a Primary Site Server.")
                    ' A nonzero getSiteCode stops the class retrieval below.
                    getSiteCode = 1
                End Try
            End If

            If getSiteCode = 0 Then 'proceed with class retrieval

                ' The box is filled only after a site code lookup has not failed.
                ServerNameTextBox.Text = servername.ToUpper  'THIS IS AWAYS, ALWAYS THE PRIMARY SERVER ENTERED
                'GET DATABASE NAME
                dbname = GetDBName(servername) 'Call common function GetDBName

                ' This is the same database-name fallback as in CleanClass.
                If dbname = "Failure" Then dbname = "SMS_" & sitecode 'In case GetDBName could not ascertain the DB name

                Dim sqlserver As String = GetSQLServer(servername)
                'In case the call to return the true primary server fails
                If sqlserver = "Failure" Then sqlserver = servername

                connectionAttempt = 1
                ConnectionString = ""

                Do Until connectionstatus <> 0

                    Select Case connectionAttempt
                        Case 1
                            ConnectionString = "Data Source=" & sqlserver & gInstance & ";Integrated Security=SSPI;Initial Catalog=" & dbname
                        Case 2
                            ConnectionString = "Data Source=" & sqlserver & gInstance & ";Integrated Security=SSPI;" & "Initial Catalog=" & gAlternateDB
                        Case 3
                            ConnectionString = "user id=" & gSQLID & ";password=" & gSQLPW & ";Data Source=" & sqlserver & gInstance & ";Initial Catalog=" & dbname
                        Case 4
                            ConnectionString = "user id=" & gSQLID & ";password=" & gSQLPW & ";Data Source=" & sqlserver & gInstance & ";Initial Catalog=" & gAlternateDB
                        Case Else

                            ConnectionString = "Data Source=" & sqlserver & gInstance & ";Integrated Security=SSPI;Initial Catalog=" & dbname
                            If gAlternateDB = "none" Then
                                rowdata = CStr(GetLogin(sqlserver, dbname, gSQLID))
                            Else
                                rowdata = CStr(GetLogin(sqlserver, gAlternateDB, gSQLID))
                            End If

                            If rowdata = "Cancelled" Then connectionstatus = 2

                            connectionAttempt = 1

                    End Select

                    If connectionstatus <> 2 Then

                        Try

                            connection = New SqlClient.SqlConnection(ConnectionString)
                            connection.Open()
                            connectionstatus = 1

                        Catch ex As Exception

                            connectionstatus = 0

                        End Try

                        connectionAttempt += 1

                    End If

                Loop

                If connectionstatus <> 2 Then

                    '1) QUERY CLIENT CLASSES
                    WriteStatus("Connection Established.  Loading classes...")
                    command = New SqlClient.SqlCommand("SELECT GroupClass FROM GroupMap", connection)
                    reader = command.ExecuteReader

                    'Set variables needed to REVOKE related instances
                    hasrows = True
                    ' This records the server the class list was loaded from.
                    gPrimaryServer = servername.ToUpper

                    Dim manProv
                    manProv = GetObject("Winmgmts:root\cimv2\smsexpert")
                    settingsInstance = manProv.Get("FrameworkSettings").SpawnInstance_()
                    settingsInstance.ID = 1
                    settingsInstance.PrimaryServer = servername.ToUpper
                    settingsInstance.AlternateDB = dbname
                    settingsInstance.AlternateSQLID = gSQLID
                    settingsInstance.UseSQLSecurity = gUseSQL
                    settingsInstance.Put_()

                    'FILL IN THE CHECKED LISTBOX CONTROL
                    CheckedListBox1.BeginUpdate()

                    ' The list is emptied first, so it only ever shows the classes from the last
                    ' server queried.
                    Do While CheckedListBox1.Items.Count > 0

                        CheckedListBox1.Items.RemoveAt(0)

                    Loop

                    'Loop through data reader
                    Do While hasrows

                        Do While reader.Read()

                            rowdata = Trim(reader(0).ToString) 'the first field should alway be groupname

                            'If rowdata has length, then a row has been returned that has data in its first field
                            If Not reader.IsDBNull(0) And rowdata.Length > 0 And rowdata <> "System" And rowdata <> "Workstation Status" Then

                                grpclass = reader.GetString(0)
                                CheckedListBox1.Items.Add(grpclass)
                            End If

                        Loop

                        hasrows = reader.NextResult()

                    Loop


                    ' This pairs with BeginUpdate, so the list redraws once after all items are
                    ' added.
                    CheckedListBox1.EndUpdate()
                    reader.Close()

                    'DISPOSE OF THE CONNECTION OBJECT
                    connection.Dispose()
                    WriteStatus("Class Query is complete.")

                End If

            End If
        Else

            MsgBox("Please enter a Server Name in the text box beside this button.")
            QueryServer.Focus()

        End If

    End Sub

End Class
