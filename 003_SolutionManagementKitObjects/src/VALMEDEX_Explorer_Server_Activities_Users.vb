' Shows the users and sessions of an Analysis Services server as a tree branch and as list-view
' pages, reading them through ADOMD from $System.discover_sessions. The constructor opens one
' connection and records its session ID so that user session counts leave it out. Reading
' Activities_TreeNode calls SetTreeNode, which rebuilds the "Users" node and, through QueryUsers,
' refills pslUsers (user name to session count). ActivitiesProperties reads pslUsers for levels 1
' and 2, so the tree must be requested first. For level 3 it loads the chosen user's session rows
' into pslUsersActivityData, then SetListViewBasics, SetListviewItems and GetColumnData turn them
' into rows, one column at a time.
Imports Microsoft.AnalysisServices
Imports Microsoft.AnalysisServices.AdomdClient
Imports System.Drawing
Imports System.Windows.Forms

Public Class VALMEDEX_Explorer_Server_Activities_Users

#Region "Declares"

    ''' <summary>
    ''' Main connection opened by the constructor and set to Nothing if that fails. QuerySessions
    ''' and QuerySessionsReader clone it rather than querying on it directly.
    ''' </summary>
    Private pADOMD_Connection As AdomdConnection
    ''' <summary>
    ''' Reader for the users query, held in a field only while QueryUsers runs and cleared at its
    ''' end.
    ''' </summary>
    Private pADOMD_Reader As AdomdDataReader

    ''' <summary>
    ''' Root "Users" node, created on the first SetTreeNode call; its children are cleared and
    ''' rebuilt on each level 1 or 2 request.
    ''' </summary>
    Private pTreeNodeActivities As TreeNode

    ''' <summary>
    ''' Column definitions read from settings in the constructor. Each column Name is split on ":"
    ''' and its first part is the ID that GetColumnData maps to a value.
    ''' </summary>
    Private pSSAS_Server_Activities_Users_1_PropertyPage_Columns As String
    Private pSSAS_Server_Activities_Users_2_PropertyPage_Columns As String

    ''' <summary>
    ''' Connections opened by this class, keyed by session ID, so that QuerySessions can leave their
    ''' sessions out of the counts. Only the constructor adds to it.
    ''' </summary>
    Private pslOwnConnections As SortedList
    ''' <summary>
    ''' User name to session count, refilled by QueryUsers. Its keys drive the tree children and the
    ''' level 1 and 2 rows, and column "02" shows the count.
    ''' </summary>
    Private pslUsers As SortedList
    Private pslUsersProperties As SortedList(Of String, VALMEDEX_Explorer_ListViewGeneric)
    ''' <summary>
    ''' Session records of one user, keyed by SESSION_ID and replaced on every level 3 request.
    ''' </summary>
    Private pslUsersActivityData As Generic.SortedList(Of String, VALMEDEX_Explorer_UserActivityData)

    Private pListViewUsers As ListView

    ''' <summary>
    ''' List view for levels 1 and 2, with one row per user; created once, then cleared and
    ''' refilled.
    ''' </summary>
    Private pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_1 As VALMEDEX_Explorer_ListViewGeneric
    ''' <summary>
    ''' List view for level 3, with one row per session of one user; reused the same way.
    ''' </summary>
    Private pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_2 As VALMEDEX_Explorer_ListViewGeneric

    Private Const c_QueryUsers As String = "select distinct SESSION_USER_NAME from $System.discover_sessions order by SESSION_USER_NAME"
    ''' <summary>
    ''' {0} is replaced by the user name with single quotes doubled, so O'Neil becomes O''Neil and
    ''' the name stays inside the string literal.
    ''' </summary>
    Private Const c_QueryUserSessions As String = "select SESSION_CONNECTION_ID,SESSION_ID from $System.discover_sessions where SESSION_USER_NAME = '{0}' order by SESSION_CONNECTION_ID"
    ''' <summary>
    ''' Same filter as c_QueryUserSessions, but it returns the columns that SetUserActivityData
    ''' copies into each record.
    ''' </summary>
    Private Const c_QueryUserSessionData As String = "select SESSION_USER_NAME,SESSION_USED_MEMORY,SESSION_CURRENT_DATABASE,SESSION_CONNECTION_ID,SESSION_SPID, SESSION_CPU_TIME_MS,SESSION_COMMAND_COUNT, SESSION_LAST_COMMAND,SESSION_LAST_COMMAND_CPU_TIME_MS, SESSION_ELAPSED_TIME_MS, SESSION_ID,SESSION_STATUS  from $System.discover_sessions where SESSION_USER_NAME = '{0}' order by SESSION_CONNECTION_ID"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Default property. Each Get rebuilds the tree for the level through SetTreeNode, so every
    ''' read queries the server; Set replaces the root node outright.
    ''' </summary>
    Default Public Property Activities_TreeNode(ByVal LevelID As Integer, ByVal FullPath() As String) As TreeNode
        Get
            SetTreeNode(LevelID, FullPath)
            Return pTreeNodeActivities
        End Get
        Set(ByVal value As TreeNode)
            pTreeNodeActivities = value
        End Set
    End Property

    ''' <summary>
    ''' FullPath is joined with "\" to name the page, so the elements A, B, C give "A\B\C". Levels 1
    ''' and 2 list pslUsers as last filled by SetTreeNode.
    ''' </summary>
    Public ReadOnly Property ActivitiesProperties(ByVal LevelID As Integer, ByVal FullPath() As String) As ListView
        Get
            Dim ofolderResourceHandling As VALMEDEX_Explorer_ListViewGeneric = Nothing
            Dim sPath As String = Join(FullPath, "\")
            Select Case LevelID
                Case 1
                    SetListViewBasics(LevelID, sPath)
                    Me.pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_1.ObjectPropertyPage.Name = sPath
                    Return pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_1.ObjectPropertyPage
                ' Level 2 shows the same user list as level 1.
                Case 2
                    SetListViewBasics(LevelID, sPath)
                    Me.pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_1.ObjectPropertyPage.Name = sPath
                    Return pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_1.ObjectPropertyPage
                Case 3
                    ' At level 3, FullPath(3) is the user name, so the path A, B, C, alice selects
                    ' alice. Session data must be loaded first, because SetListViewBasics reads
                    ' pslUsersActivityData.
                    SetUserActivityData(FullPath(LevelID))
                    SetListViewBasics(LevelID, sPath, FullPath(LevelID))
                    ' A user missing from the last QueryUsers result gives Nothing, even though
                    ' the page was already rebuilt.
                    If pslUsers.ContainsKey(FullPath(LevelID)) Then
                        Me.pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_2.ObjectPropertyPage.Name = sPath
                        Return pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_2.ObjectPropertyPage
                    Else
                        Return Nothing
                    End If
                Case 4
                    Return Nothing
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    Public ReadOnly Property SSAS_Server_Activities_Users_1_PropertyPage_Columns() As String
        Get
            Return pSSAS_Server_Activities_Users_1_PropertyPage_Columns
        End Get
    End Property

    Public ReadOnly Property SSAS_Server_Activities_Users_2_PropertyPage_Columns() As String
        Get
            Return pSSAS_Server_Activities_Users_2_PropertyPage_Columns
        End Get
    End Property

#End Region

#Region "Methods"

#Region "TreeNode"

#End Region

#Region "ListView"

    ''' <summary>
    ''' Replaces pslUsersActivityData with one record per session row of the user, copying each
    ''' column into the matching field.
    ''' </summary>
    Private Sub SetUserActivityData(ByVal UserName As String)
        Dim oReader As AdomdDataReader
        pslUsersActivityData = New Generic.SortedList(Of String, VALMEDEX_Explorer_UserActivityData)
        oReader = QuerySessionsReader(UserName)
        ' Without a reader the new collection stays empty, so the level 3 page shows no rows.
        If IsNothing(oReader) = False Then
            Do While oReader.Read
                Dim UserActivityRecord As New VALMEDEX_Explorer_UserActivityData
                UserActivityRecord.SessionId = oReader.Item("SESSION_CONNECTION_ID")
                UserActivityRecord.SessionCommand = oReader.Item("SESSION_LAST_COMMAND")
                UserActivityRecord.SessionCommandCount = oReader.Item("SESSION_COMMAND_COUNT")
                UserActivityRecord.SessionCPUTime = oReader.Item("SESSION_CPU_TIME_MS")
                UserActivityRecord.SessionCurrentDatabase = oReader.Item("SESSION_CURRENT_DATABASE")
                UserActivityRecord.SessionElapsedTime = oReader.Item("SESSION_ELAPSED_TIME_MS")
                UserActivityRecord.SessionLastCPUTime = oReader.Item("SESSION_LAST_COMMAND_CPU_TIME_MS")
                UserActivityRecord.SessionMemory = oReader.Item("SESSION_USED_MEMORY")
                UserActivityRecord.SessionStatus = oReader.Item("SESSION_STATUS")
                ' Rows are keyed by SESSION_ID, so two sessions on one connection do not make Add
                ' throw.
                pslUsersActivityData.Add(oReader.Item("SESSION_ID"), UserActivityRecord)
            Loop
            oReader.Close()
            oReader = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Creates the level's list view on first use or clears its items. It then adds one row per
    ''' user (levels 1 and 2) or per session record (level 3), using icon key 0 for a per-level
    ''' image.
    ''' </summary>
    Private Sub SetListViewBasics(ByVal LevelID As Integer, _
                            ByVal Name As String, _
                            Optional ByVal UserName As String = Nothing)
        Dim oslObject As New SortedList(Of Integer, Icon)
        Dim sObjectName As String
        Dim oVALMEDEX_Explorer_UserActivityData As VALMEDEX_Explorer_UserActivityData

        Select Case LevelID
            Case 1, 2
                oslObject.Add(0, My.Resources.user)
                If IsNothing(pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_1) Then
                    pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_1 = New VALMEDEX_Explorer_ListViewGeneric(Name, SSAS_Server_Activities_Users_1_PropertyPage_Columns, oslObject, False)
                Else
                    pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_1.ClearAllItems()
                End If
                ' pslUsers is sorted, so user rows are added in name order.
                For Each sObjectName In pslUsers.Keys
                    SetListviewItems(LevelID, sObjectName, oslObject)
                Next
            Case 3
                ' Without a user name, level 3 leaves the page as it is.
                If IsNothing(UserName) Then
                    'Nothing to do
                Else
                    If IsNothing(pslUsersProperties) Then
                        pslUsersProperties = New SortedList(Of String, VALMEDEX_Explorer_ListViewGeneric)
                    End If
                    oslObject.Add(0, My.Resources.Command)
                    If IsNothing(pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_2) Then
                        pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_2 = New VALMEDEX_Explorer_ListViewGeneric(Name, SSAS_Server_Activities_Users_2_PropertyPage_Columns, oslObject, False)
                    Else
                        pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_2.ClearAllItems()
                    End If
                    ' Rows follow the SESSION_ID sort of pslUsersActivityData, not the
                    ' connection-ID order of the query.
                    For Each oVALMEDEX_Explorer_UserActivityData In pslUsersActivityData.Values
                        SetListviewItems(LevelID, UserName, oslObject, oVALMEDEX_Explorer_UserActivityData)
                    Next
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Builds or refreshes one row. An item with the same key is reused with its subitems rebuilt;
    ''' otherwise a new item is made. Column 0 sets Text and each later column appends a subitem, so
    ''' the subitem order matches the column headers.
    ''' </summary>
    Private Sub SetListviewItems(ByVal LevelID As Integer, _
                                 ByVal Name As String, _
                                 ByVal oslObject As SortedList(Of Integer, Icon), _
                                 Optional ByVal oVALMEDEX_Explorer_UserActivityData As VALMEDEX_Explorer_UserActivityData = Nothing)
        Dim intColumn As Integer = 0
        Dim sColumnID() As String
        Dim oListViewItem As ListViewItem = Nothing

        Select Case LevelID
            Case 1, 2
                With pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_1.ObjectPropertyPage
                    If .Items.ContainsKey(Name) Then
                        oListViewItem = .Items(Name)
                        oListViewItem.UseItemStyleForSubItems = True
                    End If
                    For Each oListViewColumn As ColumnHeader In .Columns
                        ' A column named 02:Count, for example, gives the ID "02".
                        sColumnID = Split(oListViewColumn.Name, ":")
                        If intColumn = 0 Then
                            If IsNothing(oListViewItem) Then
                                oListViewItem = New ListViewItem
                                oListViewItem.Name = Name
                                oListViewItem.Text = GetColumnData(LevelID, Name, sColumnID(0)).ToString
                            Else
                                oListViewItem.SubItems.Clear()
                            End If
                        Else
                            If IsNothing(oListViewItem) = False Then
                                oListViewItem.SubItems.Add(GetColumnData(LevelID, Name, sColumnID(0)).ToString)
                            End If
                        End If
                        intColumn = intColumn + 1
                    Next
                    If IsNothing(oListViewItem) = False Then
                        ' ImageKey is a String, so the integer 0 is stored as the key "0".
                        oListViewItem.ImageKey = 0
                        pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_1.AddItem(oListViewItem)
                    End If
                End With
            Case 3
                With pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_2.ObjectPropertyPage
                    ' Session rows are keyed by connection ID, so sessions that share a connection
                    ' share one row, which shows the last of them.
                    If .Items.ContainsKey(oVALMEDEX_Explorer_UserActivityData.SessionId) Then
                        oListViewItem = .Items(oVALMEDEX_Explorer_UserActivityData.SessionId)
                        oListViewItem.UseItemStyleForSubItems = True
                    End If
                    For Each oListViewColumn As ColumnHeader In .Columns
                        sColumnID = Split(oListViewColumn.Name, ":")
                        If intColumn = 0 Then
                            If IsNothing(oListViewItem) Then
                                oListViewItem = New ListViewItem
                                oListViewItem.Name = oVALMEDEX_Explorer_UserActivityData.SessionId
                                oListViewItem.Text = GetColumnData(LevelID, oVALMEDEX_Explorer_UserActivityData.SessionId, sColumnID(0), oVALMEDEX_Explorer_UserActivityData).ToString
                            Else
                                oListViewItem.SubItems.Clear()
                                ' Text is set again after clearing, so the first column shows the
                                ' current record's value.
                                oListViewItem.Text = GetColumnData(LevelID, oVALMEDEX_Explorer_UserActivityData.SessionId, sColumnID(0), oVALMEDEX_Explorer_UserActivityData).ToString
                            End If
                        Else
                            If IsNothing(oListViewItem) = False Then
                                oListViewItem.SubItems.Add(GetColumnData(LevelID, oVALMEDEX_Explorer_UserActivityData.SessionId, sColumnID(0), oVALMEDEX_Explorer_UserActivityData).ToString)
                            End If
                        End If
                        intColumn = intColumn + 1
                    Next
                    If IsNothing(oListViewItem) = False Then
                        oListViewItem.ImageKey = 0
                        pVALMEDEX_Explorer_ListViewGeneric_Server_Activities_Users_2.AddItem(oListViewItem)
                    End If
                End With
        End Select
    End Sub

    ''' <summary>
    ''' Maps a column ID to display text. For levels 1 and 2, "01" is the user name and "02" the
    ''' session count from pslUsers; for level 3, "01" to "09" pick one field of the session record.
    ''' An unknown ID, or level 3 with no record, returns Nothing.
    ''' </summary>
    Private Function GetColumnData(ByVal LevelID As Integer, _
                                   ByVal Name As String, _
                                   ByVal ID As String, _
                                   Optional ByVal oVALMEDEX_Explorer_UserActivityData As VALMEDEX_Explorer_UserActivityData = Nothing) As Object
        Dim strReturn As String = Nothing
        Select Case LevelID
            Case 1, 2
                Select Case ID
                    Case "01"
                        strReturn = Name
                    Case "02"
                        ' The Integer count is stored as a string, so 3 becomes "3".
                        strReturn = pslUsers.Item(Name)
                End Select
            Case 3
                If IsNothing(oVALMEDEX_Explorer_UserActivityData) Then
                    'Nothing to do
                Else
                    Select Case ID
                        Case "01"
                            strReturn = oVALMEDEX_Explorer_UserActivityData.SessionId
                        Case "02"
                            strReturn = oVALMEDEX_Explorer_UserActivityData.SessionElapsedTime
                        Case "03"
                            strReturn = oVALMEDEX_Explorer_UserActivityData.SessionCPUTime
                        Case "04"
                            strReturn = oVALMEDEX_Explorer_UserActivityData.SessionLastCPUTime
                        Case "05"
                            strReturn = oVALMEDEX_Explorer_UserActivityData.SessionCommand
                        Case "06"
                            strReturn = oVALMEDEX_Explorer_UserActivityData.SessionCurrentDatabase
                        Case "07"
                            strReturn = oVALMEDEX_Explorer_UserActivityData.SessionMemory
                        Case "08"
                            strReturn = oVALMEDEX_Explorer_UserActivityData.SessionCommandCount
                        Case "09"
                            strReturn = oVALMEDEX_Explorer_UserActivityData.SessionStatus
                    End Select
                End If
        End Select
        ' Declared as Object, but the value is a String or Nothing.
        Return strReturn
    End Function

#End Region

#End Region

#Region "Private"

    ''' <summary>
    ''' Reads the column settings, opens the connection and registers its session. On any exception
    ''' the connection and both lists are set to Nothing, and the query methods need a connection
    ''' that opened.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        Try
            pSSAS_Server_Activities_Users_1_PropertyPage_Columns = My.Settings.SSAS_Server_Activities_Users_1_PropertyPage_Columns
            pSSAS_Server_Activities_Users_2_PropertyPage_Columns = My.Settings.SSAS_Server_Activities_Users_2_PropertyPage_Columns
            pslOwnConnections = New SortedList
            pslUsers = New SortedList
            pADOMD_Connection = New AdomdConnection(ConnectionString)
            pADOMD_Connection.Open()
            ' Registering the main session keeps it out of the counts that QuerySessions returns
            ' for the account running this code.
            pslOwnConnections.Add(pADOMD_Connection.SessionID, pADOMD_Connection)
        Catch ex As Exception
            pADOMD_Connection = Nothing
            pslOwnConnections = Nothing
            pslUsers = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds pslUsers from scratch with each distinct user and its count, and returns the same
    ''' list. SetTreeNode calls it on every level 1 or 2 request.
    ''' </summary>
    Private Function QueryUsers() As SortedList
        Dim oCommand As AdomdCommand = pADOMD_Connection.CreateCommand
        oCommand.CommandText = c_QueryUsers
        oCommand.CommandType = Data.CommandType.Text
        pADOMD_Reader = oCommand.ExecuteReader
        If IsNothing(pADOMD_Reader) Then
        Else
            pslUsers = New SortedList
            Do While pADOMD_Reader.Read
                ' Skips names already present, since SortedList.Add throws on a duplicate key.
                If pslUsers.ContainsKey(pADOMD_Reader("SESSION_USER_NAME")) Then
                Else
                    ' QuerySessions uses a cloned connection, so the nested query does not run on
                    ' this connection while its users reader is still open.
                    pslUsers.Add(pADOMD_Reader("SESSION_USER_NAME"), QuerySessions(pADOMD_Reader("SESSION_USER_NAME")))
                End If
            Loop
        End If
        pADOMD_Reader.Close()
        pADOMD_Reader = Nothing
        Return pslUsers
    End Function

    ''' <summary>
    ''' Counts a user's session rows, leaving out sessions in pslOwnConnections. It returns -1
    ''' without a reader; for rows S1, S2, S3 where S2 is registered, it returns 2. The clone is
    ''' opened and closed within the call.
    ''' </summary>
    Private Function QuerySessions(ByVal Username As String) As Integer
        Dim ADOMD_Cnn As AdomdConnection
        Dim ADOMD_Reader As AdomdDataReader
        Dim intReturn As Integer = -1
        ADOMD_Cnn = pADOMD_Connection.Clone
        ADOMD_Cnn.Open()
        Dim oCommand As AdomdCommand = ADOMD_Cnn.CreateCommand
        oCommand.CommandText = Replace(c_QueryUserSessions, "{0}", Replace(Username, "'", "''"))
        oCommand.CommandType = Data.CommandType.Text
        ADOMD_Reader = oCommand.ExecuteReader
        If IsNothing(ADOMD_Reader) Then
        Else
            intReturn = 0
            Do While ADOMD_Reader.Read
                ' SESSION_ID is compared with the AdomdConnection.SessionID keys added by the
                ' constructor.
                If pslOwnConnections.ContainsKey(ADOMD_Reader("SESSION_ID")) Then
                Else
                    intReturn = intReturn + 1
                End If
            Loop
        End If
        ADOMD_Reader.Close()
        ADOMD_Reader = Nothing
        ADOMD_Cnn.Close()
        Return intReturn
    End Function

    ''' <summary>
    ''' The reader is returned still open on its cloned connection. The caller must read it and
    ''' close it, which also closes the cloned connection.
    ''' </summary>
    Private Function QuerySessionsReader(ByVal Username As String) As AdomdDataReader
        Dim ADOMD_Cnn As AdomdConnection
        Dim ADOMD_Reader As AdomdDataReader
        ' Each call opens a new clone, so every reader returned holds its own connection.
        ADOMD_Cnn = pADOMD_Connection.Clone
        ADOMD_Cnn.Open()
        Dim oCommand As AdomdCommand = ADOMD_Cnn.CreateCommand
        oCommand.CommandText = Replace(c_QueryUserSessionData, "{0}", Replace(Username, "'", "''"))
        oCommand.CommandType = Data.CommandType.Text
        ADOMD_Reader = oCommand.ExecuteReader(Data.CommandBehavior.CloseConnection)
        Return ADOMD_Reader
    End Function

    Private Function QueryCommandsReader(ByVal SPID As Integer) As AdomdDataReader
    End Function

    ''' <summary>
    ''' Creates the root "Users" node on first use. For levels 1 and 2 it clears the children,
    ''' reruns QueryUsers and adds one child per user; level 2 also adds one grandchild per session
    ''' row. Levels 3 and 4 leave the tree unchanged.
    ''' </summary>
    Private Sub SetTreeNode(ByVal LevelID As Integer, ByVal FullPath() As String)
        Dim ADOMD_Reader_1 As AdomdDataReader = Nothing
        Dim ADOMD_Reader_2 As AdomdDataReader = Nothing
        Dim oTreeNode As VALMEDEX_Explorer_TreeNode
        If IsNothing(pTreeNodeActivities) Then
            pTreeNodeActivities = New TreeNode
            oTreeNode = New VALMEDEX_Explorer_TreeNode("Users", "Users", VALMEDEX_Explorer_Icons.Users)
            pTreeNodeActivities = oTreeNode.ObjectTreeNode
        End If
        Select Case LevelID
            Case 1
                ' A one-element path uses index 0, because FullPath(1) would be out of range; the
                ' value only goes to debug output.
                If FullPath.Count = 1 Then
                    Debug.WriteLine(FullPath(LevelID - 1))
                Else
                    Debug.WriteLine(FullPath(LevelID))
                End If
                If pTreeNodeActivities.Nodes.Count > 0 Then
                    pTreeNodeActivities.Nodes.Clear()
                End If
                QueryUsers()
                For Each sUserName As String In pslUsers.Keys
                    If pTreeNodeActivities.Nodes.ContainsKey(sUserName) Then
                    Else 'Add
                        oTreeNode = New VALMEDEX_Explorer_TreeNode(sUserName, sUserName, VALMEDEX_Explorer_Icons.User)
                        pTreeNodeActivities.Nodes.Add(oTreeNode.ObjectTreeNode)
                    End If
                Next
            Case 2
                Debug.WriteLine(FullPath(LevelID))
                If pTreeNodeActivities.Nodes.Count > 0 Then
                    pTreeNodeActivities.Nodes.Clear()
                End If
                QueryUsers()
                For Each sUserName As String In pslUsers.Keys
                    If pTreeNodeActivities.Nodes.ContainsKey(sUserName) Then
                    Else 'Add
                        ' A failure for one user goes to debug output and closes its reader. That
                        ' user's node is not added, and the loop continues with the next user.
                        Try
                            Dim oTreeNodeUser As New VALMEDEX_Explorer_TreeNode(sUserName, sUserName, VALMEDEX_Explorer_Icons.User)
                            ADOMD_Reader_2 = QuerySessionsReader(sUserName)
                            Do While ADOMD_Reader_2.Read
                                ' Session nodes use the connection ID as both key and text; two
                                ' sessions on one connection give two nodes with the same key.
                                Dim oTreeNodeSession As New VALMEDEX_Explorer_TreeNode(ADOMD_Reader_2("SESSION_CONNECTION_ID"), ADOMD_Reader_2("SESSION_CONNECTION_ID"), VALMEDEX_Explorer_Icons.User)
                                oTreeNodeUser.ObjectTreeNode.Nodes.Add(oTreeNodeSession.ObjectTreeNode)
                            Loop
                            ADOMD_Reader_2.Close()
                            oTreeNodeUser.ObjectTreeNode.Text = oTreeNodeUser.ObjectTreeNode.Text
                            pTreeNodeActivities.Nodes.Add(oTreeNodeUser.ObjectTreeNode)
                        Catch ex As Exception
                            Debug.WriteLine(ex.Message)
                            If Not IsNothing(ADOMD_Reader_2) Then ADOMD_Reader_2.Close()
                        End Try
                    End If
                Next
            Case 3
                'Nothing can be done here
            Case 4
                'Nothing can be done here
        End Select
    End Sub

#End Region

End Class
