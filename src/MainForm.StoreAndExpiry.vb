' Creates a custom WMI namespace holding two classes and a default settings record, and checks a
' server's clock against a stored expiry date. CreateX acts only when given "SMSExpert". It
' creates the namespace under root/cimv2, defines ServerList and FrameworkSettings in it, then
' saves FrameworkSettings instance ID 1 with empty strings and False. BetaVerify reads the
' operating system's LocalDateTime from the given server over WMI. It compares year, month and day
' in turn with gExpireYear, gExpireMonth and gExpireDay, and returns the text "Verified",
' "Expired" or "Failed".
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    Private Sub CreateX(ByVal vName As String)
        If vName = "SMSExpert" Then
            Dim vRoot As Object
            vRoot = CreateObject("WbemScripting.SWbemLocator")
            Dim vNameSpaces As Object
            Dim vNamespace As Object
            Dim vClassSet As Object
            Dim vInstance As Object

            vNameSpaces = vRoot.ConnectServer("", "root/cimv2")
            vNamespace = vNameSpaces.Get("__Namespace").SpawnInstance_()
            vNamespace.Name = "SMSExpert"
            ' The namespace must be committed here, because the GetObject call below binds to it
            ' by path.
            vNamespace.Put_()

            vInstance = GetObject("Winmgmts:root\cimv2\smsexpert")
            vClassSet = vInstance.Get()
            vClassSet.Path_.Class = "ServerList"
            vClassSet.Properties_.add("Name", wbemCimtypeString)
            vClassSet.Properties_.add("SiteCode", wbemCimtypeString)
            ' The key qualifier makes Name the identity of each ServerList instance.
            vClassSet.Properties_("Name").Qualifiers_.add("key", True)
            vClassSet.Put_()

            vClassSet = vInstance.Get()
            vClassSet.Path_.Class = "FrameworkSettings"
            vClassSet.Properties_.add("ID", wbemCimtypeUint32)
            vClassSet.Properties_.add("PrimaryServer", wbemCimtypeString)
            vClassSet.Properties_.add("AlternateDB", wbemCimtypeString)
            vClassSet.Properties_.add("AlternateSQLID", wbemCimtypeString)
            vClassSet.Properties_.add("UseSQLSecurity", wbemCimtypeBoolean)
            vClassSet.Properties_("ID").Qualifiers_.add("key", True)
            vClassSet.Put_()

            ' The instance can only be spawned from the class after the Put_ above has stored that
            ' class.
            vClassSet = vInstance.Get("FrameworkSettings").SpawnInstance_()
            vClassSet.ID = 1
            vClassSet.PrimaryServer = ""
            vClassSet.AlternateDB = ""
            vClassSet.AlternateSQLID = ""
            vClassSet.UseSQLSecurity = False
            vClassSet.Put_()
        End If
    End Sub

    Private Function BetaVerify(ByVal server As String) As Object
        Dim objWMIService As Object
        Dim colItems As Object
        Dim objWMIQuery As Object
        Dim objItem As Object

        Dim CurrentDateTime As Object
        Dim curStringDate As Object
        Dim curYear As Object
        Dim curMonth As Object
        Dim curDay As Object

        Try
            objWMIService = CreateObject("WbemScripting.SWbemLocator")
            objWMIQuery = objWMIService.ConnectServer(server, "root/cimv2")
            colItems = objWMIQuery.ExecQuery("Select * from win32_OperatingSystem")

            ' If several rows come back, the last one's LocalDateTime is kept. If none come back,
            ' CurrentDateTime stays Nothing, so ToString below throws and the Catch returns
            ' "Failed".
            For Each objItem In colItems
                CurrentDateTime = objItem.LocalDateTime
            Next

            ' Release Objects
            objWMIService = Nothing
            objWMIQuery = Nothing
            colItems = Nothing
            objItem = Nothing


            ' Verify Dates
            curStringDate = CurrentDateTime.ToString
            ' LocalDateTime uses the DMTF layout, which begins yyyymmdd, so characters 1-4, 5-6
            ' and 7-8 give the year, month and day.
            curYear = Mid(curStringDate, 1, 4)
            curMonth = Mid(curStringDate, 5, 2)
            curDay = Mid(curStringDate, 7, 2)
            If curYear < gExpireYear Then
                Return "Verified"
            ElseIf curYear = gExpireYear Then
                If curMonth < gExpireMonth Then
                    Return "Verified"
                ElseIf curMonth = gExpireMonth Then
                    ' A day equal to gExpireDay still returns "Verified", so the expiry day itself
                    ' is allowed.
                    If curDay <= gExpireDay Then
                        Return "Verified"
                    Else
                        Return "Expired"
                    End If
                Else
                    Return "Expired"
                End If
            Else
                Return "Expired"
            End If

        Catch serr As Exception
            ' Any error, such as a failed connection or a missing timestamp, gives "Failed", which
            ' callers can tell apart from "Expired".
            Return "Failed"
        End Try

    End Function
End Class
