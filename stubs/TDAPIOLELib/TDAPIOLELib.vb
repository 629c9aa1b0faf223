' STAND-IN: a small working replacement for TDAPIOLELib, the COM client library of a
' test-management server, and for the server behind it. The "server" is an XML file (see
' SampleServer.xml) read once per process and kept in memory under its full path; it is never
' written. Only the members that QctOtaApi, the example and the tests call are here.

''' <summary>Codes of the stand-in's failures; each is thrown as HRESULT &amp;H80040000 + code.</summary>
Public Enum TDAPI_ERRORCODES
    ItemExists = 1002
    ListExists = 1366
    ServerFileUnreadable = 2001
    NotConnected = 2002
    UnknownUser = 2003
    WrongPassword = 2004
    NotLoggedIn = 2005
    UnknownDomain = 2006
    UnknownProject = 2007
    NotProjectMember = 2008
    NoProjectOpen = 2009
    ListMissing = 2010
    UserNotMember = 2011
    FieldMissing = 2012
End Enum

Friend Module Failure
    Function Fail(ByVal code As TDAPI_ERRORCODES, ByVal message As String) As COMException
        Return New COMException(message, &H80040000 + code)
    End Function
End Module

Public Class List
    Inherits System.Collections.ObjectModel.Collection(Of Object)
End Class

Public Class ProjectDescriptor
    Public Property Name As String
    Public Property DomainName As String
End Class

''' <summary>One project of the server: its members with their groups, groups, fields and saved lists.</summary>
Friend Class ProjectData
    Public Members As New Dictionary(Of String, String())
    Public Groups As New List
    Public Fields As New List(Of CustomizationField)
    Public Lists As New CustomizationLists
End Class

Friend Class ServerData
    Public Passwords As New Dictionary(Of String, String)
    Public Domains As New Dictionary(Of String, Dictionary(Of String, ProjectData))

    Private Shared ReadOnly Loaded As New Dictionary(Of String, ServerData)

    Shared Function Open(ByVal url As String) As ServerData
        Dim path As String, doc As XDocument
        Try
            path = System.IO.Path.GetFullPath(url)
            SyncLock Loaded
                If Loaded.ContainsKey(path) Then Return Loaded(path)
                doc = XDocument.Load(path)
                Loaded(path) = Parse(doc.Root)
                Return Loaded(path)
            End SyncLock
        Catch ex As Exception
            Throw Fail(TDAPI_ERRORCODES.ServerFileUnreadable, "Cannot read server file '" & url & "': " & ex.Message)
        End Try
    End Function

    Private Shared Function Parse(ByVal root As XElement) As ServerData
        Dim server As New ServerData
        For Each u In root.<user>
            server.Passwords(u.@name) = u.@password
        Next
        For Each d In root.<domain>
            Dim projects As New Dictionary(Of String, ProjectData)
            For Each p In d.<project>
                Dim project As New ProjectData
                For Each m In p.<member>
                    project.Members(m.@user) = If(m.@groups, "").Split(","c).Select(Function(g) g.Trim()).ToArray()
                Next
                For Each g In p.<group>
                    project.Groups.Add(g.@name)
                Next
                For Each f In p.<field>
                    project.Fields.Add(New CustomizationField With {.TableName = f.@table, .ColumnName = f.@column, .UserLabel = f.@label})
                Next
                For Each l In p.<list>
                    ReadItems(l, project.Lists.AddList(l.@name).RootNode)
                Next
                projects(p.@name) = project
            Next
            server.Domains(d.@name) = projects
        Next
        Return server
    End Function

    Private Shared Sub ReadItems(ByVal element As XElement, ByVal node As CustomizationListNode)
        For Each i In element.<item>
            ReadItems(i, node.AddChild(i.@name))
        Next
    End Sub
End Class

