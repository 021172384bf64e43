''' <summary>
''' Shows the open data file: device, date, quality standard, one row a memory part, and the
''' quality reports on PageQuality.
''' </summary>
Public Class frmAnalize
    Inherits Form

    Public lblInfo As New Label With {.Dock = DockStyle.Top}
    Private lblHeader As New Label With {.Dock = DockStyle.Top}
    Private lvParts As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
    Public PageQuality As New clsPageQuality
    Private Tabs As New TabControl With {.Dock = DockStyle.Fill}

    Public Sub New()
        Name = "frmAnalize"
        Text = ResLang.GetString("Res30_Analyzes")
        Size = New Size(760, 420)
        For Each Key As String In {"Res30_Part", "Res30_Table", "Res30_Records", "Res30_First", "Res30_Last", "Res30_Parameters"}
            lvParts.Columns.Add(ResLang.GetString(Key), 110)
        Next
        Dim PageParts As New TabPage(ResLang.GetString("Res30_Parts"))
        PageParts.Controls.Add(lvParts)
        Tabs.TabPages.AddRange(New TabPage() {PageParts, PageQuality})
        Controls.AddRange(New Control() {Tabs, lblHeader, lblInfo})
    End Sub

    Public Sub ShowAnalyzes(ByVal FileName As String)
        lblInfo.Text = FileName
        lblHeader.Text = MyAnalyzes.TypeOM & "   " & MyAnalyzes.ReportDate & "   " & ResLang.GetString("Res30_Standard") & " " &
            MyAnalyzes.InfoPrint.Standard & MyAnalyzes.InfoPrint.NonDefault

        lvParts.Items.Clear()
        For Each Part As clsMemoryPart In MyAnalyzes.Parts.Values
            With Part.ReportInfo
                lvParts.Items.Add(New ListViewItem(New String() {Part.Key, Part.TableName, .Records, .FirstDate, .LastDate, Join(Part.RecordedParameters.ToArray, ", ")}))
            End With
        Next
        ' Q_Report is read only for a file with part "6", so another file's reports never show.
        PageQuality.ShowReports(If(MyAnalyzes.Parts.ContainsKey("6"), MyAnalyzes.QualityReports, New clsQualityReports))

        MdiParent = MDIForm1
        Show()
        Activate()
    End Sub
End Class

''' <summary>
''' The quality reports of the open data file, a row a report (number, date); a column click
''' sorts the list.
''' </summary>
Public Class clsPageQuality
    Inherits TabPage

    Public QualityReports As New clsQualityReports
    Public WithEvents lvReports As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}

    Public Sub New()
        Text = ResLang.GetString("Res30_Quality")
        lvReports.Columns.Add(ResLang.GetString("Res30_Number"), 80)
        lvReports.Columns.Add(ResLang.GetString("Res30_Date"), 160)
        Controls.Add(lvReports)
    End Sub

    Public ReadOnly Property SelectedReportKey As String
        Get
            If lvReports.SelectedItems.Count = 0 Then Return ""
            Return lvReports.SelectedItems(0).Name
        End Get
    End Property

    Public Sub ShowReports(ByVal Reports As clsQualityReports)
        QualityReports = Reports
        lvReports.Items.Clear()
        For Each Pair As KeyValuePair(Of String, objQualityReport) In Reports.Reports
            lvReports.Items.Add(New ListViewItem(New String() {Pair.Value.ReportNumber, Pair.Value.StartDate.ToString}) With {.Name = Pair.Key})
        Next
    End Sub

    Private Sub lvReports_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvReports.SelectedIndexChanged
        Call ZakleniToolbarMDI()
    End Sub

    Friend Sub lvReports_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lvReports.ColumnClick
        Dim Wrappers As New List(Of SortWrapper)
        For Each Item As ListViewItem In lvReports.Items
            Wrappers.Add(If(e.Column = 1, New objSortWrapperDate(Item, e.Column), New SortWrapper(Item, e.Column)))
        Next
        Wrappers.Sort(AddressOf SortWrapper.Compare)

        lvReports.Items.Clear()
        For Each Wrapper As SortWrapper In Wrappers
            lvReports.Items.Add(Wrapper.Item)
        Next
    End Sub
End Class

''' <summary>
''' Orders ListView items by the text of one column. sortItem is a clone of the item, so a
''' subclass such as objSortWrapperDate may rewrite its text without changing the shown item.
''' </summary>
Public Class SortWrapper
    Public sortItem As ListViewItem, Item As ListViewItem, Column As Integer

    Public Sub New(ByVal Item As ListViewItem, ByVal Column As Integer)
        Me.Item = Item
        Me.Column = Column
        sortItem = Item.Clone()
    End Sub

    Public Shared Function Compare(ByVal x As SortWrapper, ByVal y As SortWrapper) As Integer
        Return String.Compare(x.sortItem.SubItems(x.Column).Text, y.sortItem.SubItems(y.Column).Text)
    End Function
End Class
