Imports System.IO

Public Class SettingsTests
    <Fact>
    Public Sub OpenSettingsFileShowsItsGroupsAndValues()
        Ui(Sub()
               Dim FileName As String = NewFile("A.msf", Msf)
               Assert.True(OpenSettingFile(FileName, False))
               Assert.Equal("60", MySettings.Settings("M_Time_A").Text)
               Assert.Equal("12345", MySettings.Info.SerNo)
               Assert.Equal(FileName, Forms.frmNastavitve.lblSettInfo.Text)
               Assert.Equal(New String() {"M", "S"}, Forms.frmNastavitve.Tree1.Nodes.Cast(Of TreeNode).Select(Function(Node) Node.Text))
               Assert.Equal(2, Forms.frmNastavitve.Grid1.Rows.Count)
           End Sub)
    End Sub

    <Fact>
    Public Sub WrongOrBrokenSettingsFilesAreRefused()
        Ui(Sub()
               Assert.True(OpenSettingFile(NewFile("A.msf", Msf), False))
               ' Held keeps the dictionary instance of the good file, so the final Assert.Same
               ' proves that the refused opens below leave the loaded settings in place.
               Dim Held As Dictionary(Of String, objSetting) = MySettings.Settings
               Dim Wrong As String = NewFile("V.msf", Msf.Replace("1.00", "1.0"))
               ' A changed version text alone is enough for the file to be refused.
               Assert.False(OpenSettingFile(Wrong, False))
               File.WriteAllText(Wrong, Msf)
               Assert.False(OpenSettingFile(NewFile("T.msf", Msf.Replace("FPC420", "XYZ")), False))
               ' After a refused file the main window cursor must be back at the default.
               Assert.Equal(Cursors.Default, Forms.MDIForm1.Cursor)
               ' Messages(1) is the second captured message, so refusing the file with the changed
               ' device name is expected to raise file error 09.
               Assert.Equal(ResLang.GetString("Res99_02_Err_File_09"), Messages(1))
               ' A line without an equals sign fails parsing, and its message starts with the file
               ' error 01 text.
               Assert.False(OpenSettingFile(NewFile("B.msf", Msf & "NoEquals" & vbCrLf), False))
               Assert.StartsWith(ResLang.GetString("Res99_02_Err_File_01"), Messages(2))
               Assert.Same(Held, MySettings.Settings)
           End Sub)
    End Sub

    <Fact>
    Public Sub EditedSettingsAskBeforeAnotherFileOpens()
        Ui(Sub()
               Dim FileName As String = NewFile("A.msf", Msf)
               Assert.True(OpenSettingFile(FileName, False))
               With Forms.frmNastavitve.Grid1
                   .CurrentCell = .Rows(1).Cells("Value")
                   .BeginEdit(False)
                   .EditingControl.Text = "0078"
                   .EndEdit()
                   ' Entering 0078 in the Value cell recalculates the Text cell as 120, the
                   ' decimal reading of hexadecimal 78.
                   Assert.Equal("120", .Rows(1).Cells("Text").Value)
               End With
               Assert.True(MySettings.Changes)

               ' Answering No to the unsaved-changes question cancels the new open, so the edited
               ' value and the old file name both stay.
               Answer = MsgBoxResult.No
               Assert.False(OpenSettingFile(NewFile("B.msf", Msf), False))
               Assert.Equal("0078", MySettings.Settings("M_Time_A").Value)
               Assert.Equal(FileName, Forms.frmNastavitve.lblSettInfo.Text)
           End Sub)
    End Sub

    <Fact>
    Public Sub SettingsSaveAsBinaryAndOpenAgainUnchanged()
        Ui(Sub()
               Assert.True(OpenSettingFile(NewFile("A.msf", Msf), False))
               Dim Bsf As String = Path.ChangeExtension(MySettings.Info.FileName, ".bsf")
               ' Turning the text format off makes SaveSettings write the binary form, whose
               ' content begins with FPC.
               MySettings.Info.FileFormatText = False
               MySettings.SaveSettings(Bsf, True)
               Assert.Equal("FPC", File.ReadAllText(Bsf).Substring(0, 3))

               Assert.True(OpenSettingFile(Bsf, False))
               Assert.Equal("Plant", MySettings.Settings("S_Desc1").Value)
               Assert.False(MySettings.Info.FileFormatText)
               ' Saving again in the current binary format and reopening must still yield the same
               ' 3 settings.
               SaveSettingFile(False)
               Assert.True(OpenSettingFile(Bsf, False))
               Assert.Equal(3, MySettings.Settings.Count)
               ' mnuFile1 is the first recent-file entry and now carries the binary file path.
               Assert.Equal(Bsf, Forms.MDIForm1.FileMenu.DropDownItems("mnuFile1").Tag)
           End Sub)
    End Sub
End Class
