Option Strict Off
Option Explicit On 
Imports Microsoft.VisualBasic

Partial Public Class MainForm
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Sets the window title, applies the trial check, then loads servers and settings from the
	''' root/cimv2/SMSExpert WMI namespace, creating it when it is absent.
	''' </summary>
	Private Sub MibeNexInit()
		Dim i As Integer
		Dim n As Integer
		Dim WMILocal As Object
		Dim WMIConnect As Object
		Dim WMIResults As Object
		Dim WMIRow As Object
		Dim WMIFrameworkSettings As Object
		Dim rc As Integer
		Dim WbemNamespace As Object
		Dim Buildn As String
		Dim WbemSettings As Object
		'-----------
		If gIsBeta = True Then
			Buildn = BetaVerify("")
			' Only "Expired" and "Failed" disable Apply; any other result leaves it enabled.
			If Buildn = "Expired" Then
				MsgBox("This Demo copy of " & gApplicationName & " has expired.  Licenses will be available" & vbNewLine & "for purchase at www.licensing-store.example.  Thank you!", MsgBoxStyle.Exclamation, gApplicationName)
				ApplyButton.Enabled = False
			ElseIf Buildn = "Failed" Then 
				MsgBox("This Demo copy of " & gApplicationName & " was unable to verify the current local date/time.  Please verify that you have" & vbNewLine & "local admin privileges.  Thank you!", MsgBoxStyle.Exclamation, gApplicationName)
				ApplyButton.Enabled = False
			End If
			' The title gets the expiry date for every trial copy, expired or not.
			gApplicationName = gApplicationName & " - DEMO - Expires:  " & gExpireMonth & "/" & gExpireDay & "/" & gExpireYear
		End If
		Me.Text = gApplicationName
		'-----------

		'initialize gServerNameArray
		For n = 0 To UBound(gServerNameArray)
			gServerNameArray(n) = ""
			gSiteCodeArray(n) = ""
		Next n


		'get base objects from WMI
		WMILocal = CreateObject("WbemScripting.SWbemLocator")
		Try
			WMIConnect = WMILocal.ConnectServer("", "root/cimv2")
			WMIResults = WMIConnect.ExecQuery("Select * from __Namespace")
			' rc stays 0 if no SMSExpert namespace is listed or the connection throws, so both
			' cases lead to creating the namespace below.
			If WMIResults.count > 0 Then
				for each WMIRow in WMIResults
					if WMIRow.Name = "SMSExpert" Then
						rc = 1
					end if
				next
			End if
		Catch e as Exception
			MsgBox("Warning:  Unable to connect to local WMI." & vbnewline & "Error Message:  " & e.message)
		End Try


		'create SMSExpert WMI space if not there
		If rc = 0 Then
			CreateX("SMSExpert")
			CreateX("AppClasses")
		Else
			'if the class and tables are there, open them and fill up the collections
			i = 0
			Try

				WMIConnect = WMILocal.ConnectServer("", "root/cimv2/SMSExpert")
				WMIResults = WMIConnect.ExecQuery("Select * from ServerList")
				If WMIResults.count > 0 Then
					for each WMIRow in WMIResults
						Dim ServerName as String
						Dim SiteCode as String
						
						ServerName = WMIRow.Name
						SiteCode = WMIRow.SiteCode

						ServerListBox.Items.Add(ServerName.ToUpper)

                        ' Rows with site code "???" still appear in the list box but are not
                        ' stored; i counts only stored rows, so the arrays stay packed from index
                        ' 0.
                        If SiteCode <> "???" Then
                            ' The arrays grow when more servers are stored than their 31 places.
                            If i > UBound(gServerNameArray) Then
                                ReDim Preserve gServerNameArray(i)
                                ReDim Preserve gSiteCodeArray(i)
                            End If
                            gServerNameArray(i) = ServerName
                            gSiteCodeArray(i) = SiteCode

                            i += 1
                        End If
                    next
				end if

				'get primaryserver value from WMI"
				WMIResults = WMIConnect.ExecQuery("Select * from FrameworkSettings where id = 1")
				If WMIResults.count > 0 Then
					for each WMIRow in WMIResults
						gPrimaryServer = WMIRow.primaryserver
						QueryServer.text = gPrimaryServer
						ServerNameTextBox.Text = gPrimaryServer
						gAlternateDB = WMIRow.AlternateDB
						' Missing values are stored as "none", and with no SQL ID, SQL security is
						' off whatever the stored flag says.
						IF WMIRow.AlternateDB = nothing Then gAlternateDB = "none"
						gSQLID = WMIRow.AlternateSQLID
						If gSQLID = Nothing Then
							gSQLID = "none"
							gUseSQL = false
						Else
							gUseSQL = WMIRow.UseSQLSecurity
						End if
					next
				End if

			Catch e as Exception
				WriteStatus("Unable to obtain application properties.")

				WriteStatus("Reinitializing Framework Settings.")

				' Any failure above deletes FrameworkSettings, when there is one, and rebuilds it
				' with defaults; values already read before the failure stay in effect.
				Try
					WMIFrameworkSettings = GetObject("winmgmts://./root/cimv2/SMSExpert:FrameworkSettings")
					WMIFrameworkSettings.Delete_
				Catch ex As Exception
				End Try
				WbemNamespace = getobject("Winmgmts:root\cimv2\smsexpert")
				WbemSettings = WbemNamespace.Get()
				WbemSettings.Path_.Class = "FrameworkSettings"
				WbemSettings.Properties_.add("ID", wbemCimtypeUint32)
				WbemSettings.Properties_.add("PrimaryServer", wbemCimtypeString)
				WbemSettings.Properties_.add("AlternateDB", wbemCimtypeString)
				WbemSettings.Properties_.add("AlternateSQLID", wbemCimtypeString)
				WbemSettings.Properties_.add("UseSQLSecurity", wbemCimtypeBoolean)
				' Marking ID as the key lets the default instance be found as id = 1.
				WbemSettings.Properties_("ID").Qualifiers_.add("key",True)
				WbemSettings.Put_

				WbemSettings = WbemNamespace.Get("FrameworkSettings").SpawnInstance_
				WbemSettings.ID = 1 
				WbemSettings.PrimaryServer = "" 
				WbemSettings.AlternateDB = "" 
				WbemSettings.AlternateSQLID = "" 
				WbemSettings.UseSQLSecurity = false 
				WbemSettings.Put_
			End Try
		End If

		'insert pieces of fun
		rbClassSelectSingle.Checked = True
		rbServerSelectSingle.Checked = True
		rbClassSelectList.checked = True

		QueryServer.Focus()
	End Sub

End Class