Public Class TDConnection
    Private _server As ServerData
    Private _url As String = ""
    Private _user As String
    Private _domain As String = ""
    Private _projectName As String = ""
    Private _project As ProjectData
    Private _customization As Customization

    ''' <summary>
    ''' The library's InitConnectionEx connects to a server at a URL, but this stub reads url as a
    ''' local XML file path. ServerData.Open caches the parsed data under the full path for the
    ''' whole process. Any later connection to the same path therefore gets the same in-memory
    ''' objects, including lists committed earlier.
    ''' </summary>
    Public Sub InitConnectionEx(ByVal url As String)
        ReleaseConnection()
        _server = ServerData.Open(url)
        _url = url
    End Sub

    Public ReadOnly Property Connected As Boolean
        Get
            Return _server IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ServerName As String
        Get
            Return _url
        End Get
    End Property

    Public ReadOnly Property LoggedIn As Boolean
        Get
            Return _user IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ProjectConnected As Boolean
        Get
            Return _project IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property DomainName As String
        Get
            Return _domain
        End Get
    End Property

    Public ReadOnly Property ProjectName As String
        Get
            Return _projectName
        End Get
    End Property

    Public Sub Login(ByVal user As String, ByVal password As String)
        If _server Is Nothing Then Throw Fail(TDAPI_ERRORCODES.NotConnected, "Not connected to a server")
        If Not _server.Passwords.ContainsKey(user) Then Throw Fail(TDAPI_ERRORCODES.UnknownUser, "Unknown user '" & user & "'")
        If _server.Passwords(user) <> password Then Throw Fail(TDAPI_ERRORCODES.WrongPassword, "Wrong password for user '" & user & "'")
        Logout()
        _user = user
    End Sub

    Public Sub Logout()
        Disconnect()
        _user = Nothing
    End Sub

    Private Sub RequireLogin()
        If _user Is Nothing Then Throw Fail(TDAPI_ERRORCODES.NotLoggedIn, "Not logged in")
    End Sub

    Public ReadOnly Property DomainsList As List
        Get
            RequireLogin()
            Dim names As New List
            For Each d In _server.Domains.Keys
                names.Add(d)
            Next
            Return names
        End Get
    End Property

    Public Function ProjectsListEx(ByVal domain As String) As List
        RequireLogin()
        If Not _server.Domains.ContainsKey(domain) Then Throw Fail(TDAPI_ERRORCODES.UnknownDomain, "Unknown domain '" & domain & "'")
        Dim names As New List
        For Each p In _server.Domains(domain)
            If p.Value.Members.ContainsKey(_user) Then names.Add(p.Key)
        Next
        Return names
    End Function

    Public Function GetAllVisibleProjectDescriptors() As List
        Dim descriptors As New List
        For Each d In DomainsList
            For Each p In ProjectsListEx(d)
                descriptors.Add(New ProjectDescriptor With {.Name = p, .DomainName = d})
            Next
        Next
        Return descriptors
    End Function

    Public Sub Connect(ByVal domain As String, ByVal project As String)
        If Not ProjectsListEx(domain).Contains(project) Then
            If _server.Domains(domain).ContainsKey(project) Then Throw Fail(TDAPI_ERRORCODES.NotProjectMember, "User '" & _user & "' is no member of project '" & project & "'")
            Throw Fail(TDAPI_ERRORCODES.UnknownProject, "Unknown project '" & project & "' in domain '" & domain & "'")
        End If
        Disconnect()
        _project = _server.Domains(domain)(project)
        _domain = domain
        _projectName = project
    End Sub

    Public Sub Disconnect()
        _project = Nothing
        _customization = Nothing
        _domain = ""
        _projectName = ""
    End Sub

    Public Sub ReleaseConnection()
        Logout()
        _server = Nothing
        _url = ""
    End Sub

    Public ReadOnly Property Customization As Customization
        Get
            If _project Is Nothing Then Throw Fail(TDAPI_ERRORCODES.NoProjectOpen, "No project is open")
            If _customization Is Nothing Then _customization = New Customization(_project)
            Return _customization
        End Get
    End Property
End Class

