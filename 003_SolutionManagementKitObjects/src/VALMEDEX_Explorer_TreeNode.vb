' Builds a TreeNode with the given key, text and image index, using the text as its tooltip and
' the same image whether selected or not; ObjectTreeNode exposes the node and can replace it.
Imports System.Windows.Forms
Public Class VALMEDEX_Explorer_TreeNode
    Private oTreeNode As New TreeNode

    Public Property ObjectTreeNode As TreeNode
        Get
            Return oTreeNode
        End Get
        Set(value As TreeNode)
            oTreeNode = value
        End Set
    End Property

    Public Sub New(ByVal Name As String, ByVal Text As String, ByVal oImageListIndex As Integer)
        With oTreeNode
            .Name = Name
            .Text = Text
            .SelectedImageIndex = oImageListIndex
            .ImageIndex = oImageListIndex
            .ToolTipText = Text
        End With
    End Sub
End Class
