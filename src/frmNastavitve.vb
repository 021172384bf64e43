''' <summary>
''' Shows MySettings: a group a tree node (the key's text before the first "_"), the group's
''' settings in Grid1, where Value can be edited.
''' </summary>
Public Class frmNastavitve
    Inherits Form

    ''' <summary>
    ''' Shows the file name given to ShowSettings.
    ''' </summary>
    Public lblSettInfo As New Label With {.Dock = DockStyle.Top}
    ''' <summary>
    ''' HideSelection False keeps the chosen group highlighted while the user edits in the grid.
    ''' </summary>
    Public WithEvents Tree1 As New TreeView With {.Dock = DockStyle.Left, .Width = 180, .HideSelection = False}
    Public WithEvents Grid1 As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False}
    Private lblInfo As New Label With {.Dock = DockStyle.Bottom, .Visible = False}

    Public Sub New()
        Name = "frmNastavitve"
        Text = ResLang.GetString("Res20_Settings")
        Size = New Size(640, 400)
        Grid1.Columns.Add("Key", ResLang.GetString("Res20_Key"))
        Grid1.Columns.Add("Value", ResLang.GetString("Res20_Value"))
        Grid1.Columns.Add("Text", ResLang.GetString("Res20_Text"))
        ' Key must stay read-only: Grid1_CellEndEdit uses it to find the setting, and only Value
        ' is meant to be edited.
        Grid1.Columns("Key").ReadOnly = True
        Grid1.Columns("Text").ReadOnly = True
        ' Grid1 is first in the collection, so it is docked last and its Fill takes the space left
        ' by the tree and the labels.
        Controls.AddRange(New Control() {Grid1, Tree1, lblInfo, lblSettInfo})
    End Sub

    Public Sub InfoHide()
        lblInfo.Visible = False
    End Sub

    Public Sub HideEditControls()
        ' Ending the edit raises CellEndEdit, which writes the pending value into the setting
        ' before the caller goes on.
        If Grid1.IsCurrentCellInEditMode Then Grid1.EndEdit()
    End Sub

    Public Sub ShowSettings(ByVal FileName As String)
        lblSettInfo.Text = FileName
        Tree1.Nodes.Clear()
        For Each Key As String In MySettings.Settings.Keys
            Dim Group As String = IzlusciNiz("_", Key, 1)
            ' Nodes are keyed by group text, so the check gives one node for each distinct group,
            ' in the order of the Settings keys.
            If Not Tree1.Nodes.ContainsKey(Group) Then Tree1.Nodes.Add(Group, Group)
        Next

        MdiParent = MDIForm1
        Show()
        Activate()
        ' Selecting the first node raises AfterSelect, which fills the grid through
        ' SettingGridRefresh.
        If Tree1.Nodes.Count > 0 Then Tree1.SelectedNode = Tree1.Nodes(0)
    End Sub

    Public Sub SettingGridRefresh()
        Grid1.Rows.Clear()
        If Tree1.SelectedNode Is Nothing Then Exit Sub
        For Each Setting As objSetting In MySettings.Settings.Values
            ' A setting's group is compared with the node's Name, the key it was added under, not
            ' with its display text.
            If IzlusciNiz("_", Setting.Key, 1) = Tree1.SelectedNode.Name Then Grid1.Rows.Add(Setting.Key, Setting.Value, Setting.Text)
        Next
    End Sub

    Private Sub Tree1_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles Tree1.AfterSelect
        Call SettingGridRefresh()
    End Sub

    Private Sub Grid1_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles Grid1.CellEndEdit
        Dim Row As DataGridViewRow = Grid1.Rows(e.RowIndex)
        Dim Setting As objSetting = MySettings.Settings(Row.Cells("Key").Value)
        Setting.Value = CStr(Row.Cells("Value").Value)
        ' Text is read back after Value is set, so the Text column and the info label show what
        ' the setting makes of the new value.
        Row.Cells("Text").Value = Setting.Text
        lblInfo.Text = Setting.Text
        ' Marks the settings as modified, so the edit is not treated as unchanged.
        MySettings.Changes = True
    End Sub

    Private Sub Grid1_SelectionChanged(sender As Object, e As EventArgs) Handles Grid1.SelectionChanged
        If Grid1.CurrentRow Is Nothing Then Exit Sub
        lblInfo.Text = Grid1.CurrentRow.Cells("Text").Value
        lblInfo.Visible = True
    End Sub
End Class
