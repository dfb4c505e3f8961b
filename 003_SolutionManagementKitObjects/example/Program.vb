''' <summary>
''' Hosts the explorer in a form. A server is added with the control's own right-click menu, "Add
''' Server".
''' </summary>
Module Program
    Sub Main()
        Application.EnableVisualStyles()
        Dim oForm As New Form With {.Text = "VALMEDEX Explorer", .Width = 900, .Height = 600}
        oForm.Controls.Add(New Solution_Management_Kit_Objects.VALMEDEX_Explorer With {.Dock = DockStyle.Fill})
        Application.Run(oForm)
    End Sub
End Module
