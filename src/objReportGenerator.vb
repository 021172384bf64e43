''' <summary>
''' The quality report of one Q_Report record as a PDF: number, device, data file, period,
''' standard, and a row a quality parameter with its limit, value and verdict.
''' </summary>
Public Class objReportGenerator
    Private Report As objQualityReport, Key As String, Culture As Globalization.CultureInfo
    Private Lines As New List(Of String), Rows As New List(Of String())

    Public Sub New(ByVal QualityReport As objQualityReport, ByVal Key As String, ByVal Language As String)
        Report = QualityReport
        Me.Key = Key
        Culture = New Globalization.CultureInfo(Language)
    End Sub

    Private Function Res(ByVal Key As String) As String
        Return ResLang.GetString(Key, Culture)
    End Function

    Public Sub CreateReport()
        Lines.Clear()
        Rows.Clear()
        Lines.Add(Res("Res87_ReportPQ_1") & " " & Report.ReportNumber)
        Lines.Add(Res("Res87_Device") & ": " & MyAnalyzes.TypeOM)
        Lines.Add(Res("Res87_DataFile") & ": " & MyAnalyzes.FileName)
        ' A report covers the week from its start.
        Lines.Add(Res("Res87_Period") & ": " & Report.StartDate.ToString(Culture) & " - " & Report.StartDate.AddDays(7).ToString(Culture))
        Dim Standard As String = MyAnalyzes.InfoPrint.Standard
        If MySMA.QualityDefaults.ContainsKey(MyAnalyzes.QualityReports.Standard) Then Standard = MySMA.QualityDefaults(MyAnalyzes.QualityReports.Standard).Name
        Lines.Add(Res("Res30_Standard") & ": " & Standard & MyAnalyzes.InfoPrint.NonDefault)

        Rows.Add(New String() {Res("Res87_Parameter"), Res("Res87_Limit"), Res("Res87_Value"), Res("Res87_Result")})
        For Each Param As objQualityParam In MySMA.QualityParams.OrderBy(Function(Item) Item.SortIndex)
            Dim Limit As String = "", Shown As String = "", Verdict As String = ""
            Dim Value As Double
            If MyAnalyzes.MemorySett.Settings.ContainsKey(Param.LimitKey) Then Limit = MyAnalyzes.MemorySett.Settings(Param.LimitKey).Text
            If Report.Values.TryGetValue(CInt(Param.Key), Value) Then
                ' P100 is the stored value of 100; a Percent parameter is the share of time within
                ' the standard and passes at or above its limit, any other at or below it.
                Value = Value * 100 / Param.P100
                Shown = Value.ToString("0.00", Culture) & " " & Param.UnitKey
                Verdict = Res(If(If(Param.Percent, Value >= Val(Limit), Value <= Val(Limit)), "Res87_Pass", "Res87_Fail"))
            End If
            Rows.Add(New String() {Param.Text, If(Limit = "", "", Limit & " " & Param.UnitKey), Shown, Verdict})
        Next
    End Sub

    Public Sub SaveReport(ByVal FileName As String)
        Using Output As New IO.FileStream(FileName, IO.FileMode.Create)
            Dim Pdf As New iTextSharp.text.Document(iTextSharp.text.PageSize.A4)
            iTextSharp.text.pdf.PdfWriter.GetInstance(Pdf, Output)
            Pdf.Open()
            Pdf.Add(New iTextSharp.text.Paragraph(Lines(0), iTextSharp.text.FontFactory.GetFont(iTextSharp.text.FontFactory.HELVETICA_BOLD, 16)))
            For Each Line As String In Lines.Skip(1)
                Pdf.Add(New iTextSharp.text.Paragraph(Line))
            Next
            Dim Table As New iTextSharp.text.pdf.PdfPTable(4) With {.SpacingBefore = 12}
            For Each Row As String() In Rows
                For Each Cell As String In Row
                    Table.AddCell(Cell)
                Next
            Next
            Pdf.Add(Table)
            Pdf.Close()
        End Using
    End Sub
End Class
