' Wraps a ContextMenuStrip built from one or several tool strip items. When an item is clicked, it
' writes the item's name to debug output and re-raises the click as its own ItemClicked, with the
' original sender and arguments.
Imports System.Windows.Forms
Public Class VALMEDEX_Explorer_TreeViewMenu
    Public Event ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs)
    Private WithEvents pContextmenu As ContextMenuStrip
    Public ReadOnly Property ContextMenu As ContextMenuStrip
        Get
            Return pContextmenu
        End Get
    End Property
    Public Sub New(ByVal Value As ToolStripItem)
        pContextmenu = New ContextMenuStrip
        pContextmenu.Items.Add(Value)
    End Sub
    ''' <summary>
    ''' Items are added in array order, which becomes their order in the menu.
    ''' </summary>
    Public Sub New(ByVal Value As ToolStripItem())
        pContextmenu = New ContextMenuStrip
        For Each Item As ToolStripItem In Value
            pContextmenu.Items.Add(Item)
        Next
    End Sub

    Private Sub pContextmenu_ItemClicked(sender As Object, e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles pContextmenu.ItemClicked
        Debug.WriteLine(e.ClickedItem.Name)
        RaiseEvent ItemClicked(sender, e)
    End Sub


End Class