''' <summary>
''' A working copy of the project's lists. Changes made to it are also kept as pending steps;
''' Commit replays them on the saved lists, and Load re-reads the saved lists into a new copy.
''' </summary>
Public Class Customization
    Private ReadOnly _project As ProjectData
    Private _lists As CustomizationLists
    Friend Pending As New List(Of Action(Of CustomizationLists))

    Friend Sub New(ByVal project As ProjectData)
        _project = project
        Load()
    End Sub

    Public Sub Load()
        _lists = _project.Lists.Copy(Me)
    End Sub

    Public Sub Commit()
        Dim saved = _project.Lists.Copy(Nothing)
        Dim steps = Pending
        Pending = New List(Of Action(Of CustomizationLists))
        For Each [step] In steps
            [step](saved)
        Next
        _project.Lists = saved
    End Sub

    Public ReadOnly Property Lists As CustomizationLists
        Get
            Return _lists
        End Get
    End Property

    Public ReadOnly Property Users As ICustomizationUsers
        Get
            Return New ProjectUsers(_project)
        End Get
    End Property

    Public ReadOnly Property UsersGroups As ICustomizationUsersGroups
        Get
            Return New ProjectUsers(_project)
        End Get
    End Property

    Public ReadOnly Property Fields As CustomizationFields
        Get
            Return New CustomizationFields(_project)
        End Get
    End Property

    Public ReadOnly Property EntityDataTables As String
        Get
            Return String.Join(",", _project.Fields.Select(Function(f) f.TableName).Distinct())
        End Get
    End Property
End Class

Public Class CustomizationLists
    Private ReadOnly _lists As New List(Of CustomizationList)
    Friend Owner As Customization

    Friend Function Copy(ByVal owner As Customization) As CustomizationLists
        Dim result As New CustomizationLists
        For Each l In _lists
            Dim copied As New CustomizationList(l.Name, result)
            l.RootNode.CopyChildrenTo(copied.RootNode)
            result._lists.Add(copied)
        Next
        result.Owner = owner
        Return result
    End Function

    Public Function List(ByVal name As String) As CustomizationList
        Dim found = _lists.Find(Function(l) l.Name = name)
        If found Is Nothing Then Throw Fail(TDAPI_ERRORCODES.ListMissing, "List '" & name & "' does not exist")
        Return found
    End Function

    Public Function IsListExist(ByVal name As String) As Boolean
        Return _lists.Exists(Function(l) l.Name = name)
    End Function

    Public Function AddList(ByVal name As String) As CustomizationList
        If IsListExist(name) Then Throw Fail(TDAPI_ERRORCODES.ListExists, "List '" & name & "' already exists")
        Dim added As New CustomizationList(name, Me)
        _lists.Add(added)
        If Owner IsNot Nothing Then Owner.Pending.Add(Sub(saved) saved.AddList(name))
        Return added
    End Function

    Public Sub RemoveList(ByVal name As String)
        _lists.Remove(List(name))
        If Owner IsNot Nothing Then Owner.Pending.Add(Sub(saved) saved.RemoveList(name))
    End Sub
End Class

