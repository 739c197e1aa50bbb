' STAND-IN, not the real thing: a small replacement for Windows Management Instrumentation (the
' WbemScripting scripting objects and the "winmgmts:" moniker) on this machine and on the SMS
' site servers, which are not to be had here. It keeps a repository of plain text files on disk
' (see README.md, "WMI stand-in"): one folder per server, one folder per namespace and one file
' per class. Only the members that Site Sweeper calls are here.
Imports System.Dynamic
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace Global.SiteSweep

    ''' <summary>
    ''' Takes the program's unqualified GetObject calls before Microsoft.VisualBasic's, binding
    ''' "winmgmts:" monikers to the repository; any other path goes on to Microsoft.VisualBasic.
    ''' </summary>
    Public Module WmiMonikers
        Public Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
            ' Only a //server/ prefix with forward slashes is read as a server name. Windows'
            ' moniker also takes \\server\ and a {security settings}! part before the path; either
            ' one lands in the namespace group here, and ConnectServer then throws "Invalid
            ' namespace".
            Dim m As Match = Regex.Match(If(PathName, ""), "^winmgmts:(?://([^/\\]*)[/\\])?([^:]*)(?::(.*))?$", RegexOptions.IgnoreCase)
            If Not m.Success Then Return Interaction.GetObject(PathName, [Class])
            ' An empty namespace, as with a bare "winmgmts:", connects to the server's own folder
            ' rather than to root/cimv2. On Windows, an empty namespace gives the default
            ' namespace.
            Dim services As SWbemServices = New SWbemLocator().ConnectServer(m.Groups(1).Value, m.Groups(2).Value)
            If m.Groups(3).Success Then Return services.Get(m.Groups(3).Value)
            Return services
        End Function
    End Module

    ''' <summary>The repository on disk: the folder that SITESWEEP_WMI_ROOT names.</summary>
    Friend Module WmiRepository
        Friend Const LocalServer As String = "localhost"

        Friend Function RootFolder() As String
            Dim root As String = Environment.GetEnvironmentVariable("SITESWEEP_WMI_ROOT")
            If String.IsNullOrEmpty(root) Then
                root = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SiteSweep", "wmi")
            End If
            Return root
        End Function

        ''' <summary>The entry of folder whose name matches name without regard to case, or Nothing.</summary>
        Friend Function FindEntry(ByVal folder As String, ByVal name As String, ByVal isFolder As Boolean) As String
            If Not Directory.Exists(folder) Then Return Nothing
            Dim entries As String() = If(isFolder, Directory.GetDirectories(folder), Directory.GetFiles(folder))
            For Each entry As String In entries
                If String.Equals(Path.GetFileName(entry), name, StringComparison.OrdinalIgnoreCase) Then Return entry
            Next
            Return Nothing
        End Function

        Friend Function WmiError(ByVal message As String) As COMException
            ' Every error here is a COMException with the constructor's default HRESULT, so
            ' Err.Number and ErrorCode are the same for all of them. On Windows each WMI failure
            ' carries its own code.
            Return New COMException(message)
        End Function
    End Module

    <ProgId("WbemScripting.SWbemLocator")>
    Public Class SWbemLocator
        ''' <summary>
        ''' Connects to a namespace of a server. "" and "." are this machine, whose root/cimv2
        ''' always exists; an unknown server or namespace throws.
        ''' </summary>
        Public Function ConnectServer(Optional ByVal strServer As String = "", Optional ByVal strNamespace As String = "root/cimv2") As SWbemServices
            Dim local As Boolean = strServer = "" OrElse strServer = "."
            Dim server As String = If(local, LocalServer, strServer)
            Dim parts As String() = strNamespace.Split(New Char() {"/"c, "\"c}, StringSplitOptions.RemoveEmptyEntries)
            If local AndAlso String.Join("/", parts).Equals("root/cimv2", StringComparison.OrdinalIgnoreCase) Then
                Directory.CreateDirectory(Path.Combine(If(FindEntry(RootFolder(), server, True), Path.Combine(RootFolder(), server)), "root", "cimv2"))
            End If
            Dim folder As String = FindEntry(RootFolder(), server, True)
            If folder Is Nothing Then Throw WmiError("The RPC server is unavailable. (" & strServer & ")")
            For Each part As String In parts
                folder = FindEntry(folder, part, True)
                If folder Is Nothing Then Throw WmiError("Invalid namespace " & strNamespace)
            Next
            Return New SWbemServices(folder)
        End Function
    End Class

    ''' <summary>A connection to one namespace: its folder in the repository.</summary>
    Public Class SWbemServices
        Friend ReadOnly Folder As String

        Friend Sub New(ByVal folder As String)
            Me.Folder = folder
        End Sub

        ''' <summary>"Select * from Class", optionally with "where prop = value".</summary>
        Public Function ExecQuery(ByVal strQuery As String) As SWbemObjectSet
            Dim m As Match = Regex.Match(strQuery, "^\s*select\s+\*\s+from\s+(\w+)(?:\s+where\s+(\w+)\s*=\s*(.*?))?\s*$", RegexOptions.IgnoreCase)
            ' A bad query or an unknown class throws here, during ExecQuery. With WMI's default
            ' flags, ExecQuery returns at once and such errors surface only when the set is
            ' enumerated.
            If Not m.Success Then Throw WmiError("Invalid query: " & strQuery)
            Dim found As New List(Of SWbemObject)
            For Each instance As SWbemObject In Me.Get(m.Groups(1).Value).Instances()
                If Not m.Groups(2).Success OrElse String.Equals(CStr(instance.Value(m.Groups(2).Value)), m.Groups(3).Value.Trim("'"c, """"c), StringComparison.OrdinalIgnoreCase) Then
                    found.Add(instance)
                End If
            Next
            Return New SWbemObjectSet(found)
        End Function

        ''' <summary>
        ''' Get() gives a new class to define; Get("Class") a class; Get("Class.Key='value'") one
        ''' instance.
        ''' </summary>
        Public Function [Get](Optional ByVal strObjectPath As String = "") As SWbemObject
            If strObjectPath = "" Then Return New SWbemObject(Me, "", True)
            Dim m As Match = Regex.Match(strObjectPath, "^(\w+)(?:\.(.*))?$")
            If Not m.Success Then Throw WmiError("Invalid object path " & strObjectPath)
            Dim wmiClass As SWbemObject = SWbemObject.Load(Me, m.Groups(1).Value)
            If Not m.Groups(2).Success Then Return wmiClass
            Dim keys As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each key As Match In Regex.Matches(m.Groups(2).Value, "(\w+)\s*=\s*(?:'([^']*)'|""([^""]*)""|([^,]*))")
                keys(key.Groups(1).Value) = key.Groups(2).Value & key.Groups(3).Value & key.Groups(4).Value
            Next
            For Each instance As SWbemObject In wmiClass.Instances()
                If instance.Matches(keys) Then Return instance
            Next
            Throw WmiError("Not found: " & strObjectPath)
        End Function
    End Class

    ''' <summary>The result of a query: Count and For Each.</summary>
    Public Class SWbemObjectSet
        Implements IEnumerable
        Private ReadOnly items As List(Of SWbemObject)

        Friend Sub New(ByVal items As List(Of SWbemObject))
            Me.items = items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public Class SWbemObjectPath
        Private ReadOnly owner As SWbemObject

        Friend Sub New(ByVal owner As SWbemObject)
            Me.owner = owner
        End Sub

        Public Property [Class] As String
            Get
                Return owner.ClassName
            End Get
            Set(ByVal value As String)
                owner.ClassName = value
            End Set
        End Property
    End Class

    Public Class SWbemProperty
        Public ReadOnly Name As String
        Public ReadOnly CIMType As Integer
        Public IsKey As Boolean
        Public ReadOnly Property Qualifiers_ As SWbemQualifierSet

        Friend Sub New(ByVal name As String, ByVal cimType As Integer)
            Me.Name = name
            Me.CIMType = cimType
            Qualifiers_ = New SWbemQualifierSet(Me)
        End Sub

        ''' <summary>The text form of a value as the class file holds it, typed on the way back.</summary>
        Friend Function Parse(ByVal text As String) As Object
            Select Case CIMType
                Case 11
                    Return CBool(text)
                Case 2, 3, 16, 17, 18, 19
                    Return CInt(text)
                Case 20, 21
                    Return CLng(text)
                Case Else
                    Return text
            End Select
        End Function
    End Class

    Public Class SWbemQualifierSet
        Private ReadOnly owner As SWbemProperty

        Friend Sub New(ByVal owner As SWbemProperty)
            Me.owner = owner
        End Sub

        ''' <summary>Only the "key" qualifier has a meaning here.</summary>
        Public Sub Add(ByVal strName As String, ByVal varVal As Object)
            ' Every qualifier other than "key" is dropped. On Windows, SWbemQualifierSet.Add
            ' stores each qualifier and its value.
            If String.Equals(strName, "key", StringComparison.OrdinalIgnoreCase) Then owner.IsKey = CBool(varVal)
        End Sub
    End Class

    Public Class SWbemPropertySet
        Friend ReadOnly Items As New List(Of SWbemProperty)

        Public Function Add(ByVal strName As String, ByVal iCimType As Integer) As SWbemProperty
            Dim existing As SWbemProperty = Find(strName)
            If existing IsNot Nothing Then Items.Remove(existing)
            Items.Add(New SWbemProperty(strName, iCimType))
            Return Items(Items.Count - 1)
        End Function

        Default Public ReadOnly Property Item(ByVal strName As String) As SWbemProperty
            Get
                Dim found As SWbemProperty = Find(strName)
                If found Is Nothing Then Throw WmiError("Not found: property " & strName)
                Return found
            End Get
        End Property

        Friend Function Find(ByVal name As String) As SWbemProperty
            Return Items.Find(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>
    ''' A class or an instance. An instance's properties are read and written by name, without
    ''' regard to case, through late binding.
    ''' </summary>
    Public Class SWbemObject
        Inherits DynamicObject

        Private ReadOnly services As SWbemServices
        Private ReadOnly isClass As Boolean
        Friend ClassName As String
        Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property Properties_ As New SWbemPropertySet
        Public ReadOnly Property Path_ As SWbemObjectPath

        Friend Sub New(ByVal services As SWbemServices, ByVal className As String, ByVal isClass As Boolean)
            Me.services = services
            Me.ClassName = className
            Me.isClass = isClass
            Path_ = New SWbemObjectPath(Me)
        End Sub

        Private ReadOnly Property IsNamespace As Boolean
            Get
                Return String.Equals(ClassName, "__Namespace", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Private ReadOnly Property FilePath As String
            Get
                Return If(FindEntry(services.Folder, ClassName & ".txt", False), Path.Combine(services.Folder, ClassName & ".txt"))
            End Get
        End Property

        ''' <summary>Reads a class, its definition and its instances, from its file.</summary>
        Friend Shared Function Load(ByVal services As SWbemServices, ByVal className As String) As SWbemObject
            Dim wmiClass As New SWbemObject(services, className, True)
            If wmiClass.IsNamespace Then
                wmiClass.Properties_.Add("Name", 8).IsKey = True
                Return wmiClass
            End If
            If FindEntry(services.Folder, className & ".txt", False) Is Nothing Then Throw WmiError("Not found: class " & className)
            Dim current As SWbemObject = Nothing
            For Each line As String In File.ReadAllLines(wmiClass.FilePath)
                Dim text As String = line.Trim()
                If text = "[class]" Then
                    current = Nothing
                ElseIf text = "[instance]" Then
                    current = wmiClass.SpawnInstance_()
                    current.origin = wmiClass.loaded.Count
                    wmiClass.loaded.Add(current)
                ElseIf text.Contains("=") AndAlso Not text.StartsWith("#") Then
                    Dim name As String = text.Substring(0, text.IndexOf("=")).Trim()
                    Dim value As String = text.Substring(text.IndexOf("=") + 1).Trim()
                    If current Is Nothing Then
                        Dim words As String() = value.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                        wmiClass.Properties_.Add(name, If(words.Length > 0, CInt(words(0)), 8)).IsKey = Array.IndexOf(words, "key") > 0
                    Else
                        current.Value(name) = If(current.Properties_.Find(name), New SWbemProperty(name, 8)).Parse(value)
                    End If
                End If
            Next
            Return wmiClass
        End Function

        Private ReadOnly loaded As New List(Of SWbemObject)
        ''' <summary>Where an instance read from its file stood there; a class without keys finds it so.</summary>
        Private origin As Integer = -1

        ''' <summary>The instances of this class (for __Namespace, the child namespaces).</summary>
        Friend Function Instances() As List(Of SWbemObject)
            If Not IsNamespace Then Return loaded
            Dim children As New List(Of SWbemObject)
            For Each folder As String In Directory.GetDirectories(services.Folder)
                Dim child As SWbemObject = SpawnInstance_()
                child.Value("Name") = Path.GetFileName(folder)
                children.Add(child)
            Next
            Return children
        End Function

        Friend Property Value(ByVal name As String) As Object
            Get
                Dim result As Object = Nothing
                values.TryGetValue(name, result)
                Return result
            End Get
            Set(ByVal value As Object)
                Dim defined As SWbemProperty = Properties_.Find(name)
                values(If(defined Is Nothing, name, defined.Name)) = value
            End Set
        End Property

        Friend Function Matches(ByVal keys As Dictionary(Of String, Object)) As Boolean
            For Each key As KeyValuePair(Of String, Object) In keys
                If Not String.Equals(CStr(Value(key.Key)), CStr(key.Value), StringComparison.OrdinalIgnoreCase) Then Return False
            Next
            Return True
        End Function

        Private Function KeyValues() As Dictionary(Of String, Object)
            Dim keys As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each p As SWbemProperty In Properties_.Items
                If p.IsKey Then keys(p.Name) = Value(p.Name)
            Next
            Return keys
        End Function

        Public Function SpawnInstance_() As SWbemObject
            Dim instance As New SWbemObject(services, ClassName, False)
            instance.Properties_.Items.AddRange(Properties_.Items)
            Return instance
        End Function

        ''' <summary>
        ''' A class saves its definition and keeps its instances; an instance is added, or
        ''' replaces the one with the same key values. A new __Namespace instance is a folder.
        ''' </summary>
        Public Function Put_() As SWbemObjectPath
            If IsNamespace Then
                Directory.CreateDirectory(Path.Combine(services.Folder, CStr(Value("Name"))))
                Return Path_
            End If
            Dim stored As SWbemObject
            If isClass Then
                stored = Me
                Dim kept As New List(Of SWbemObject)
                If FindEntry(services.Folder, ClassName & ".txt", False) IsNot Nothing Then kept = Load(services, ClassName).loaded
                loaded.Clear()
                loaded.AddRange(kept)
            Else
                stored = Load(services, ClassName)
                Dim keys As Dictionary(Of String, Object) = KeyValues()
                If keys.Count > 0 Then
                    stored.loaded.RemoveAll(Function(o) o.Matches(keys))
                    stored.loaded.Add(Me)
                ElseIf origin >= 0 Then
                    stored.loaded(origin) = Me
                Else
                    stored.loaded.Add(Me)
                End If
            End If
            stored.Save()
            Return Path_
        End Function

        ''' <summary>Deletes a class with its instances, or one instance.</summary>
        Public Sub Delete_()
            If isClass Then
                If FindEntry(services.Folder, ClassName & ".txt", False) Is Nothing Then Throw WmiError("Not found: class " & ClassName)
                File.Delete(FilePath)
            Else
                Dim stored As SWbemObject = Load(services, ClassName)
                Dim keys As Dictionary(Of String, Object) = KeyValues()
                If keys.Count = 0 AndAlso origin >= 0 Then
                    stored.loaded.RemoveAt(origin)
                ElseIf keys.Count = 0 OrElse stored.loaded.RemoveAll(Function(o) o.Matches(keys)) = 0 Then
                    Throw WmiError("Not found")
                End If
                stored.Save()
            End If
        End Sub

        Private Sub Save()
            Dim lines As New List(Of String) From {"[class]"}
            For Each p As SWbemProperty In Properties_.Items
                lines.Add(p.Name & "=" & p.CIMType & If(p.IsKey, " key", ""))
            Next
            For Each instance As SWbemObject In loaded
                lines.Add("")
                lines.Add("[instance]")
                For Each pair As KeyValuePair(Of String, Object) In instance.values
                    If pair.Value IsNot Nothing Then lines.Add(pair.Key & "=" & CStr(pair.Value).Replace(vbCr, " ").Replace(vbLf, " "))
                Next
            Next
            File.WriteAllLines(FilePath, lines)
        End Sub

        ''' <summary>
        ''' win32_service: the service stops, and a fresh GetObject reads the new State. As on
        ''' Windows, a service whose AcceptStop is False answers 5 (it cannot accept the control).
        ''' </summary>
        Public Function StopService() As Integer
            If String.Equals(CStr(Value("AcceptStop")), "False", StringComparison.OrdinalIgnoreCase) Then Return 5
            Return ChangeState("Stopped")
        End Function

        ''' <summary>A service whose StartMode is Disabled answers 14; a running one, 10.</summary>
        Public Function StartService() As Integer
            If String.Equals(CStr(Value("StartMode")), "Disabled", StringComparison.OrdinalIgnoreCase) Then Return 14
            If CStr(Value("State")) = "Running" Then Return 10
            Return ChangeState("Running")
        End Function

        Private Function ChangeState(ByVal state As String) As Integer
            ' State is written as the final value at once, and any class's instance can call this.
            ' On Windows, a 0 only means the control was accepted, and State may still read "Start
            ' Pending" or "Stop Pending" for a while.
            Value("State") = state
            Put_()
            Return 0
        End Function

        Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
            result = Value(binder.Name)
            Return values.ContainsKey(binder.Name) OrElse Properties_.Find(binder.Name) IsNot Nothing
        End Function

        Public Overrides Function TrySetMember(ByVal binder As SetMemberBinder, ByVal value As Object) As Boolean
            Me.Value(binder.Name) = value
            Return True
        End Function
    End Class

End Namespace
