' Wraps one Analysis Services assembly for an explorer tree, together with the server it came from
' and a tree node. The constructor sets everything. The node's key and the index are both the
' assembly ID, while the node's text is the assembly name, so callers find the node by ID and
' users see the name. Dispose releases nothing; it only records that it has run.
Imports System
Imports System.Windows.Forms
Imports Microsoft.AnalysisServices

Public Class VALMEDEX_Explorer_Assemblies

    Implements IDisposable

    Private Const InternalLevelID As Int32 = 2
    Private pTreeNodeAssembly As TreeNode

    Private pAssemblyIndex As String

    Public Property SSAS_Server As Server
    Public Property SSAS_Assembly As Assembly

    Public Property SSAS_Assembly_Node() As TreeNode
        Get
            Return pTreeNodeAssembly
        End Get
        Set(ByVal value As TreeNode)
            pTreeNodeAssembly = value
        End Set
    End Property

    Public ReadOnly Property SSAS_Assembly_Index() As String
        Get
            Return pAssemblyIndex
        End Get
    End Property

    Public Sub New(ByVal oSSAS_Server As Server, ByVal oSSAS_Assembly As Assembly)

        Me.SSAS_Server = oSSAS_Server
        Me.SSAS_Assembly = oSSAS_Assembly
        ' The ID is copied once here, so a later change to the assembly's ID is not reflected in
        ' the index or in the node key.
        Me.pAssemblyIndex = oSSAS_Assembly.ID
        Me.pTreeNodeAssembly = New TreeNode
        Me.pTreeNodeAssembly.Name = (oSSAS_Assembly.ID)
        Me.pTreeNodeAssembly.Text = (oSSAS_Assembly.Name)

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