Public Class CustomizationList
    Private ReadOnly _root As CustomizationListNode
    Friend ReadOnly Lists As CustomizationLists

    Friend Sub New(ByVal name As String, ByVal lists As CustomizationLists)
        Me.Lists = lists
        _root = New CustomizationListNode(name, Me, Nothing)
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _root.Name
        End Get
    End Property

    Public ReadOnly Property RootNode As CustomizationListNode
        Get
            Return _root
        End Get
    End Property

    ''' <summary>Finds the first item, at any depth, named by value.</summary>
    Public Function Find(ByVal value As Object) As CustomizationListNode
        Return _root.FindBelow(CStr(value))
    End Function
End Class

Public Class CustomizationListNode
    Private ReadOnly _name As String
    Private ReadOnly _children As New List
    Private ReadOnly _list As CustomizationList
    Private ReadOnly _parent As CustomizationListNode

    Friend Sub New(ByVal name As String, ByVal list As CustomizationList, ByVal parent As CustomizationListNode)
        _name = name
        _list = list
        _parent = parent
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property Children As List
        Get
            Return _children
        End Get
    End Property

    Public Function AddChild(ByVal name As String) As CustomizationListNode
        If Child(name) IsNot Nothing Then Throw Fail(TDAPI_ERRORCODES.ItemExists, "Item '" & name & "' already exists under '" & _name & "'")
        Dim added As New CustomizationListNode(name, _list, Me)
        _children.Add(added)
        Dim owner = _list.Lists.Owner
        If owner IsNot Nothing Then
            Dim listName = _list.Name, path = PathFromRoot()
            owner.Pending.Add(Sub(saved) saved.List(listName).RootNode.NodeAt(path).AddChild(name))
        End If
        Return added
    End Function

    Private Function Child(ByVal name As String) As CustomizationListNode
        Return _children.Cast(Of CustomizationListNode)().FirstOrDefault(Function(c) c.Name = name)
    End Function

    Private Function PathFromRoot() As List(Of String)
        Dim path As New List(Of String)
        Dim node = Me
        While node._parent IsNot Nothing
            path.Insert(0, node._name)
            node = node._parent
        End While
        Return path
    End Function

    Friend Function NodeAt(ByVal path As List(Of String)) As CustomizationListNode
        Dim node = Me
        For Each itemName In path
            node = node.Child(itemName)
            If node Is Nothing Then Throw Fail(TDAPI_ERRORCODES.ListMissing, "Item '" & itemName & "' no longer exists in list '" & _list.Name & "'")
        Next
        Return node
    End Function

    Friend Function FindBelow(ByVal name As String) As CustomizationListNode
        For Each c As CustomizationListNode In _children
            Dim found = If(c.Name = name, c, c.FindBelow(name))
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Friend Sub CopyChildrenTo(ByVal target As CustomizationListNode)
        For Each c As CustomizationListNode In _children
            c.CopyChildrenTo(target.AddChild(c.Name))
        Next
    End Sub
End Class

Public Interface ICustomizationUser
    Function InGroup(ByVal group As String) As Boolean
End Interface

Public Interface ICustomizationUsers
    Function User(ByVal name As String) As ICustomizationUser
End Interface

Public Interface ICustomizationUsersGroups
    ReadOnly Property Groups As List
End Interface

Friend Class ProjectUser
    Implements ICustomizationUser
    Public UserGroups As String()

    Public Function InGroup(ByVal group As String) As Boolean Implements ICustomizationUser.InGroup
        Return UserGroups.Contains(group)
    End Function
End Class

Friend Class ProjectUsers
    Implements ICustomizationUsers, ICustomizationUsersGroups
    Private ReadOnly _project As ProjectData

    Sub New(ByVal project As ProjectData)
        _project = project
    End Sub

    Public Function User(ByVal name As String) As ICustomizationUser Implements ICustomizationUsers.User
        If Not _project.Members.ContainsKey(name) Then Throw Fail(TDAPI_ERRORCODES.UserNotMember, "User '" & name & "' is no member of the project")
        Return New ProjectUser With {.UserGroups = _project.Members(name)}
    End Function

    Public ReadOnly Property Groups As List Implements ICustomizationUsersGroups.Groups
        Get
            Return _project.Groups
        End Get
    End Property
End Class

Public Class CustomizationFields
    Private ReadOnly _project As ProjectData

    Friend Sub New(ByVal project As ProjectData)
        _project = project
    End Sub

    Public Function Field(ByVal table As String, ByVal column As String) As CustomizationField
        Dim found = _project.Fields.Find(Function(f) f.TableName = table AndAlso f.ColumnName = column)
        If found Is Nothing Then Throw Fail(TDAPI_ERRORCODES.FieldMissing, "Field " & table & "." & column & " does not exist")
        Return found
    End Function
End Class

Public Class CustomizationField
    Public Property TableName As String
    Public Property ColumnName As String
    Public Property UserLabel As String
End Class
