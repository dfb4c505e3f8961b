' Builds a details-view ListView with a column sorter, using one image list for its small, large
' and state images, and sets its columns from a semicolon-separated spec of "code:header" entries.
' Columns are set once, in the constructor. Callers then fill the view through AddItem, which
' replaces items by key. In single-object mode, the last item added is also exposed through
' ObjectPropertyPageItem.
Imports System.Windows.Forms
Public Class VALMEDEX_Explorer_ListViewGeneric
    Private pListViewName As String = ""
    Private pListViewColumns As String = ""
    Private pIsSingleObject As Boolean = False
    Private pObjectPropertyPage As ListView
    Private pObjectPropertyPageItem As ListViewItem
    Private pJALTALOR_ListviewSorter As New Solution_Management_Kit_Generic.ListViewColumnSorter
    Private pVALMEDEX_Explorer_ImageList As VALMEDEX_Explorer_ImageList

    Public ReadOnly Property ObjectPropertyPage As ListView
        Get
            ' Column widths are refit to the header text on every read, so callers get sized
            ' columns even after items were added.
            pObjectPropertyPage.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)
            Return pObjectPropertyPage
        End Get
    End Property
    ''' <summary>
    ''' Gives the item remembered by AddItem only in single-object mode; in list mode it is always
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property ObjectPropertyPageItem As ListViewItem
        Get
            If pIsSingleObject Then
                Return pObjectPropertyPageItem
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Sub New(ByVal ListViewName As String, ByVal ListViewColumns As String, ByVal ImagesList As SortedList(Of Integer, Icon), Optional ByVal IsSingleObject As Boolean = False)
        pListViewName = ListViewName
        pIsSingleObject = IsSingleObject
        pListViewColumns = ListViewColumns
        pVALMEDEX_Explorer_ImageList = New VALMEDEX_Explorer_ImageList(ImagesList)

        pObjectPropertyPage = New ListView
        pObjectPropertyPage.Name = pListViewName
        pObjectPropertyPage.ListViewItemSorter = pJALTALOR_ListviewSorter
        pObjectPropertyPage.StateImageList = pVALMEDEX_Explorer_ImageList.ObjectImageList
        pObjectPropertyPage.SmallImageList = pVALMEDEX_Explorer_ImageList.ObjectImageList
        pObjectPropertyPage.LargeImageList = pVALMEDEX_Explorer_ImageList.ObjectImageList
        pObjectPropertyPage.FullRowSelect = True
        pObjectPropertyPage.View = View.Details
        SetListviewColumns()
    End Sub
    Private Sub SetListviewColumns()
        With pObjectPropertyPage
            'add
            Dim oData As String()
            Dim pColumnsToRemove As String = ""
            Dim pColumnToRemove As String
            ' Each ';'-separated segment becomes a column named by the whole segment, so "01:ID"
            ' gives a column named "01:ID" with header "ID". Every segment must contain a colon or
            ' oData(1) is out of range, and that includes an empty segment left by a trailing ';'.
            For Each pColumn As String In Split(pListViewColumns, ";")
                If Not .Columns.ContainsKey(pColumn) Then
                    Dim cColumnHeader As New ColumnHeader
                    oData = Split(pColumn, ":")
                    cColumnHeader.Name = pColumn
                    cColumnHeader.Text = oData(1)
                    cColumnHeader.AutoResize(ColumnHeaderAutoResizeStyle.HeaderSize)
                    .Columns.Add(cColumnHeader)
                End If
            Next
            'remove
            Dim cLVCHeader As ColumnHeader
            For Each cLVCHeader In .Columns
                ' A column is kept if its name appears anywhere in the spec string as a substring.
                ' Names to drop are collected first, because removing from Columns inside this For
                ' Each would change the collection being enumerated.
                If InStr(pListViewColumns, cLVCHeader.Name) < 1 Then pColumnsToRemove += cLVCHeader.Name & ";"
            Next
            If Not IsNothing(pColumnsToRemove) Then
                If pColumnsToRemove.Length > 0 Then
                    ' The trailing ';' added above also yields an empty final name here.
                    For Each pColumnToRemove In Split(pColumnsToRemove, ";")
                        .Columns.RemoveByKey(pColumnToRemove)
                    Next
                End If
            End If
        End With
    End Sub

    Public Sub ClearAllItems()
        If Not IsNothing(pObjectPropertyPage) Then
            If pObjectPropertyPage.Items.Count > 0 Then
                pObjectPropertyPage.Items.Clear()
            End If
        End If
    End Sub

    Public Sub AddItem(ByVal oListViewItem As ListViewItem)
        If Not IsNothing(pObjectPropertyPage) Then
            ' An item with the same Name is removed first, so adding with a known key replaces it
            ' rather than duplicating it. This also lets a caller re-add the very same item object
            ' after changing it.
            If pObjectPropertyPage.Items.ContainsKey(oListViewItem.Name) Then pObjectPropertyPage.Items.RemoveByKey(oListViewItem.Name)
            ' Items with an empty Name are never added, and in single-object mode they do not
            ' replace the remembered item.
            If oListViewItem.Name.Length > 0 Then pObjectPropertyPage.Items.Add(oListViewItem)
            If pIsSingleObject Then
                If oListViewItem.Name.Length > 0 Then pObjectPropertyPageItem = oListViewItem
            Else
                pObjectPropertyPageItem = Nothing
            End If
        Else

        End If
    End Sub

End Class
