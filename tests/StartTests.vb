Imports System.IO

Public Class StartTests
    <Fact>
    Public Sub ProgramStartsToMainWindowWithWiredFileMenu()
        Ui(Sub()
               Dim Main As MDIForm1 = Forms.MDIForm1
               Assert.True(Main.IsMdiContainer And Main.Visible)
               ' With no child forms open, ZakleniToolbarMDI is expected to disable Save.
               Array.ForEach(Main.MdiChildren, Sub(Child) Child.Close())
               ZakleniToolbarMDI()
               Assert.False(Main.mnuSave.Enabled)
               Dim FileName As String = NewFile("A.msf", Msf)
               OpenMenu(FileName)
               Assert.True(Main.mnuSave.Enabled)
               Assert.False(Main.mnuExport.Enabled)
               ' Deleting the file before clicking Save shows that the save rewrites it from
               ' memory, storing 60 in hexadecimal as 003C.
               File.Delete(FileName)
               Main.mnuSave.PerformClick()
               Assert.Contains("M_Time_A=003C", File.ReadAllText(FileName))
           End Sub)
    End Sub

    <Fact>
    Public Sub RecentFilesKeepFiveNewestFirstAndReopen()
        Ui(Sub()
               Dim Files As List(Of String) = Enumerable.Range(1, 6).Select(Function(i) NewFile(i & ".msf", Msf)).ToList
               Files.ForEach(AddressOf OpenMenu)
               ' Re-adding the fifth file in upper case moves it to the top instead of duplicating
               ' it, and with five entries kept the first file drops out.
               LastFilesAdd(Files(4).ToUpper)
               Dim Recent As List(Of ToolStripItem) = Forms.MDIForm1.FileMenu.DropDownItems.Cast(Of ToolStripItem).Where(Function(Item) Item.Name Like "mnuFile*").ToList
               Assert.Equal(New String() {Files(4).ToUpper, Files(5), Files(3), Files(2), Files(1)}, Recent.Select(Function(Item) CStr(Item.Tag)))

               ' Recent(2) is the fourth file; opening it moves that path to the top.
               Recent(2).PerformClick()
               Assert.Equal(Files(3), Forms.frmNastavitve.lblSettInfo.Text)
               ' The item captured before the click now holds the new top path, so entries keep
               ' their places and only their tags change.
               Assert.Equal(Files(3), Recent(0).Tag)

               Messages.Clear()
               ' A path that does not exist yields exactly one message, file error 02.
               OpenMenu(Files(0) & ".missing")
               Assert.Equal(ResLang.GetString("Res99_02_Err_File_02"), Messages.Single)
           End Sub)
    End Sub

    <Fact>
    Public Sub IniFilesAreReadAndWritten()
        Dim Ini As String = NewFile("MSET2.ini", "[MyDevices]" & vbCrLf & "1=111" & vbCrLf)
        WriteIniFile(Ini, "MyDevices", "2", "222")
        WriteIniFile(Ini, "222", "PathDefaultFolder", "/data/222")
        ' Section names match regardless of case, so this updates key 1 of MyDevices rather than
        ' adding a section.
        WriteIniFile(Ini, "myDEVICES", "1", "333")
        Assert.Equal("333", ReadIniFile(Ini, "MyDevices", "1"))
        ' An empty key and a missing file both read as an empty string.
        Assert.Equal("", ReadIniFile(Ini, "MyDevices", ""))
        Assert.Equal("", ReadIniFile(Ini & ".missing", "MyDevices", "1"))

        Dim Devices As New clsMyDevices(Ini)
        ' Device names come from the values in MyDevices, in the order of their keys, and each
        ' device reads the section named after it.
        Assert.Equal(New String() {"333", "222"}, Devices.Devices.Keys)
        Assert.Equal("/data/222", Devices.Devices("222").PathDefaultFolder)
        Assert.Equal("/data/x", New clsOptions(NewFile("MSET2.ini", "[Options]" & vbCrLf & "PathSettings=/data/x")).PathSettings)
    End Sub

    <Fact>
    Public Sub FileHelpersDoWhatTheirCommentsSay()
        Dim FileName As String = NewFile("R.msf", Msf)
        Dim Folder As String = Path.GetDirectoryName(FileName)
        Assert.False(IsFileReadOnly(FileName))
        File.SetAttributes(FileName, FileAttributes.ReadOnly)
        Assert.True(IsFileReadOnly(FileName))
        ' A missing file counts as not read-only, and deleting it raises no error.
        Assert.False(IsFileReadOnly(FileName & ".missing"))
        DeleteFile(FileName & ".missing")

        CreateDirectory(Path.Combine(Folder, "a", "b"))
        Assert.True(DirectoryIsWriteAccess(Path.Combine(Folder, "a", "b")))
        Assert.False(DirectoryIsWriteAccess(Path.Combine(Folder, "c")))
    End Sub

    <Fact>
    Public Sub SharedHelpersFollowTheirRules()
        Assert.Equal("2", IzlusciNiz("/", "1/2", 2))
        ' The field index is 1-based, and an index past the last field gives an empty string.
        Assert.Equal("", IzlusciNiz("/", "1/2", 3))
        ' Leading folders become /.../ while the kept tail fits the length; the file name stays
        ' whole even when it alone is longer.
        Assert.Equal("/.../Data/Log.dd2", DatotekaKratkoIme("/home/user/Measurements/Data/Log.dd2", 20))
        Assert.Equal("/.../LongFileName.dd2", DatotekaKratkoIme("/home/user/LongFileName.dd2", 10))
        Ui(Sub()
               MdiStatusBar_Ini("Open", 3, ProgressBarStyle.Blocks)
               MdiStatusBar_Povecaj(2)
               MdiStatusBar_Povecaj(2)
               ' Two steps of 2 on a maximum of 3 stop at 3 rather than 4.
               Assert.Equal(3, Forms.MDIForm1.StatusProgress.Value)
               MdiStatusBar_Hide()
           End Sub)
    End Sub
End Class
