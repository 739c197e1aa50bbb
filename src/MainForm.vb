' Builds the main window: the constructor creates the designer controls, calls MibeNexInit, and
' then puts the keyboard focus in the QueryServer text box. The class also holds shared state for
' the rest of the partial class: a shared instance string, two server and site arrays, login
' settings, WMI CIM type codes and trial-expiry fields. Every field starts with its declared
' default before InitializeComponent runs.
Option Explicit On
Imports System
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form


#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        ' initialize globals
        Call MibeNexInit()
        ' This must come after InitializeComponent, because QueryServer is Nothing until that call
        ' creates it.
        Me.QueryServer.Focus()
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The disposing flag is True when Dispose is called explicitly and False when the
        ' finalizer calls it, so the contained components are released only on an explicit call.
        If disposing Then
            ' components stays Nothing when the designer added no container-owned components, so
            ' this check prevents a null reference.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base Form cleanup runs in both cases, whatever the value of disposing.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses elsewhere in the partial class bind to these controls;
    ''' InitializeComponent assigns them.
    ''' </summary>
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents ApplyButton As System.Windows.Forms.Button
    Friend WithEvents TORDAVIKLink As System.Windows.Forms.LinkLabel
    Friend WithEvents CopyrightLabel As System.Windows.Forms.Label
    Friend WithEvents RemServer As System.Windows.Forms.Button
    Friend WithEvents AddServer As System.Windows.Forms.Button
    Friend WithEvents SearchButton As System.Windows.Forms.Button
    Friend WithEvents ClassNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ServerNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ClearServer As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents StatusBox As System.Windows.Forms.TextBox
    Friend WithEvents CheckedListBox1 As System.Windows.Forms.CheckedListBox
    Friend WithEvents ServerListBox As System.Windows.Forms.ListBox
    Friend WithEvents rbClassSelectSingle As System.Windows.Forms.RadioButton
    Friend WithEvents rbClassSelectList As System.Windows.Forms.RadioButton
    Friend WithEvents rbServerSelectSingle As System.Windows.Forms.RadioButton
    Friend WithEvents rbServerSelectList As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents QueryServer As System.Windows.Forms.TextBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents CheckBox4 As System.Windows.Forms.CheckBox
    Friend WithEvents PictureLeft As System.Windows.Forms.PictureBox
    Friend WithEvents PictureUp As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents BounceCheckBox As System.Windows.Forms.CheckBox

#End Region

    'MainForm is a partial class; this part holds the global
    'constants and variables.
    Public Shared gInstance As String = ""
    ''' <summary>
    ''' Fields typed Object are late-bound, so operations on them are resolved at run time.
    ''' </summary>
    Private gApplicationName As Object = "Site Sweeper"
    Private gMessage As String
    Private gENABLESWEEP As Object = 0
    ''' <summary>
    ''' A VB array bound of 30 gives 31 slots, indexed 0 through 30; both arrays declare the same
    ''' bound.
    ''' </summary>
    Private gServerNameArray(30) As String
    Private gSiteCodeArray(30) As String
    Private gAlternateDB As Object = "none"
    '
    ' Login globals
    Private gUseSQL As Boolean = False
    ''' <summary>
    ''' The SQL ID defaults to the text "none", while the password defaults to an empty string.
    ''' </summary>
    Private gSQLID As String = "none"
    Private gSQLPW As String = ""
    Private gPrimaryServer As String = ""
    Private gloginerror As String = ""
    '
    ' define wbem types and constants for WMI access
    Private wbemCimtypeSint16 As Object = 2
    Private wbemCimtypeSint32 As Object = 3
    Private wbemCimtypeReal32 As Object = 4
    Private wbemCimtypeReal64 As Object = 5
    Private wbemCimtypeString As Object = 8
    Private wbemCimtypeBoolean As Object = 11
    Private wbemCimtypeObject As Object = 13
    Private wbemCimtypeSint8 As Object = 16
    Private wbemCimtypeUint8 As Object = 17
    Private wbemCimtypeUint16 As Object = 18
    Private wbemCimtypeUint32 As Object = 19
    Private wbemCimtypeSint64 As Object = 20
    Private wbemCimtypeUint64 As Object = 21
    Private wbemCimtypeDateTime As Object = 101
    Private wbemCimtypeReference As Object = 102
    Private wbemCimtypeChar16 As Object = 103
    '
    ' expire date for trial purposes
    Private gIsBeta As Boolean = False
    Private gExpireYear As String = "2006"
    Private gExpireMonth As String = "07"
    Private gExpireDay As String = "30"
    '


End Class
