' Wraps a ListViewItem for sorting and, for column 1 only, rewrites that subitem's date text so
' that comparing the text follows chronological order.
Imports System.Windows.Forms


Public Class objSortWrapperDate
    Inherits SortWrapper
    Public DateTime As Date
    Sub New(MyItem As ListViewItem, MyColumn As Integer)
        MyBase.New(MyItem, MyColumn)
        If MyColumn = 1 Then
            ' CDate raises an error if the column text cannot be read as a date.
            DateTime = CDate(MyItem.SubItems(MyColumn).Text)
            ' Zero-padded digits put the largest unit first, so 3 Jan 2021 14:05:09 becomes
            ' "20210103140509".
            sortItem.SubItems(MyColumn).Text = Format(DateTime.Year, "0000") &
                 Format(DateTime.Month, "00") & Format(DateTime.Day, "00") &
                 Format(DateTime.Hour, "00") & Format(DateTime.Minute, "00") &
                 Format(DateTime.Second, "00")
        End If
    End Sub

End Class
