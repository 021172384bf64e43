''' <summary>
''' Measured values: a row a time, a column a quantity.
''' </summary>
Public Class clsMeasurements
    Public SerNo As String = ""
    Public Values As New DataTable("Measurements")

    Public Sub New()
        Values.Columns.Add("Time", GetType(Date))
    End Sub

    Public Sub SaveFile(ByVal FileName As String)
        MiniExcelLibs.MiniExcel.SaveAs(FileName, Values, excelType:=MiniExcelLibs.ExcelType.XLSX, overwriteFile:=True)
    End Sub
End Class
