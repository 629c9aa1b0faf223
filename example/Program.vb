' Example: a caller's part of QctOtaApi. Takes a server file, user, password, domain, project, a
' list name and items; rebuilds that list with those items and reads it back.
Module Program

    ''' <summary>
    ''' One code and message pair is shared by every call below, so Report prints whatever the call
    ''' whose result it is given left in them.
    ''' </summary>
    Dim code As TDAPI_ERRORCODES
    Dim message As String

    ' Prints a result; where a call gave False or Nothing, also the code and message it gave back.
    Sub Report(ByVal name As String, ByVal result As Object)
        ' Only a Nothing result or a Boolean False counts as a failure; a String such as "False"
        ' does not equal False here and prints as an ordinary result.
        If result Is Nothing OrElse Equals(result, False) Then
            Console.WriteLine("{0}: {1} (code {2}: {3})", name, If(result, "Nothing"), CInt(code), message)
        Else
            Console.WriteLine("{0}: {1}", name, result)
        End If
    End Sub

    Function Names(ByVal items As List) As String
        ' Nothing passes straight through, so Report treats a failed list call as a failure and
        ' prints its code.
        If items Is Nothing Then Return Nothing
        Return "[" & String.Join(", ", items) & "]"
    End Function

    Function Main(ByVal args As String()) As Integer
        ' Six arguments are required because the list name is args(5); the items from args(6) on
        ' are optional, and with none the list is left empty.
        If args.Length < 6 Then
            Console.WriteLine("usage: QctOtaExample <server file> <user> <password> <domain> <project> <list> [item ...]")
            Return 2
        End If

        ' Each step is reported but never stops the run, so later steps still execute after an
        ' earlier failure and report their own codes.
        Report("InitConnectionEx", InitConnectionEx(args(0), code, message))
        Report("Login", Login(args(1), args(2), code, message))
        Dim domains = GetDomains(code, message)
        Report("GetDomains", Names(domains))
        If domains IsNot Nothing Then
            For Each domain As String In domains
                Report("GetProjects " & domain, Names(GetProjects(domain, code, message)))
            Next
        End If
        Report("Connect", Connect(args(3), args(4), code, message))

        Dim isAdmin As Boolean
        ' A successful answer is passed as a String, so an isAdmin of False prints plainly; only
        ' the failed call passes Boolean False, which makes Report add the code.
        If UserIsTDAdmin(args(1), isAdmin, code, message) Then Report("UserIsTDAdmin", isAdmin.ToString()) Else Report("UserIsTDAdmin", False)

        ' True makes OpenList replace an existing list of that name with an empty one, as the
        ' tests check, so each run rebuilds the list from the given items.
        Dim list = OpenList(args(5), True, code, message)
        Report("OpenList", list?.Name)
        For Each item In args.Skip(6)
            Report("AddRootNode " & item, AddRootNode(list, item, code, message)?.Name)
        Next
        ' Nodes added through the list object are only kept after CloseList, so the read-back
        ' below comes after it.
        Report("CloseList", CloseList(code, message))

        Dim lists = GetProjectLists(code, message)
        If lists IsNot Nothing AndAlso lists.IsListExist(args(5)) Then
            Dim items As New List
            ' Only the root's direct children are read; deeper items are not shown.
            For Each node As CustomizationListNode In lists.List(args(5)).RootNode.Children
                items.Add(node.Name)
            Next
            Report("GetProjectLists " & args(5), Names(items))
        Else
            Report("GetProjectLists " & args(5), Nothing)
        End If

        Report("Disconnect", Disconnect(code, message))
        Report("Logout", Logout(code, message))
        Report("ReleaseConnections", ReleaseConnections(code, message))
        Return 0
    End Function

End Module
