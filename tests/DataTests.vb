Imports System.IO

Public Class DataTests
    <Fact>
    Public Sub SdCardFileBecomesDataFileAndOpens()
        ' Ui runs the body on the program's UI thread, with Messages cleared and Answer reset to
        ' Yes.
        Ui(Sub()
               Dim Dd2 As String = OpenMmc()
               Assert.Equal(Dd2, Forms.frmAnalize.lblInfo.Text)
               ' Two parts are expected from the file's two record sections.
               Assert.Equal(New String() {"1", "6"}, MyAnalyzes.Parts.Keys)
               With MyAnalyzes.Parts("1").ReportInfo
                   Assert.Equal(3, .Records)
                   ' Date equality compares ticks only, so these Unspecified dates match the
                   ' stored 10:00 UTC record times.
                   Assert.Equal(New Date(2024, 3, 5, 10, 0, 0), .FirstDate)
                   Assert.Equal(New Date(2024, 3, 7, 10, 0, 0), .LastDate)
               End With
               Assert.Equal(New String() {"U1", "I1"}, MyAnalyzes.Parts("1").RecordedParameters)
               ' I_SoftVer is 0069 in hex, which is 105, and 105 with two decimals reads "1.05"
               ' (see Decode_SoftVer below).
               Assert.Equal("1.05", MyAnalyzes.MemorySett.Info.SoftVer)
               ' Q_Lim_Volt 0060 is 96, which is not the default, so the custom-limits mark is
               ' expected.
               Assert.Equal(" - (#) " & ResLang.GetString("Res85_CustomLimits"), MyAnalyzes.InfoPrint.NonDefault)
               ' The card holds reports of two dates, so two list items are expected.
               Assert.Equal(2, Forms.frmAnalize.PageQuality.lvReports.Items.Count)
           End Sub)
    End Sub

    <Fact>
    Public Sub WrongDataFilesAreRefused()
        Ui(Sub()
               Assert.False(New clsMemory().ReadSD(NewFile("Bad.mmc", "[RecordsA]" & vbLf), Path.GetTempFileName()))
               ' Single also checks that exactly one message was raised.
               Assert.StartsWith(ResLang.GetString("Res99_02_Err_File_08"), Messages.Single)

               ' As for the first data file of a session: no connection was opened before.
               GetType(Datoteka).GetField("MyOpenConnection", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
               Assert.False(OpenDataFile(Path.GetTempFileName() & ".missing"))
               ' The messages pile up during the test, so this is the second one.
               Assert.StartsWith(ResLang.GetString("Res99_02_Err_File_01"), Messages(1))

               Dim Dd2 As String = OpenMmc()
               Dim Db As New OleDb.OleDbConnection("Data Source=" & Dd2)
               Db.Open()
               ' Lowering the stored Version makes the next open refuse the file with the third
               ' message.
               Call New OleDb.OleDbCommand("UPDATE Setting SET [Value]='1.0' WHERE Param='Version'", Db).ExecuteNonQuery()
               Db.Close()
               Assert.False(OpenDataFile(Dd2))
               Assert.Equal(ResLang.GetString("Res99_02_Err_File_05"), Messages(2))
           End Sub)
    End Sub

    <Fact>
    Public Sub OldDataFileValuesAreConverted()
        Dim Dd2 As String = Path.ChangeExtension(NewFile("Old.mmc", "[Setting]" & vbLf & "Type=FPC230" & vbLf & "E_unit0=1" & vbLf & "E_unit1=2" & vbLf &
            "E_stat1=1" & vbLf & "E_unit2=3" & vbLf & "E_stat2=2" & vbLf & "S_Desc1=AB" & vbLf), ".dd2")
        Assert.True(New clsMemory().ReadSD(Path.ChangeExtension(Dd2, ".mmc"), Dd2))
        Dim Db As New OleDb.OleDbConnection("Data Source=" & Dd2)
        Db.Open()
        ' S_Desc2 is not in the file, so only S_Desc1 is expected, its "AB" written as the hex
        ' codes "4142".
        ConvertDDFtoDD2_TextValues(Db, "S_Desc1")
        ConvertDDFtoDD2_TextValues(Db, "S_Desc2")
        ConvertDDFtoDD2_Energy(Db, 2)
        ' ORDER BY Param fixes the order that the expected array below relies on.
        Dim Reader As OleDb.OleDbDataReader = New OleDb.OleDbCommand("SELECT * FROM Setting WHERE Param LIKE 'E_En%' OR Param LIKE 'S_Desc%' ORDER BY Param", Db).ExecuteReader()
        Dim Values As New List(Of String)
        Do While Reader.Read()
            Values.Add(Reader("Param") & "=" & Reader("Value"))
        Loop
        Db.Close()
        Assert.Equal(New String() {"E_En1=00030000", "E_En2=0002000C", "E_En3=000F0002", "E_En4=00010000", "S_Desc1=4142"}, Values)
    End Sub

    <Fact>
    Public Sub RegistersAreDecodedAndCoded()
        Assert.Equal("1.05", DecodeSettMeas.Decode_SoftVer(105, 2))
        ' The hex words read 07E8 = 2024, 03/05 = month and day, 0A/14 = 10:20, and 1E = 30
        ' seconds.
        Assert.Equal(New Date(2024, 3, 5, 10, 20, 30), DecodeSettMeas.Decode_DateTime_Memory("07E8", "0305", "0A14", "1E00"))
        ' 255 is written as hex and padded to the requested four digits.
        Assert.Equal("00FF", DecodeSettMeas.CodeHex(255, 4, ""))
        Assert.Equal("", DecodeSettMeas.CodeHex("", 0, "Str"))
        ' "003C0001" splits into two registers, 0x3C = 60 and 1.
        Assert.Equal("60 1", String.Join(" ", New objSetting("Q", "003C0001").Reg.Values.Select(Function(Reg) Reg.New_ValueDec)))
        Assert.Equal("Plant", New objSetting("S", "Plant").Text)
    End Sub

    <Fact>
    Public Sub QualityReportsSortByDateInTimeOrder()
        Ui(Sub()
               OpenMmc()
               Dim List As ListView = Forms.frmAnalize.PageQuality.lvReports
               Dim Shown As String = List.Items(1).SubItems(1).Text
               Dim Last As ListViewItem = List.Items(1)
               List.Items.Remove(Last)
               List.Items.Insert(0, Last)
               ' Moving the last item to the front breaks the order first, so the column click has
               ' to sort by date in time order to give "1", "2" again.
               Forms.frmAnalize.PageQuality.lvReports_ColumnClick(List, New ColumnClickEventArgs(1))
               Assert.Equal(New String() {"1", "2"}, List.Items.Cast(Of ListViewItem).Select(Function(Item) Item.Text))
               ' The date text of the item moved back must be unchanged by the sort.
               Assert.Equal(Shown, List.Items(1).SubItems(1).Text)
           End Sub)
    End Sub
End Class
