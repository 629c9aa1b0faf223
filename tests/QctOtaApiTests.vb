' Tests of QctOtaApi, run through the TDAPIOLELib stand-in. The module keeps one connection for
' all callers, so every test is in this one class (xunit runs a class's tests one at a time); each
' works on its own copy of the sample server file and releases the connection at its end.
Public Class QctOtaApiTests
    Implements IDisposable

    ''' <summary>
    ''' A new file name per test instance is needed because the stub caches server data by full path
    ''' for the whole process. A fresh path makes every test start from the unchanged sample data,
    ''' even when an earlier test committed list changes.
    ''' </summary>
    Private ReadOnly server As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
    Private code As TDAPI_ERRORCODES
    Private message As String

    Public Sub New()
        ' xunit builds a new instance for each test, so this copy is made once per test.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SampleServer.xml"), server)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The results are ignored so that teardown still deletes the file when the test already
        ' released the connection or never opened one.
        ReleaseConnections(code, message)
        File.Delete(server)
    End Sub

    ''' <summary>
    ''' The defaults log in as the admin user and open DEFAULT/Payments, the project most tests work
    ''' on.
    ''' </summary>
    Private Sub Open(Optional ByVal user As String = "admin", Optional ByVal password As String = "admin123")
        Assert.True(InitConnectionEx(server, code, message))
        Assert.True(Login(user, password, code, message))
        Assert.True(Connect("DEFAULT", "Payments", code, message))
    End Sub

    ' The names of the saved items of a list, under its root or under the item named parent.
    Private Function Items(ByVal listName As String, Optional ByVal parent As String = Nothing) As String()
        Dim list = GetProjectLists(code, message).List(listName)
        ' Find searches every depth and returns the first match, so a parent name must be unique
        ' within the list.
        Dim node = If(parent Is Nothing, list.RootNode, list.Find(parent))
        Return node.Children.Cast(Of CustomizationListNode)().Select(Function(n) n.Name).ToArray()
    End Function

    Private Function Names(ByVal items As List) As String()
        Return items.Cast(Of String)().ToArray()
    End Function

    <Fact>
    Public Sub InitConnectionExConnectsToTheServerFile()
        ' Before any connection ServerName is "", not Nothing, matching the stub's initial value.
        Assert.False(Connected)
        Assert.Equal("", ServerName)
        Assert.True(InitConnectionEx(server, code, message))
        Assert.True(Connected)
        Assert.Equal(server, ServerName)
    End Sub

    <Fact>
    Public Sub LoginChecksThePasswordAndLogoutEndsTheSession()
        Assert.True(InitConnectionEx(server, code, message))
        ' A failed call returns False and reports through code and message rather than throwing.
        Assert.False(Login("tester", "wrong", code, message))
        Assert.Equal(TDAPI_ERRORCODES.WrongPassword, code)
        Assert.Contains("Wrong password", message)
        Assert.False(LoggedIn)
        Assert.True(Login("tester", "test123", code, message))
        Assert.True(LoggedIn)
        Assert.True(Logout(code, message))
        Assert.False(LoggedIn)
    End Sub

    <Fact>
    Public Sub DomainsAndProjectsShowOnlyTheUsersProjects()
        Assert.True(InitConnectionEx(server, code, message))
        Assert.True(Login("tester", "test123", code, message))
        Assert.Equal({"DEFAULT", "RETAIL"}, Names(GetDomains(code, message)))
        Assert.Equal({"Payments"}, Names(GetProjects("DEFAULT", code, message)))
        Dim all = GetAllProjects(code, message).Cast(Of ProjectDescriptor)()
        ' The expected order is domain order first, then project order within each domain, as
        ' GetAllProjects walks them.
        Assert.Equal({"DEFAULT/Payments", "RETAIL/Store"}, all.Select(Function(p) p.DomainName & "/" & p.Name))
    End Sub

    <Fact>
    Public Sub ConnectOpensTheProjectAndDisconnectLeavesIt()
        ' Connect before InitConnectionEx must return False rather than throw.
        Assert.False(Connect("DEFAULT", "Payments", code, message))
        Open()
        Assert.True(ProjectConnected)
        Assert.Equal("Payments", ProjectName)
        Assert.Equal({"DEFAULT"}, Names(GetCurrentDomain(code, message)))
        Assert.Equal({"Payments"}, Names(GetCurrentProject(code, message)))
        Assert.True(Disconnect(code, message))
        Assert.False(ProjectConnected)
        Assert.Equal("", ProjectName)
    End Sub

    <Fact>
    Public Sub ReleaseConnectionsClearsEveryStatus()
        Open()
        Assert.True(ReleaseConnections(code, message))
        Assert.False(Connected)
        Assert.False(LoggedIn)
        Assert.False(ProjectConnected)
        Assert.Equal("", ServerName)
        Assert.Equal("", ProjectName)
    End Sub

    <Fact>
    Public Sub OpenListAddsAListRefusesADuplicateAndOverwritesOnRequest()
        Open()
        Assert.Equal("Delay_Reasons", OpenList("Delay_Reasons", False, code, message).Name)
        Assert.Empty(Items("Delay_Reasons"))
        ' Code 1366 is ListExists. With overwrite False the existing list is kept, which the next
        ' assertion confirms by reading its three saved items.
        Assert.Null(OpenList("Priority", False, code, message))
        Assert.Equal(1366, CInt(code))
        Assert.Equal("'Priority' exists.  Cannot add duplicate List to Project.", message)
        Assert.Equal({"High", "Medium", "Low"}, Items("Priority"))
        Assert.NotNull(OpenList("Priority", True, code, message))
        Assert.Empty(Items("Priority"))
    End Sub

    <Fact>
    Public Sub NodesAddedToAListAreSavedByCloseList()
        Open()
        Dim list = OpenList("Delay_Reasons", False, code, message)
        Dim root = AddRootNode(list, "Blocked", code, message)
        Assert.Equal("Waiting", AddChildNode(list, root, "Waiting", code, message).Name)
        ' Nodes added through the opened list object stay pending until CloseList, so nothing is
        ' saved yet.
        Assert.Empty(Items("Delay_Reasons"))
        Assert.True(CloseList(code, message))
        Assert.Equal({"Blocked"}, Items("Delay_Reasons"))
        Assert.Equal({"Waiting"}, Items("Delay_Reasons", "Blocked"))
        ' The same list object still holds Blocked after CloseList, so adding it again fails with
        ' 1002, which is ItemExists.
        Assert.Null(AddRootNode(list, "Blocked", code, message))
        Assert.Equal(1002, CInt(code))
        Assert.Equal("Unable to add Item 'Blocked' to List", message)
    End Sub

    <Fact>
    Public Sub NodesAddedByListNameAreSavedAtOnce()
        Open()
        ' Passing the list name instead of a list object saves each node immediately, with no
        ' CloseList needed.
        Dim root = AddRootNode("Status", "Reopened", code, message)
        Assert.Equal("Reopened", root.Name)
        Assert.Equal("Again", AddChildNode("Status", root, "Again", code, message).Name)
        Assert.Equal({"Open", "Closed", "Reopened"}, Items("Status"))
        Assert.Equal({"Again"}, Items("Status", "Reopened"))
    End Sub

    <Fact>
    Public Sub DeleteListRemovesTheListAndFailsOnAMissingOne()
        Open()
        Assert.True(DeleteList("Status", code, message))
        Assert.False(GetProjectLists(code, message).IsListExist("Status"))
        ' Deleting the same list a second time fails with ListMissing instead of succeeding
        ' silently.
        Assert.False(DeleteList("Status", code, message))
        Assert.Equal(TDAPI_ERRORCODES.ListMissing, code)
    End Sub

    <Fact>
    Public Sub GetUserGroupsListsTheProjectsGroups()
        Open()
        Assert.Equal({"TDAdmin", "QATester", "Viewer"}, Names(GetUserGroups(code, message)))
    End Sub

    <Fact>
    Public Sub UserIsTDAdminAnswersForMembersAndFailsForOthers()
        Open()
        Dim isAdmin As Boolean
        Assert.True(UserIsTDAdmin("admin", isAdmin, code, message))
        Assert.True(isAdmin)
        ' The return value only tells whether the lookup worked; the admin answer itself comes
        ' back in isAdmin.
        Assert.True(UserIsTDAdmin("tester", isAdmin, code, message))
        Assert.False(isAdmin)
        Assert.False(UserIsTDAdmin("nobody", isAdmin, code, message))
        Assert.Equal(TDAPI_ERRORCODES.UserNotMember, code)
    End Sub

    <Fact>
    Public Sub GetEntityDataTablesNamesTheProjectsTables()
        Open()
        ' Distinct keeps the first appearance of each table in the field order, so "REQ,BUG"
        ' depends on the order of the sample file's fields.
        Assert.Equal("REQ,BUG", GetEntityDataTables(code, message))
    End Sub

    <Fact>
    Public Sub GetFieldReturnsTheNamedRequirementField()
        Open()
        Dim field = GetField("RQ_REQ_PRIORITY", code, message)
        Assert.Equal("RQ_REQ_PRIORITY", field.ColumnName)
        Assert.Equal("Priority", field.UserLabel)
        Assert.Null(GetField("RQ_NO_SUCH", code, message))
        Assert.Equal(TDAPI_ERRORCODES.FieldMissing, code)
    End Sub

    <Fact>
    Public Sub AddItemsToCustomListFillsTheListThatAddListMade()
        Open()
        ' AddItemsToCustomList throws a COMException when the list does not exist yet, rather than
        ' returning a failure code. AddList must therefore run first.
        Assert.Throws(Of COMException)(Sub() AddItemsToCustomList())
        AddList()
        AddItemsToCustomList()
        Assert.Equal({"TBD", "Not Relevant", "Out of Scope"}, Items("Delay_Reasons"))
    End Sub

End Class
