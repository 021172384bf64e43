Imports System.IO

Public Class OutputTests
    <Fact>
    Public Sub ExportWritesChosenTypeForTheChosenSpanAndZone()
        Ui(Sub()
               Dim Dd2 As String = OpenMmc()
               With MyAnalyzes.InfoExport
                   .FileName = Path.ChangeExtension(Dd2, ".txt")
                   .FileType = 2
                   ' The three records, at 10:00 UTC, fall at 22:00 local in the UTC+12 zone
                   ' below. So this span keeps only 5 March's record, 230.1 and 5.2, and drops 6
                   ' March's 229.8.
                   .StartDate = New Date(2024, 3, 5, 12, 0, 0)
                   .EndDate = New Date(2024, 3, 6, 0, 0, 0)
                   .TimeZone = TimeZoneInfo.CreateCustomTimeZone("UTC+12", TimeSpan.FromHours(12), "UTC+12", "UTC+12")
               End With
               ExportAnalyzes()
               Dim Lines() As String = File.ReadAllLines(MyAnalyzes.InfoExport.FileName)
               ' The first line names the part, and Time leads the header.
               Assert.Equal(New String() {"RecordsA", "Time" & vbTab & "U1" & vbTab & "I1"}, Lines.Take(2))
               Assert.Equal(1, Lines.Count(Function(Line) Line.EndsWith(vbTab & "230.1" & vbTab & "5.2")))
               Assert.DoesNotContain(Lines, Function(Line) Line.Contains("229.8"))

               MyAnalyzes.InfoExport.FileType = 1
               MyAnalyzes.InfoExport.FileName = Path.ChangeExtension(Dd2, ".xlsx")
               ' Up to 8 March 00:00 the span holds all three records, the last at 7 March 22:00
               ' local.
               MyAnalyzes.InfoExport.EndDate = New Date(2024, 3, 8)
               ExportAnalyzes()
               ' Q_Report also has records, so it gets its own sheet after RecordsA.
               Assert.Equal(New String() {"RecordsA", "Q_Report"}, MiniExcelLibs.MiniExcel.GetSheetNames(MyAnalyzes.InfoExport.FileName))
               ' With the header row on, Query counts only the data rows.
               Assert.Equal(3, MiniExcelLibs.MiniExcel.Query(MyAnalyzes.InfoExport.FileName, True, "RecordsA").Count)

               ' A folder with the target's name makes writing fail, which must show as one
               ' message and not as an exception.
               Directory.CreateDirectory(MyAnalyzes.InfoExport.FileName & "x")
               MyAnalyzes.InfoExport.FileName &= "x"
               ExportAnalyzes()
               Assert.StartsWith(ResLang.GetString("Res99_02_Err_File_10"), Messages.Single)
           End Sub)
    End Sub

    <Fact>
    Public Sub QualityReportPdfHoldsTheSelectedReport()
        Ui(Sub()
               Dim Dd2 As String = OpenMmc()
               ' The quality tab must be visible and a report selected before mnuReport is
               ' enabled.
               CType(Forms.frmAnalize.PageQuality.Parent, TabControl).SelectedTab = Forms.frmAnalize.PageQuality
               Forms.frmAnalize.PageQuality.lvReports.Items(1).Selected = True
               Assert.True(Forms.MDIForm1.mnuReport.Enabled)
               GeneratePqReport()
               Dim Pdf As String = Path.Combine(Path.GetDirectoryName(Dd2), "Quality report 2_2 - Card.pdf")
               Dim Reader As New iTextSharp.text.pdf.PdfReader(Pdf)
               Dim Text As String = System.Text.Encoding.ASCII.GetString(Reader.GetPageContent(1))
               ' "94.00 %" and "99.90 %" come from the stored 9400 and 9990 through Value*100/P100
               ' in CreateReport, and the verdict texts show one failing and one passing
               ' parameter.
               For Each Part As String In {"Quality report 2", "FPC230", "EN 50160", "custom limits", "Supply voltage", "94.00 %", "Out of limit", "99.90 %", "Within limit"}
                   Assert.Contains(Part, Text)
               Next
           End Sub)
    End Sub

    <Fact>
    Public Sub MeasurementsSaveToExcel()
        Ui(Sub()
               ' NewFile only creates the path; SaveFile overwrites the empty file.
               Dim FileName As String = NewFile("M.xlsx", "")
               MyMeasurements.Values.Columns.Add("U1", GetType(Double))
               MyMeasurements.Values.Rows.Add(New Date(2024, 3, 5), 230.5)
               MyMeasurements.SaveFile(FileName)
               ' With the header row on, Single checks that exactly one data row was written.
               Dim Row As IDictionary(Of String, Object) = MiniExcelLibs.MiniExcel.Query(FileName, True).Single
               Assert.Equal(230.5, CDbl(Row("U1")))
           End Sub)
    End Sub
End Class
