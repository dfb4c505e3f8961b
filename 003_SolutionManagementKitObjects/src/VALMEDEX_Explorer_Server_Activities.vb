' Reads live session data from an Analysis Services server through three ADOMD connections and
' turns it into a Users tree node plus ListViews for users, their sessions and the commands of one
' session. The constructor opens the connections, records their session IDs and calls
' BuildTreeNode. BuildTreeNode runs the user query on connection 0 and, for each user while that
' reader is still open, runs session queries on connections 1 and 2. Sorted lists built there hold
' per-user session views, per-user tree nodes and a connection-ID-to-SPID map, which
' ActivitiesProperties reads to answer a selected tree path. The timer's Elapsed handler reruns
' BuildTreeNode, which replaces all of that state.
Option Explicit On
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Microsoft.AnalysisServices
Imports Microsoft.AnalysisServices.AdomdClient

Imports System.Threading
Imports Solution_Management_Kit_Generic

Public Class VALMEDEX_Explorer_Server_Activities


    ' ****************  --- ADOMD Access (Start) --- ****************
    Private pADOMD_Connection(2) As AdomdConnection
    ''' <summary>
    ''' Index 0 serves the user query, 1 the session count, and 2 the session and command readers,
    ''' so queries issued while the user reader on connection 0 is still open go through other
    ''' connections.
    ''' </summary>
    Private pADOMD_Command(2) As AdomdCommand
    Private pADOMD_Reader(2) As AdomdDataReader
    ''' <summary>
    ''' Interval of 1000 ms; each Elapsed rebuilds the whole tree and all lists, and
    ''' System.Timers.Timer raises Elapsed on a thread pool thread, not the UI thread.
    ''' </summary>
    Private WithEvents pTimer As New System.Timers.Timer(1000)
    ' =============== --- ADOMD Access (End) --- ===============

    Private pTreeNodeActivities As TreeNode
    ''' <summary>
    ''' Keyed by the server session ID of each of the three own connections; used to hide those
    ''' sessions from counts and session lists.
    ''' </summary>
    Private pslOwnConnections As SortedList
    ''' <summary>
    ''' One row per user name with its session count; the same instance is returned for levels 1 and
    ''' 2 and is replaced on each rebuild.
    ''' </summary>
    Private pListViewUsers As ListView
    ''' <summary>
    ''' User name to that user's sessions ListView.
    ''' </summary>
    Private pslUsers As SortedList
    ''' <summary>
    ''' User name to that user's TreeNode, so BuildListViewSessions can attach connection nodes to
    ''' it.
    ''' </summary>
    Private pslUsersTreeNodes As SortedList
    ''' <summary>
    ''' SESSION_CONNECTION_ID to SESSION_SPID; GetCommandListView uses it to find the SPID whose
    ''' commands it queries.
    ''' </summary>
    Private pslConnectionIDSPID As SortedList

    ' ************* Properties for Server Activites
    Public ReadOnly Property ActivitiesProperties(ByVal LevelID As Integer, ByVal FullPath As String()) As ListView
        Get
            ' LevelID also indexes FullPath, so FullPath needs at least LevelID + 1 entries; for
            ' example, level 3 with path x, y, z, alice returns the sessions view stored under
            ' alice. Levels 1 and 2 rename the shared users view to the joined path.
            Select Case LevelID
                Case 1
                    pListViewUsers.Name = Join(FullPath, "\")
                    Return pListViewUsers
                Case 2
                    pListViewUsers.Name = Join(FullPath, "\")
                    Return pListViewUsers
                Case 3
                    If pslUsers.ContainsKey(FullPath(LevelID)) Then
                        Return pslUsers(FullPath(LevelID))
                    Else
                        Return Nothing
                    End If
                Case 4
                    ' At level 4 the path element is a connection ID, converted with CInt and
                    ' mapped to its SPID; a new ListView is built from a fresh query on every
                    ' call.
                    Return GetCommandListView(CInt(FullPath(LevelID)))
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    Public ReadOnly Property Activities_TreeNode() As TreeNode
        Get
            Return pTreeNodeActivities
        End Get
    End Property

    Public Sub New(ByVal ConnectionString As String)
        Try
            pslOwnConnections = New SortedList
            ' The three session IDs become keys of pslOwnConnections, so a duplicate session ID
            ' would make Add throw and lead into the catch block.
            For i As Integer = 0 To 2
                ' ******** SSAS Explorer open each time a new AdomdConnection to avoid SessionID conflicts  with Metadata Update (sync)
                pADOMD_Connection(i) = New AdomdConnection(ConnectionString)
                pADOMD_Connection(i).Open()
                ' *****************************************************************************************************************
                pslOwnConnections.Add(pADOMD_Connection(i).SessionID, pADOMD_Connection(i))
            Next
        Catch ex As Exception
            ' **************** General Catch ***********
            ' The connections opened before the failure are closed, and the failure is passed on.
            For Each oConnection As AdomdConnection In pADOMD_Connection
                If Not IsNothing(oConnection) Then oConnection.Close()
            Next
            pADOMD_Connection = Nothing
            pslOwnConnections = Nothing
            ' Throw without an argument rethrows the same exception with its stack trace, so
            ' BuildTreeNode is not reached after a failed open.
            Throw
        End Try

        ' ****************** Build TreeNodes for Sessions ******************
        BuildTreeNode()

    End Sub

    Private Function QueryUsers() As AdomdDataReader
        pADOMD_Command(0) = pADOMD_Connection(0).CreateCommand
        ' DISTINCT with ORDER BY gives each user name once, in sorted order; the only column,
        ' index 0, is SESSION_USER_NAME, which BuildTreeNode reads by index.
        pADOMD_Command(0).CommandText = "select distinct SESSION_USER_NAME from $System.discover_sessions order by SESSION_USER_NAME"
        pADOMD_Command(0).CommandType = CommandType.Text
        Dim vDataReader As AdomdDataReader = pADOMD_Command(0).ExecuteReader()

        Return vDataReader
    End Function

    Private Function QuerySessionsReader(ByVal Username As String) As AdomdDataReader
        pADOMD_Command(2) = pADOMD_Connection(2).CreateCommand
        ' The user name is embedded as a string literal with each single quote doubled, so O'Brien
        ' becomes 'O''Brien'.
        pADOMD_Command(2).CommandText = "select SESSION_USER_NAME,SESSION_CONNECTION_ID,SESSION_SPID, SESSION_CPU_TIME_MS, SESSION_LAST_COMMAND_CPU_TIME_MS, SESSION_ELAPSED_TIME_MS, SESSION_ID,SESSION_STATUS  from $System.discover_sessions where SESSION_USER_NAME = '" & Replace(Username, "'", "''") & "' order by SESSION_CONNECTION_ID"
        pADOMD_Command(2).CommandType = CommandType.Text
        Dim vDataReader As AdomdDataReader = pADOMD_Command(2).ExecuteReader()

        Return vDataReader
    End Function

    Private Function QueryCommandsReader(ByVal SPID As Integer) As AdomdDataReader
        pADOMD_Command(2) = pADOMD_Connection(2).CreateCommand
        ' The SPID is an Integer, so it is concatenated without quotes.
        pADOMD_Command(2).CommandText = "select * from $system.discover_commands where SESSION_SPID=" & SPID
        pADOMD_Command(2).CommandType = CommandType.Text
        Dim vDataReader As AdomdDataReader = pADOMD_Command(2).ExecuteReader()
        Return vDataReader
    End Function

    ''' <summary>
    ''' Shows only the COMMAND_TEXT column, one item per command row of the SPID mapped to this
    ''' connection ID.
    ''' </summary>
    Private Function GetCommandListView(ByVal ConnectionID As Integer) As ListView
        Dim vListView As New ListView
        Dim vadomdReader As AdomdDataReader
        vadomdReader = QueryCommandsReader(CInt(pslConnectionIDSPID(ConnectionID)))
        If Not IsNothing(vadomdReader) Then
            vListView.Name = ConnectionID
            vListView.Columns.Add("Comamnd Text")
            Do While vadomdReader.Read
                vListView.Items.Add(vadomdReader("COMMAND_TEXT"))
            Loop
            vadomdReader.Close()
            vListView.View = View.Details
            vListView.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)
        Else
            vListView = Nothing
        End If

        Return vListView
    End Function

    ''' <summary>
    ''' Returns -1 if no reader came back; otherwise it counts rows whose SESSION_ID is not an own
    ''' connection, so 5 rows of which 2 are own sessions give 3.
    ''' </summary>
    Private Function QuerySessions(ByVal Username As String) As Integer
        Dim vReturnValue As Integer = -1

        pADOMD_Command(1) = pADOMD_Connection(1).CreateCommand
        pADOMD_Command(1).CommandText = "select SESSION_CONNECTION_ID,SESSION_ID from $System.discover_sessions where SESSION_USER_NAME = '" & Replace(Username, "'", "''") & "' order by SESSION_CONNECTION_ID"
        pADOMD_Command(1).CommandType = CommandType.Text
        Dim vadomdReader As AdomdDataReader = pADOMD_Command(1).ExecuteReader()
        If Not IsNothing(vadomdReader) Then
            vReturnValue = 0
            Do While vadomdReader.Read
                If pslOwnConnections.ContainsKey(vadomdReader.Item("SESSION_ID")) Then
                    ' skip the connection used by JALTALOR Object (only if the SSMS instance mus ask for Metadata update while another Metadata update is running)
                Else
                    vReturnValue = vReturnValue + 1
                End If
            Loop
        End If
        vadomdReader.Close()

        Return vReturnValue
    End Function

    ''' <summary>
    ''' Besides the returned view, this adds connection child nodes to the user's tree node and
    ''' fills pslConnectionIDSPID as side effects.
    ''' </summary>
    Private Function BuildListViewSessions(ByVal UserName As String) As ListView
        Dim vListView As New ListView
        Dim vadomdReader As AdomdDataReader
        vadomdReader = QuerySessionsReader(UserName)
        If Not IsNothing(vadomdReader) Then
            ' The name comes from the current row of the users reader pADOMD_Reader(0), not from
            ' the sessions reader, so this method depends on being called inside BuildTreeNode's
            ' read loop.
            vListView.Name = pADOMD_Reader(0)("SESSION_USER_NAME")
            vListView.Columns.Add("SESSION_CONNECTION_ID")
            vListView.Columns.Add("SESSION_SPID")
            vListView.Columns.Add("SESSION_CPU_TIME_MS")
            vListView.Columns.Add("SESSION_LAST_COMMAND_CPU_TIME_MS")
            vListView.Columns.Add("SESSION_ELAPSED_TIME_MS")
            vListView.Columns.Add("SESSION_ID")
            vListView.Columns.Add("SESSION_STATUS")
            Do While vadomdReader.Read
                If pslOwnConnections.ContainsKey(vadomdReader.Item("SESSION_ID")) Then
                    ' skip the connection used by JALTALOR Object (only if the SSMS instance mus ask for Metadata update while another Metadata update is running)
                Else
                    Dim vLVI As New ListViewItem
                    vLVI.Name = vadomdReader("SESSION_CONNECTION_ID")
                    vLVI.Text = vadomdReader("SESSION_CONNECTION_ID")
                    ' Status 0 rows are shown in gray, any other status in black.
                    If vadomdReader("SESSION_STATUS") = 0 Then
                        vLVI.ForeColor = System.Drawing.Color.Gray
                    Else
                        vLVI.ForeColor = System.Drawing.Color.Black
                    End If
                    vLVI.SubItems.Add(vadomdReader("SESSION_SPID"))
                    vLVI.SubItems.Add(vadomdReader("SESSION_CPU_TIME_MS"))
                    vLVI.SubItems.Add(vadomdReader("SESSION_LAST_COMMAND_CPU_TIME_MS"))
                    vLVI.SubItems.Add(vadomdReader("SESSION_ELAPSED_TIME_MS"))
                    vLVI.SubItems.Add(vadomdReader("SESSION_ID"))
                    vLVI.SubItems.Add(vadomdReader("SESSION_STATUS"))
                    vListView.Items.Add(vLVI)
                    If vadomdReader("SESSION_STATUS") = 1 Then
                        ' Adaptation to ADOMD.Net: in this version only Session with Status=1 could be connected to VertiPaq (dynamically?)
                        DirectCast(pslUsersTreeNodes(UserName), TreeNode).Nodes.Add(vadomdReader("SESSION_CONNECTION_ID"))
                    End If
                    ' When several session rows share one connection ID, only the first SPID is
                    ' kept, and the ContainsKey check keeps Add from throwing.
                    If Not pslConnectionIDSPID.ContainsKey(vadomdReader("SESSION_CONNECTION_ID")) Then pslConnectionIDSPID.Add(vadomdReader("SESSION_CONNECTION_ID"), vadomdReader("SESSION_SPID"))
                End If
            Loop
            vadomdReader.Close()
            vListView.View = View.Details
            vListView.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)
        Else
            vListView = Nothing
        End If

        Return vListView
    End Function

    ''' <summary>
    ''' Each call creates a new root node and, when the user query returns a reader, new sorted
    ''' lists and a new users view, so references taken from an earlier call keep the old data.
    ''' </summary>
    Private Sub BuildTreeNode()

        pTreeNodeActivities = New TreeNode
        ' The root is named after connection 0's session ID, the same name given to the users
        ' view.
        pTreeNodeActivities.Name = pADOMD_Connection(0).SessionID
        pTreeNodeActivities.Text = "Users"
        pTreeNodeActivities.ImageIndex = VALMEDEX_Explorer_Icons.Users
        pTreeNodeActivities.SelectedImageIndex = VALMEDEX_Explorer_Icons.Users
        pADOMD_Reader(0) = QueryUsers()
        If Not IsNothing(pADOMD_Reader(0)) Then

            pslUsers = New SortedList
            pslUsersTreeNodes = New SortedList
            pslConnectionIDSPID = New SortedList
            Dim vListViewUsers As New ListView
            vListViewUsers.Name = pADOMD_Connection(0).SessionID
            vListViewUsers.Columns.Add("User Name")
            vListViewUsers.Columns.Add("Sessions")

            While pADOMD_Reader(0).Read
                Dim vLVI As New ListViewItem
                ' Rows with a null user name are skipped, so no tree node or list row is made for
                ' them.
                If Not IsDBNull(pADOMD_Reader(0)("SESSION_USER_NAME")) Then
                    If Not pslUsers.ContainsKey(pADOMD_Reader(0)("SESSION_USER_NAME")) Then
                        ' ------ buid TreeNode
                        Dim vTreeNodeUser As New TreeNode
                        vTreeNodeUser.Name = pADOMD_Reader(0)("SESSION_USER_NAME")
                        vTreeNodeUser.Text = pADOMD_Reader(0)("SESSION_USER_NAME")
                        vTreeNodeUser.ImageIndex = VALMEDEX_Explorer_Icons.User
                        vTreeNodeUser.SelectedImageIndex = VALMEDEX_Explorer_Icons.User
                        pTreeNodeActivities.Nodes.Add(vTreeNodeUser)
                        ' --- Save In Sorted List to access quiclylater (i.e.: Expand onlu after metadata sync)
                        pslUsersTreeNodes.Add(pADOMD_Reader(0)("SESSION_USER_NAME"), vTreeNodeUser)
                        ' The tree node must be registered in pslUsersTreeNodes before this call,
                        ' because BuildListViewSessions looks it up by user name; the key here is
                        ' column 0, the same user name.
                        pslUsers.Add(pADOMD_Reader(0)(0), BuildListViewSessions(pADOMD_Reader(0)("SESSION_USER_NAME")))
                        vLVI.Name = pADOMD_Reader(0)("SESSION_USER_NAME")
                        vLVI.Text = pADOMD_Reader(0)("SESSION_USER_NAME")
                        If Not vListViewUsers.Items.ContainsKey(pADOMD_Reader(0)("SESSION_USER_NAME")) Then
                            ' The Sessions column shows the count from QuerySessions on connection
                            ' 1, which is -1 when that query returned no reader.
                            vLVI.SubItems.Add(CStr(QuerySessions(pADOMD_Reader(0)("SESSION_USER_NAME"))))
                            vListViewUsers.Items.Add(vLVI)
                        End If
                    End If
                End If
            End While
            ' Closing the reader frees connection 0 for the next query on it.
            pADOMD_Reader(0).Close()
            vListViewUsers.View = View.Details
            vListViewUsers.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)
            pListViewUsers = vListViewUsers
        End If

    End Sub


    Private Sub pTimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles pTimer.Elapsed
        ' Rebuilds everything from fresh server queries on each tick.
        BuildTreeNode()
    End Sub

End Class
