' Wraps a WinForms ImageList filled from an icon list whose keys must run from 0 to Count-1, since
' icon i is looked up by key i and stored under the text key "i".
Imports System.Windows.Forms
Public Class VALMEDEX_Explorer_ImageList
    Private pImageList As New ImageList
    Public Sub New(ByVal oObjectImage As SortedList(Of Integer, Icon))
        Dim i As Integer
        With pImageList
            For i = 0 To oObjectImage.Count - 1
                .Images.Add(CStr(i), oObjectImage.Item(i))
            Next
        End With
    End Sub
    Public ReadOnly Property ObjectImageList As ImageList
        Get
            Return pImageList
        End Get
    End Property
End Class
