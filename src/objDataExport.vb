''' <summary>
''' Exports the open data file's records between InfoExport.StartDate and EndDate, times in
''' InfoExport.TimeZone: FileType 1 an Excel sheet a part, 2 tab-separated text.
''' </summary>
Public Class objDataExport
    Private Analyzes As clsAnalyzes, OpenFile As Boolean

    Public Sub New(ByVal Analyzes As clsAnalyzes, ByVal OpenFile As Boolean)
        Me.Analyzes = Analyzes
        Me.OpenFile = OpenFile
    End Sub

    ''' <summary>A meter's UTC time in Zone; a time without zone stays as it is.</summary>
    Public Shared Function LocalTime(ByVal Time As Date, ByVal Zone As TimeZoneInfo) As Date
        ' Only a UTC time is converted; a Local or Unspecified one comes back unchanged. Example:
        ' 5 March 10:00 UTC in a UTC+12 zone gives 22:00.
        Return If(Time.Kind = DateTimeKind.Utc, TimeZoneInfo.ConvertTimeFromUtc(Time, Zone), Time)
    End Function

    Public Sub Export()
        Dim Info As objInfoExport = Analyzes.InfoExport
        Dim Sheets As New Dictionary(Of String, Object)

        Analyzes.DbConnection.Open()
        Try
            For Each Part As clsMemoryPart In Analyzes.Parts.Values
                ' A part without records gets neither a sheet nor a text section.
                If Part.ReportInfo.Records = 0 Then Continue For
                Dim Table As New DataTable(Part.TableName)
                Call New OleDb.OleDbDataAdapter("SELECT * FROM [" & Part.TableName & "] ORDER BY T_Stamp", Analyzes.DbConnection).Fill(Table)

                ' Time goes to position 0, so every sheet and section begins with it. T_Stamp is
                ' removed only after the loop, because the loop reads it.
                Table.Columns.Add("Time", GetType(Date)).SetOrdinal(0)
                For Each Row As DataRow In Table.Select()
                    Row("Time") = LocalTime(Analyzes.DateFunctions.StampToDate(Row("T_Stamp")), Info.TimeZone)
                    ' Both bounds are inclusive. Select() returns a separate array, so Delete only
                    ' marks rows without disturbing the loop, and AcceptChanges below then drops
                    ' them. In the tests, records at 10:00 UTC seen in UTC+12 fall at 22:00.
                    If Row("Time") < Info.StartDate Or Row("Time") > Info.EndDate Then Row.Delete()
                Next
                Table.AcceptChanges()
                Table.Columns.Remove("T_Stamp")
                Sheets.Add(Part.TableName, Table)
            Next
        Finally
            ' Closing in Finally releases the connection even if a query fails. Files are written
            ' only after it is closed.
            Analyzes.DbConnection.Close()
        End Try

        If Info.FileType = 1 Then
            ' Each dictionary key becomes a sheet name, in the order the parts were added.
            MiniExcelLibs.MiniExcel.SaveAs(Info.FileName, Sheets, excelType:=MiniExcelLibs.ExcelType.XLSX)
        Else
            Dim Text As New System.Text.StringBuilder
            For Each Table As DataTable In Sheets.Values
                Text.AppendLine(Table.TableName)
                ' The text layout for each part is its table name, a tab-separated header, its
                ' rows, and then a blank line.
                Text.AppendLine(Join(Table.Columns.Cast(Of DataColumn).Select(Function(Column) Column.ColumnName).ToArray, vbTab))
                For Each Row As DataRow In Table.Rows
                    Text.AppendLine(Join(Row.ItemArray.Select(Function(Value) CStr(Value)).ToArray, vbTab))
                Next
                Text.AppendLine()
            Next
            IO.File.WriteAllText(Info.FileName, Text.ToString)
        End If

        ' The file is opened with the program the system associates with its extension.
        If OpenFile Then Process.Start(Info.FileName)
    End Sub
End Class
