' Wraps one shared TDAPIOLELib TDConnection so callers can open a server session, log in, connect
' to a domain and project, and then read or edit project customization such as lists, users,
' groups and fields. InitConnectionEx is the only place the connection object is created, so it
' must run before Login and Connect, and ReleaseConnections is the only place it is cleared. Most
' public functions report failure through ByRef _errcode and _errmsg instead of throwing, taking
' the code from the low 16 bits of the COM error number. Customization edits reach the server only
' when Commit runs; some functions commit themselves, and others leave it to CloseList.
Imports TDAPIOLELib

Public Module QctOtaApi

    ''' <summary>
    ''' Shared by every member of the module: it stays Nothing until InitConnectionEx runs and goes
    ''' back to Nothing in ReleaseConnections, so the null checks on it mean no session object
    ''' exists yet.
    ''' </summary>
    Dim tdc As TDConnection

    Public ReadOnly Property Connected() As Boolean

        Get

            ' Reports False when no connection object exists; a COM error shows a critical message
            ' box and then returns Nothing, which a Boolean property turns into False, so callers
            ' see False in both cases.
            On Error GoTo GetConnected_err

            Dim errcode As Long
            Dim errnum As TDAPI_ERRORCODES

            If tdc Is Nothing Then

                Connected = False

            Else

                Connected = tdc.Connected

            End If

            Exit Property

GetConnected_err:
            ' The COM error number is taken relative to &H80040000 and then masked to its low 16
            ' bits; for example, an Err.Number of &H800403EA gives errcode 1002 and errnum 1002,
            ' and both are put into the message box text through ToString.
            errcode = Err.Number - &H80040000
            errnum = (errcode) And 65535
            MsgBox(Err.Description + vbCrLf + "Connected Error code = " + errcode.ToString + ":" + errnum.ToString, MsgBoxStyle.Critical)
            Return Nothing

        End Get

    End Property

    Public ReadOnly Property LoggedIn() As Boolean

        Get

            ' Same guard and error handling as Connected, mirroring the session's login state.
            On Error GoTo GetLoggedIn_err

            Dim errcode As Long
            Dim errnum As TDAPI_ERRORCODES

            If tdc Is Nothing Then

                LoggedIn = False

            Else

                LoggedIn = tdc.LoggedIn

            End If

            Exit Property

GetLoggedIn_err:
            errcode = Err.Number - &H80040000
            errnum = (errcode) And 65535
            MsgBox(Err.Description + vbCrLf + "LoggedIn Error code = " + errcode.ToString + ":" + errnum.ToString, MsgBoxStyle.Critical)
            Return Nothing

        End Get

    End Property

    Public ReadOnly Property ProjectConnected() As Boolean

        Get

            ' Same guard and error handling as Connected, mirroring tdc.ProjectConnected.
            On Error GoTo GetProjectConnected_err

            Dim errcode As Long
            Dim errnum As TDAPI_ERRORCODES

            If tdc Is Nothing Then

                ProjectConnected = False

            Else

                ProjectConnected = tdc.ProjectConnected

            End If

            Exit Property

GetProjectConnected_err:
            errcode = Err.Number - &H80040000
            errnum = (errcode) And 65535
            MsgBox(Err.Description + vbCrLf + "ProjectConnected Error code = " + errcode.ToString + ":" + errnum.ToString, MsgBoxStyle.Critical)
            Return Nothing

        End Get

    End Property

    Public ReadOnly Property ProjectName() As String

        Get

            ' Returns an empty string when no connection exists but Nothing when the read throws,
            ' so callers comparing against "" must also handle Nothing.
            On Error GoTo GetProjectName_err

            Dim errcode As Long
            Dim errnum As TDAPI_ERRORCODES

            If tdc Is Nothing Then

                ProjectName = ""

            Else

                ProjectName = tdc.ProjectName

            End If

            Exit Property

GetProjectName_err:
            errcode = Err.Number - &H80040000
            errnum = (errcode) And 65535
            MsgBox(Err.Description + vbCrLf + "ProjectName Error code = " + errcode.ToString + ":" + errnum.ToString, MsgBoxStyle.Critical)
            Return Nothing

        End Get

    End Property

    Public ReadOnly Property ServerName() As String

        Get

            ' Same pattern as ProjectName: an empty string without a connection, and Nothing plus
            ' a message box on error.
            On Error GoTo GetServerName_err

            Dim errcode As Long
            Dim errnum As TDAPI_ERRORCODES

            If tdc Is Nothing Then

                ServerName = ""

            Else

                ServerName = tdc.ServerName

            End If

            Exit Property

GetServerName_err:
            errcode = Err.Number - &H80040000
            errnum = (errcode) And 65535
            MsgBox(Err.Description + vbCrLf + "ServerName Error code = " + errcode.ToString + ":" + errnum.ToString, MsgBoxStyle.Critical)
            Return Nothing

        End Get

    End Property

    '********************************************************************************************


    Public Function AddChildNode(ByVal CustList As CustomizationList, ByVal SubNode As CustomizationListNode, _
                                 ByVal NewItem As String, ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As CustomizationListNode

        ' Works on a CustomizationList the caller already holds and never calls Commit, so the new
        ' node stays pending until CloseList or another committing call saves the customization.
        On Error GoTo AddChildNode_err

        Dim errcode As Long

        Dim RetNode As CustomizationListNode
        Dim RetNewChild As CustomizationListNode

        ' SubNode supplies only its name; if Find returns Nothing, the AddChild call fails into
        ' the handler and the function returns Nothing.
        RetNode = CustList.Find(SubNode.Name)
        RetNewChild = RetNode.AddChild(NewItem)

        ' The return sits above the label, so the handler runs only when an error jumps to it.
        Return RetNewChild

AddChildNode_err:

        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        ' 1002 is the only code given its own message here, and that message names the rejected
        ' item; every other code passes Err.Description through.
        If _errcode = 1002 Then
            _errmsg = "Unable to add Item '" & NewItem & "' to List"
        Else
            _errmsg = Err.Description
        End If

        Return Nothing

    End Function

    Public Function AddRootNode(ByVal CustList As CustomizationList, ByVal NewItem As String, ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As CustomizationListNode

        ' Adds NewItem directly under the list's root, with the same 1002 message mapping as the
        ' AddChildNode above and likewise without committing.
        On Error GoTo AddRootNode_err

        Dim errcode As Long

        Dim RetNode As CustomizationListNode
        Dim RetNewChild As CustomizationListNode

        RetNode = CustList.RootNode
        RetNewChild = RetNode.AddChild(NewItem)

        Return RetNewChild

AddRootNode_err:

        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        If _errcode = 1002 Then
            _errmsg = "Unable to add Item '" & NewItem & "' to List"
        Else
            _errmsg = Err.Description
        End If

        Return Nothing

    End Function

    Public Function CloseList(ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As Boolean

        ' Takes no list: Commit saves every pending change on the connection's customization,
        ' which is how nodes added by the non-committing AddRootNode and AddChildNode overloads
        ' are persisted.
        On Error GoTo CloseList_err

        Dim errcode As Long

        Dim tdcust As Customization

        tdcust = tdc.Customization
        tdcust.Commit()

        Return True

CloseList_err:

        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Return False

    End Function

    Public Function Connect(ByVal domainname As String, ByVal projectname As String, _
                            ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As Boolean

        ' Needs a connection object from InitConnectionEx; on success it clears _errmsg but leaves
        ' _errcode as the caller passed it.
        On Error GoTo Connect_err

        Dim errcode As Long

        If Not tdc Is Nothing Then

            tdc.Connect(domainname, projectname)
            _errmsg = ""
            Connect = True

        Else

            ' Reached only when no connection object exists; with no error pending, Err gives an
            ' empty description, so the False result is what marks the failure.
            errcode = Err.Number - &H80040000
            _errcode = (errcode) And 65535
            _errmsg = Err.Description
            Connect = False

        End If

        Exit Function

Connect_err:

        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Connect = False

    End Function

    Public Function DeleteList(ByVal ListName As String, ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As Boolean

        ' Removes the list and commits at once, without calling Load first, so it acts on whatever
        ' customization state the connection already holds.
        On Error GoTo DeleteList_err

        Dim errcode As Long
        Dim tdcust As Customization
        Dim tdcustlist As CustomizationLists

        tdcust = tdc.Customization
        tdcustlist = tdcust.Lists
        tdcustlist.RemoveList(ListName)
        tdcust.Commit()

        Return True

DeleteList_err:

        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Return False

    End Function

    Public Function Disconnect(ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As Boolean

        On Error GoTo Disconnect_err

        Dim errcode As Long

        ' Disconnect is skipped when the session is not connected, so a repeated call still
        ' returns True; False comes only from a missing connection object or a thrown error.
        If Not tdc Is Nothing Then

            If tdc.Connected Then
                tdc.Disconnect()
            End If

            Disconnect = True

        Else

            errcode = Err.Number - &H80040000
            _errcode = (errcode) And 65535
            _errmsg = Err.Description
            Disconnect = False

        End If

        Exit Function

Disconnect_err:

        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Disconnect = False

    End Function

    Public Function GetAllProjects(ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As List

        On Error GoTo GetAllProjects_err

        Dim errcode As Long

        ' With no connection it returns Nothing without raising anything; otherwise it returns the
        ' descriptors from GetAllVisibleProjectDescriptors and exits before the handler label.
        If tdc Is Nothing Then

            errcode = Err.Number - &H80040000
            _errcode = (errcode) And 65535
            _errmsg = Err.Description
            Return Nothing

        Else

            GetAllProjects = tdc.GetAllVisibleProjectDescriptors()
            Exit Function

        End If

GetAllProjects_err:

        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Return Nothing

    End Function

    Public Function GetCurrentDomain(ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As List

        On Error GoTo GetCurrentDomain_err

        Dim errcode As Long

        ' Wraps the single current domain name in a new List so it has the same shape GetDomains
        ' returns; without a connection the read fails and the handler returns Nothing.
        Dim domainlist As New List

        domainlist.Add(tdc.DomainName)
        Return domainlist

GetCurrentDomain_err:

        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Return Nothing

    End Function

    Public Function GetCurrentProject(ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As List

        On Error GoTo getproject_err

        Dim errcode As Long

        ' Same wrapping as GetCurrentDomain, for the current project name.
        Dim projectlist As New List

        projectlist.Add(tdc.ProjectName)

        Return projectlist

getproject_err:
        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Return Nothing

    End Function

    Public Function GetDomains(ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As List

        On Error GoTo getdomains_err

        Dim errcode As Long

        Dim results As List

        ' Returns the server's domain list unchanged; any failure, including a missing connection,
        ' ends in the handler returning Nothing.
        results = tdc.DomainsList

        Return results

getdomains_err:
        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Return Nothing

    End Function

    Public Function GetProjects(ByVal _domain As String, ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As List

        On Error GoTo getprojects_err

        Dim errcode As Long
        Dim retproject As List

        ' Returns the projects of the given domain through ProjectsListEx, with the same error
        ' handling as GetDomains.
        retproject = tdc.ProjectsListEx(_domain)

        Return retproject

getprojects_err:

        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Return Nothing

    End Function

    Public Function GetProjectLists(ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As CustomizationLists

        On Error GoTo GetProjectLists_err

        Dim errcode As Long

        Dim tdcust As Customization
        Dim tdcustlists As CustomizationLists

        tdcust = tdc.Customization
        ' Load refreshes customization from the server before the lists are read; edits made
        ' through the returned collection still need a Commit, for example through CloseList,
        ' before they persist.
        tdcust.Load()
        tdcustlists = tdcust.Lists
        Return tdcustlists

GetProjectLists_err:
        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Return Nothing

    End Function

    Public Function GetUserGroups(ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As List

        On Error GoTo GetUserGroups_err

        Dim errcode As Long

        Dim tdcust As Customization
        Dim tdcustgroups As ICustomizationUsersGroups

        tdcust = tdc.Customization
        ' Loads customization first so the groups read come from the server's current state, then
        ' returns the Groups list of UsersGroups.
        tdcust.Load()
        tdcustgroups = tdcust.UsersGroups
        Return tdcustgroups.Groups

GetUserGroups_err:
        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Return Nothing

    End Function

    Public Function InitConnectionEx(ByVal qcServer As String, ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As Boolean

        On Error GoTo InitConnectionEx_err

        Dim errcode As Long

        ' Creates the shared connection on first use and reuses the same object on later calls,
        ' which then call InitConnectionEx on it again with the new server.
        If tdc Is Nothing Then tdc = New TDConnection

        If Not tdc Is Nothing Then

            tdc.InitConnectionEx(qcServer)
            _errmsg = ""
            InitConnectionEx = True

        Else

            errcode = Err.Number - &H80040000
            _errcode = (errcode) And 65535
            _errmsg = Err.Description
            MsgBox(Err.Description + vbCrLf + "InitConnectionEx Error code = " + errcode.ToString + ":" + _errcode.ToString, MsgBoxStyle.Critical)
            InitConnectionEx = False

        End If

        Exit Function

InitConnectionEx_err:

        ' Unlike most functions here, this one both fills the ByRef outputs and shows a critical
        ' message box on failure.
        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        MsgBox(Err.Description + vbCrLf + "InitConnectionEx Error code = " + errcode.ToString + ":" + _errcode.ToString, MsgBoxStyle.Critical)
        InitConnectionEx = False

    End Function

    Public Function Login(ByVal username As String, ByVal password As String, _
                          ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As Boolean

        On Error GoTo Login_err

        Dim errcode As Long

        ' Needs InitConnectionEx first; on success _errmsg is cleared and _errcode is left
        ' untouched.
        If Not tdc Is Nothing Then

            tdc.Login(username, password)
            _errmsg = ""
            Login = True

        Else

            errcode = Err.Number - &H80040000
            _errcode = (errcode) And 65535
            _errmsg = Err.Description
            Login = False

        End If

        Exit Function

Login_err:

        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Login = False

    End Function

    Public Function Logout(ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As Boolean

        On Error GoTo Logout_err

        Dim errcode As Long

        If Not tdc Is Nothing Then

            ' Logout runs only while logged in, so a repeated call still returns True.
            If tdc.LoggedIn Then

                tdc.Logout()

            End If

            Logout = True

        Else

            errcode = Err.Number - &H80040000
            _errcode = (errcode) And 65535
            _errmsg = Err.Description
            Logout = False

        End If

        Exit Function

Logout_err:

        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Logout = False

    End Function

    Public Function AddRootNode(ByVal ListName As String, ByVal NewItem As String, _
                            ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As CustomizationListNode

        'this function opens a list, adds a list item and saves it.

        On Error GoTo AddRootNode_err

        ' Looks the list up by name without Load and commits straight after adding, so each call
        ' saves one item; unlike the overload taking a CustomizationList, errors pass
        ' Err.Description through with no 1002 message.
        Dim errcode As Long

        Dim tdcust As Customization
        Dim tdcustlist As CustomizationList
        Dim tdcustlists As CustomizationLists
        Dim mainnode As CustomizationListNode
        Dim tdcustlistnode As CustomizationListNode

        tdcust = tdc.Customization
        tdcustlists = tdcust.Lists
        tdcustlist = tdcustlists.List(ListName)
        mainnode = tdcustlist.RootNode
        tdcustlistnode = mainnode.AddChild(NewItem)
        tdcust.Commit()

        Return tdcustlistnode

AddRootNode_err:

        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Return Nothing

    End Function

    Public Function AddChildNode(ByVal ListName As String, ByVal SubNode As CustomizationListNode, _
                                ByVal NewItem As String, ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As CustomizationListNode

        'this function opens a list, adds a list item and saves it.

        On Error GoTo AddChildNode_err

        Dim errcode As Long
        Dim found_node As CustomizationListNode
        Dim tdcust As Customization
        Dim tdcustlist As CustomizationList
        Dim tdcustlists As CustomizationLists
        Dim tdcustlistnode As CustomizationListNode

        tdcust = tdc.Customization
        tdcustlists = tdcust.Lists
        tdcustlist = tdcustlists.List(ListName)
        ' SubNode is matched only by its name within the named list; a name that is not found
        ' leaves found_node as Nothing, and the next line fails into the handler.
        found_node = tdcustlist.Find(SubNode.Name)
        tdcustlistnode = found_node.AddChild(NewItem)
        tdcust.Commit()

        Return tdcustlistnode

AddChildNode_err:

        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Return Nothing

    End Function

    Public Function OpenList(ByVal ListName As String, ByVal overwrite As Boolean, _
                            ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As CustomizationList

        ' Always ends with a fresh, empty list: an existing list is either rejected or, when
        ' overwrite is True, removed with all its items before AddList runs.
        On Error GoTo OpenList_err

        Dim errcode As Long

        Dim tdcust As Customization
        Dim tdcustlists As CustomizationLists
        Dim tdcustlist As CustomizationList

        tdcust = tdc.Customization
        tdcust.Load()
        tdcustlists = tdcust.Lists
        If tdcustlists.IsListExist(ListName) Then
            If overwrite Then
                tdcustlists.RemoveList(ListName)
            Else
                ' 1366 is set directly rather than taken from Err, and it comes with a message
                ' quoting the list name, so callers can tell a duplicate name from a server error.
                _errcode = 1366
                _errmsg = "'" & ListName & "'" & " exists.  Cannot add duplicate List to Project."
                Return Nothing
            End If
        End If
        tdcustlists.AddList(ListName)
        ' The new list is committed at once, so the returned object refers to a saved list; items
        ' later added to it need their own Commit.
        tdcust.Commit()
        tdcustlist = tdcustlists.List(ListName)
        Return tdcustlist

OpenList_err:
        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Return Nothing

    End Function

    Public Function ReleaseConnections(ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As Boolean

        On Error GoTo ReleaseConnections_err

        Dim errcode As Long

        If Not tdc Is Nothing Then

            ' Releasing and then clearing tdc lets a later InitConnectionEx build a new connection
            ' object; until then the status properties report False and empty names.
            tdc.ReleaseConnection()
            tdc = Nothing
            ReleaseConnections = True

        Else

            errcode = Err.Number - &H80040000
            _errcode = (errcode) And 65535
            _errmsg = Err.Description
            ReleaseConnections = False

        End If

        Exit Function

ReleaseConnections_err:

        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        ReleaseConnections = False

    End Function

    Public Function UserIsTDAdmin(ByVal _userName As String, ByRef _userIsTDAdmin As Boolean, _
                                    ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As Boolean

        On Error GoTo UserIsTDAdmin_err

        Dim errcode As Long

        Dim tdcust As Customization
        Dim tduser As ICustomizationUser
        Dim tdusers As ICustomizationUsers

        ' The result means the check ran, while the answer goes into _userIsTDAdmin; with no
        ' connection it returns False and leaves all ByRef outputs untouched.
        If tdc Is Nothing Then

            Return False

        End If

        tdcust = tdc.Customization
        tdcust.Load()
        tdusers = tdcust.Users
        tduser = tdusers.User(_userName)


        ' Membership is tested against the group named TDAdmin; any failure while looking up the
        ' user or testing the group lands in the handler and returns False.
        If tduser.InGroup("TDAdmin") Then
            _userIsTDAdmin = True
        Else
            _userIsTDAdmin = False
        End If

        Return True

UserIsTDAdmin_err:
        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description

        Return False

    End Function

    Private Function AddItemToList(ByVal ListName As String, ByVal ItemName As String) As CustomizationListNode

        ' Same steps as AddRootNode by list name, but every exception is caught and dropped, so
        ' the only failure signal is a Nothing result with no code or message.
        Try

            Dim tdcust As Customization
            Dim tdcustlists As CustomizationLists
            Dim tdcustlist As CustomizationList
            Dim listnode As CustomizationListNode
            Dim listitem As CustomizationListNode

            tdcust = tdc.Customization
            tdcustlists = tdcust.Lists
            tdcustlist = tdcustlists.List(ListName)
            listnode = tdcustlist.RootNode
            listitem = listnode.AddChild(ItemName)
            tdcust.Commit()

            Return listitem

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    Public Function GetEntityDataTables(ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As String

        On Error GoTo GetEntityDataTables_err

        Dim tdcust As Customization
        Dim datatables As String

        ' Returns an empty string both when no connection exists and on error; only the error path
        ' fills _errcode and _errmsg.
        If tdc Is Nothing Then

            Return ("")

        End If

        tdcust = tdc.Customization
        tdcust.Load()
        datatables = tdcust.EntityDataTables

        Return (datatables)

GetEntityDataTables_err:
        Dim errcode As Long
        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Return ("")

    End Function

    Public Function GetField(ByVal FieldName As String, ByRef _errcode As TDAPI_ERRORCODES, ByRef _errmsg As String) As CustomizationField

        On Error GoTo GetField_err

        Dim errcode As Long

        Dim datafield As CustomizationField
        Dim datafields As CustomizationFields

        If tdc Is Nothing Then

            Return Nothing

        End If

        Dim tdcust As Customization

        tdcust = tdc.Customization
        tdcust.Load()
        datafields = tdcust.Fields
        ' The entity name is fixed to REQ, so only fields of that entity can be fetched here, by
        ' FieldName.
        datafield = datafields.Field("REQ", FieldName)

        Return datafield

GetField_err:
        errcode = Err.Number - &H80040000
        _errcode = (errcode) And 65535
        _errmsg = Err.Description
        Return Nothing

    End Function

    Public Sub AddItemsToCustomList()

        ' Has no error handling, so any failure, including no connection or a missing
        ' Delay_Reasons list, reaches the caller; AddList has to create the list first.
        Dim qccust As TDAPIOLELib.Customization
        Dim qclists As TDAPIOLELib.CustomizationLists
        Dim qclist As TDAPIOLELib.CustomizationList
        Dim qclistnode As TDAPIOLELib.CustomizationListNode

        qccust = tdc.Customization
        qclists = qccust.Lists
        qclist = qclists.List("Delay_Reasons")
        qclistnode = qclist.RootNode
        ' The three items are added under the root in this order and saved together by the single
        ' Commit below; a failure before Commit skips this call's save.
        qclistnode.AddChild("TBD")
        qclistnode.AddChild("Not Relevant")
        qclistnode.AddChild("Out of Scope")
        qccust.Commit()

    End Sub


    Public Sub AddList()

        ' Creates Delay_Reasons and commits without error handling; unlike OpenList, it does not
        ' check IsListExist first, so any failure from AddList or Commit reaches the caller.
        Dim qccustom As TDAPIOLELib.Customization
        Dim qclists As TDAPIOLELib.CustomizationLists

        qccustom = tdc.Customization
        qclists = qccustom.Lists

        qclists.AddList("Delay_Reasons")

        qccustom.Commit()

    End Sub

End Module
