' Wraps one Analysis Services trace for an explorer tree, together with its server and a tree
' node. The constructor sets everything. The node's key and the index are the trace ID and the
' node's text is the trace name, so lookups go by ID while users see the name. Dispose releases
' nothing and only records that it has run.
Imports System
Imports System.Windows.Forms
Imports Microsoft.AnalysisServices

Public Class VALMEDEX_Explorer_Traces

    Implements IDisposable

    Private Const InternalLevelID As Int32 = 2
    Private pTreeNodeTrace As TreeNode

    Private pTraceIndex As String

    Public Property SSAS_Server As Server
    Public Property SSAS_Trace As Microsoft.AnalysisServices.Trace

    Public Property SSAS_Trace_Node() As TreeNode
        Get
            Return pTreeNodeTrace
        End Get
        Set(ByVal value As TreeNode)
            pTreeNodeTrace = value
        End Set
    End Property

    Public ReadOnly Property SSAS_Trace_Index() As String
        Get
            Return pTraceIndex
        End Get
    End Property

    Public Sub New(ByVal oSSAS_Server As Server, ByVal oSSAS_Trace As Microsoft.AnalysisServices.Trace)

        Me.SSAS_Server = oSSAS_Server
        Me.SSAS_Trace = oSSAS_Trace
        ' The ID is copied once here, so later changes to the trace's ID are not reflected in the
        ' index or in the node key.
        Me.pTraceIndex = oSSAS_Trace.ID
        Me.pTreeNodeTrace = New TreeNode
        Me.pTreeNodeTrace.Name = (oSSAS_Trace.ID)
        Me.pTreeNodeTrace.Text = (oSSAS_Trace.Name)

    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
