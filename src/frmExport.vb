''' <summary>
''' Export dialog: file, type (1 Excel .xlsx, 2 text .txt) and time span of the open data file.
''' </summary>
Public Class frmExport
    Inherits Form

    ''' <summary>
    ''' Public, unlike the other controls, so code outside the form can read whether the exported
    ''' file should be opened after writing.
    ''' </summary>
    Public chkOpenFile As New CheckBox With {.Text = ResLang.GetString("Res24_Export_OpenFile"), .AutoSize = True}
    Private txtFileName As New TextBox With {.Width = 360}
    Private WithEvents cmbType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    ''' <summary>
    ''' Seconds are shown because objDataExport.Export keeps a record only if its local time is
    ''' within these bounds, and both bounds are inclusive.
    ''' </summary>
    Private dtpStart As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm:ss"}
    Private dtpEnd As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm:ss"}
    Private WithEvents btnBrowse As New Button With {.Text = "..."}
    Private WithEvents btnOK As New Button With {.Text = ResLang.GetString("Res24_Export_OK")}

    Public Sub New()
        Name = "frmExport"
        Text = ResLang.GetString("Res24_Export")
        FormBorderStyle = FormBorderStyle.FixedDialog
        Size = New Size(420, 340)
        AcceptButton = btnOK
        ' The item keys match objDataExport's FileType (1 Excel, 2 text), and index 0 must stay
        ' the Excel item because cmbType_SelectedIndexChanged picks the extension by index, not by
        ' key.
        cmbType.Items.AddRange(New Object() {New ComboItem(1, ResLang.GetString("Res24_Export_1_Excel")), New ComboItem(2, ResLang.GetString("Res24_Export_2_Text"))})
        Dim Panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
        Panel.Controls.AddRange(New Control() {txtFileName, btnBrowse, cmbType, dtpStart, dtpEnd, chkOpenFile, btnOK})
        Controls.Add(Panel)
    End Sub

    Private Sub frmExport_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Only parts holding records count. Their FirstDate and LastDate go through LocalTime into
        ' the local zone, which is the zone btnOK_Click passes on. With no such part, both pickers
        ' show Now.
        Dim Infos As List(Of objReportPartInfo) = MyAnalyzes.Parts.Values.Select(Function(Part) Part.ReportInfo).Where(Function(Info) Info.Records > 0).ToList
        dtpStart.Value = If(Infos.Count = 0, Now, objDataExport.LocalTime(Infos.Min(Function(Info) Info.FirstDate), TimeZoneInfo.Local))
        dtpEnd.Value = If(Infos.Count = 0, Now, objDataExport.LocalTime(Infos.Max(Function(Info) Info.LastDate), TimeZoneInfo.Local))
        ' The name is set before SelectedIndex, so the SelectedIndexChanged that this assignment
        ' raises swaps the extension of the real name and not of an empty box.
        txtFileName.Text = IO.Path.ChangeExtension(MyAnalyzes.FileName, ".xlsx")
        cmbType.SelectedIndex = 0
    End Sub

    Private Sub cmbType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbType.SelectedIndexChanged
        ' Only the last extension is replaced, so "data.dd2" becomes "data.xlsx" and then
        ' "data.txt". A name the user typed keeps its folder and base name.
        txtFileName.Text = IO.Path.ChangeExtension(txtFileName.Text, If(cmbType.SelectedIndex = 0, ".xlsx", ".txt"))
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        ' The filter is "display text|*.ext", with the extension taken from the current name. A
        ' name typed without an extension gives "|*", which lists every file.
        Using Dlg As New SaveFileDialog With {.FileName = txtFileName.Text, .Filter = cmbType.Text & "|*" & IO.Path.GetExtension(txtFileName.Text)}
            If Dlg.ShowDialog(Me) = DialogResult.OK Then txtFileName.Text = Dlg.FileName
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        With MyAnalyzes.InfoExport
            .FileName = txtFileName.Text
            ' SelectedItem is an Object, so Key is resolved at run time and gives the ComboItem
            ' key, 1 or 2.
            .FileType = cmbType.SelectedItem.Key
            .StartDate = dtpStart.Value
            .EndDate = dtpEnd.Value
            .TimeZone = TimeZoneInfo.Local
        End With
        ' Export reads its settings from MyAnalyzes.InfoExport, so all five fields must be set
        ' before this call.
        Call ExportAnalyzes()
        ' The dialog closes once the export call returns, whatever its outcome.
        Close()
    End Sub
End Class
