''' <summary>
''' The main window: the File menu with the recent files, the file dialogs and the status bar.
''' </summary>
Public Class MDIForm1
    Inherits Form

    ''' <summary>
    ''' The dialogs are created once with the form, so each one keeps its state, such as the last
    ''' FileName, from one use to the next.
    ''' </summary>
    Public OpenSettDialog As New OpenFileDialog, OpenDataDialog As New OpenFileDialog
    Public SaveSettDlg As New SaveFileDialog, SaveSettMyDev As New SaveFileDialog
    Public SaveDataDlg As New SaveFileDialog, SaveMeasDlg As New SaveFileDialog
    Public FileMenu As New ToolStripMenuItem(ResLang.GetString("Res10_MDI_File"))
    Public SeparatorLastFiles As New ToolStripSeparator With {.Visible = False}
    ''' <summary>
    ''' These five are kept as fields, unlike the Open items, because ZakleniToolbarMDI enables and
    ''' disables them each time the active window or the open data changes.
    ''' </summary>
    Public mnuSave, mnuSaveAs, mnuExport, mnuReport, mnuSaveMeas As ToolStripMenuItem
    Public StatusText As New ToolStripStatusLabel
    ''' <summary>
    ''' MdiStatusBar_Ini makes it visible and resets it to 0; MdiStatusBar_Hide hides it again and
    ''' clears StatusText.
    ''' </summary>
    Public StatusProgress As New ToolStripProgressBar With {.Visible = False}

    Public Sub New()
        Name = "MDIForm1"
        Text = My.Application.Info.Title
        IsMdiContainer = True
        Size = New Size(900, 600)

        ' Save and Save As share SaveFile; the Boolean is True only for Save As.
        mnuSave = MenuItem("Res10_MDI_Save", Sub() SaveFile(False))
        mnuSaveAs = MenuItem("Res10_MDI_SaveAs", Sub() SaveFile(True))
        mnuExport = MenuItem("Res10_MDI_Export", Sub() frmExport.ShowDialog(Me))
        mnuReport = MenuItem("Res10_MDI_Report", Sub() GeneratePqReport())
        mnuSaveMeas = MenuItem("Res10_MDI_SaveMeas", Sub() SaveMeasurementFile(""))
        ' SeparatorLastFiles comes last here, so the recent items added below sit between it and
        ' the separator above Exit.
        FileMenu.DropDownItems.AddRange(New ToolStripItem() {
            MenuItem("Res10_MDI_OpenSett", Sub() OpenSettings()),
            MenuItem("Res10_MDI_OpenData", Sub() OpenData(1)),
            MenuItem("Res10_MDI_OpenSD", Sub() OpenData(2)),
            MenuItem("Res10_MDI_OpenOld", Sub() OpenData(3)),
            New ToolStripSeparator, mnuSave, mnuSaveAs, mnuExport, mnuReport, mnuSaveMeas, SeparatorLastFiles})
        ' Recent files, hidden until LastFilesAdd fills them; the name ends in the position.
        For i As Integer = 1 To 5
            Dim Recent As ToolStripMenuItem = MenuItem("", Nothing)
            Recent.Name = "mnuFile" & i
            Recent.Visible = False
            ' The handler opens whatever the clicked item's Tag holds, so filling a recent item
            ' means setting its Tag as well as its text.
            AddHandler Recent.Click, Sub(Sender As Object, e As EventArgs) OpenMenu(Sender.Tag)
            FileMenu.DropDownItems.Add(Recent)
        Next
        FileMenu.DropDownItems.Add(New ToolStripSeparator)
        FileMenu.DropDownItems.Add(MenuItem("Res10_MDI_Exit", Sub() Close()))

        Dim Menu As New MenuStrip
        Menu.Items.Add(FileMenu)
        Dim StatusBar As New StatusStrip
        StatusBar.Items.AddRange(New ToolStripItem() {StatusText, StatusProgress})
        Controls.Add(StatusBar)
        Controls.Add(Menu)
        ' Setting MainMenuStrip makes this the strip that MDI child menus merge into.
        MainMenuStrip = Menu
    End Sub

    Private Function MenuItem(ByVal Key As String, ByVal Action As Action) As ToolStripMenuItem
        ' Recent items pass an empty key, so no resource lookup is made for them.
        Dim Item As New ToolStripMenuItem(If(Key = "", "", ResLang.GetString(Key)))
        ' With no Action no handler is attached here, which lets recent items add their own Click
        ' handler that takes the sender.
        If Action IsNot Nothing Then AddHandler Item.Click, Sub() Action()
        Return Item
    End Function

    ''' <summary>
    ''' Load is handled too, so the menu state is set before any child opens; with no active child,
    ''' Child stays "" and Save and Save As are disabled.
    ''' </summary>
    Private Sub MDIForm1_MdiChildActivate(sender As Object, e As EventArgs) Handles Me.MdiChildActivate, Me.Load
        Call ZakleniToolbarMDI()
    End Sub
End Class
