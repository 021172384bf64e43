''' <summary>
''' The open data file (.dd2): its settings, memory parts and quality reports.
''' </summary>
Public Class clsAnalyzes
    ''' <summary>
    ''' Keyed by the part key, "1"…"8" as in clsMemoryPart; frmAnalize shows the quality reports
    ''' only when key "6" is present.
    ''' </summary>
    Public Parts As New Dictionary(Of String, clsMemoryPart)
    ''' <summary>Closed after OpenDataFile; export and report open it again.</summary>
    Public DbConnection As OleDb.OleDbConnection
    Public TypeOM As String, MemoryType As Byte, FileName As String = "", ReportDate As Date
    Public MemorySett As New clsSettings
    ''' <summary>
    ''' Must be set before LoadQualityDatabase runs, and before objReportPartInfo is built through
    ''' MyAnalyzes, because both convert T_Stamp through it.
    ''' </summary>
    Public DateFunctions As objDateFunctions
    Public InfoPrint As New objInfoPrint
    Public InfoExport As New objInfoExport
    Public QualityReports As New clsQualityReports

    ''' <summary>
    ''' Reads Q_Report, when the file has it: a report a T_Stamp, numbered in time order, with its
    ''' values by Parameter.
    ''' </summary>
    Public Sub LoadQualityDatabase(ByVal Standard As Byte, ByVal RegWithStd As Byte)
        ' A new collection replaces the old one on every call, so an earlier file's reports never
        ' remain, even when the table is missing and the method leaves at once.
        QualityReports = New clsQualityReports With {.Standard = Standard, .RegWithStd = RegWithStd}
        If Not DatabaseContainsTable(DbConnection, "Q_Report") Then Exit Sub

        Dim Table As New DataTable
        ' The ORDER BY is what makes ReportNumber follow time: the first distinct stamp read gets
        ' "1", the next "2", and so on.
        Call New OleDb.OleDbDataAdapter("SELECT * FROM Q_Report ORDER BY T_Stamp", DbConnection).Fill(Table)
        For Each Row As DataRow In Table.Rows
            Dim Key As String = CStr(Row("T_Stamp"))
            ' Q_Report has one row per value, so rows share a stamp; only the first row of a stamp
            ' creates its report. E.g. rows (100,3,1.5), (100,7,2.0), (160,3,1.1) give report "1"
            ' with parameters 3 and 7, and report "2" with parameter 3.
            If Not QualityReports.Reports.ContainsKey(Key) Then
                QualityReports.Reports.Add(Key, New objQualityReport With {.ReportNumber = CStr(QualityReports.Reports.Count + 1),
                                          .StartDate = DateFunctions.StampToDate(Row("T_Stamp"))})
            End If
            ' The indexer is used rather than Add, so a repeated Parameter under one stamp
            ' overwrites the earlier value instead of throwing.
            QualityReports.Reports(Key).Values(CInt(Row("Parameter"))) = CDbl(Row("Value"))
        Next
    End Sub
End Class

Public Class objInfoPrint
    Public Standard As String = "", NonDefault As String = ""
End Class

Public Class clsQualityReports
    Public Reports As New Dictionary(Of String, objQualityReport)
    Public Standard As Byte, RegWithStd As Byte
End Class

Public Class objQualityReport
    Public ReportNumber As String, StartDate As Date
    Public Values As New Dictionary(Of Integer, Double)
End Class

''' <summary>
''' One part of the data file's memory and its table: "1"…"4" RecordsA…D, "5" Alarms, "8" Q_Data,
''' "6" Q_Report.
''' </summary>
Public Class clsMemoryPart
    Public Analyzes As clsAnalyzes, Key As String, PartType As Byte, TableName As String
    Public StartAddress, EndAddress, AllBytes, SelectedBytes, ReadAddress, ReadBytes, FirstRecord, LastRecord As Long
    Public Selected As Boolean
    Public ReportInfo As objReportPartInfo
    Public RecordedParameters As New List(Of String)

    Public Sub New(ByVal Analyzes As clsAnalyzes, ByVal Key As String, ByVal PartType As Byte, ByVal StartAddress As Long, ByVal EndAddress As Long,
                   ByVal AllBytes As Long, ByVal SelectedBytes As Long, ByVal ReadAddress As Long, ByVal ReadBytes As Long,
                   ByVal FirstRecord As Long, ByVal LastRecord As Long, ByVal Selected As Boolean)
        Me.Analyzes = Analyzes : Me.Key = Key : Me.PartType = PartType
        Me.StartAddress = StartAddress : Me.EndAddress = EndAddress : Me.AllBytes = AllBytes : Me.SelectedBytes = SelectedBytes
        Me.ReadAddress = ReadAddress : Me.ReadBytes = ReadBytes : Me.FirstRecord = FirstRecord : Me.LastRecord = LastRecord
        Me.Selected = Selected
        ' Any other key leaves TableName as Nothing.
        Select Case Key
            Case "1", "2", "3", "4"
                ' Key "1" maps to A and "4" to D; e.g. "3" gives Chr(65 + 3 - 1) = "C", so the
                ' table is RecordsC.
                TableName = "Records" & Chr(Asc("A") + CInt(Key) - 1)
            Case "5"
                TableName = "Alarms"
            Case "8"
                TableName = "Q_Data"
            Case "6"
                TableName = "Q_Report"
        End Select
    End Sub

    ''' <summary>The table's value columns, all but T_Stamp.</summary>
    Public Function GetRecordedParameters() As List(Of String)
        Dim Table As New DataTable
        ' WHERE 1=0 returns no rows, but Fill still builds the columns, so only the table's column
        ' names are read.
        Call New OleDb.OleDbDataAdapter("SELECT * FROM [" & TableName & "] WHERE 1=0", Analyzes.DbConnection).Fill(Table)
        ' Clearing first means a second call does not duplicate names; the list returned is
        ' RecordedParameters itself.
        RecordedParameters.Clear()
        For Each Column As DataColumn In Table.Columns
            If Column.ColumnName <> "T_Stamp" Then RecordedParameters.Add(Column.ColumnName)
        Next
        Return RecordedParameters
    End Function
End Class

''' <summary>A part's record count and its first and last record time.</summary>
Public Class objReportPartInfo
    Public TableName As String, PartType As Byte
    Public Records As Long, FirstDate As Date, LastDate As Date

    Public Sub New(ByVal TableName As String, ByVal PartType As Byte, ByVal Db As OleDb.OleDbConnection)
        Me.TableName = TableName
        Me.PartType = PartType
        ' One query gets the count and both ends of the time range; Db must already be open, since
        ' ExecuteReader does not open it.
        Dim Reader As OleDb.OleDbDataReader = New OleDb.OleDbCommand("SELECT COUNT(*) AS Records, MIN(T_Stamp) AS FirstStamp, MAX(T_Stamp) AS LastStamp FROM [" & TableName & "]", Db).ExecuteReader()
        Reader.Read()
        Records = Reader("Records")
        ' With no records, MIN and MAX are NULL, so the dates are converted only when Records > 0;
        ' otherwise FirstDate and LastDate keep Date's default.
        If Records > 0 Then
            ' The conversion goes through the global MyAnalyzes, not through Db, so
            ' MyAnalyzes.DateFunctions must already belong to this file.
            FirstDate = MyAnalyzes.DateFunctions.StampToDate(Reader("FirstStamp"))
            LastDate = MyAnalyzes.DateFunctions.StampToDate(Reader("LastStamp"))
        End If
        Reader.Close()
    End Sub
End Class

''' <summary>
''' T_Stamp to date: MemoryType 1 counts seconds from 1 January of Year, MemoryType 2 seconds from
''' 1 January 1970 UTC.
''' </summary>
Public Class objDateFunctions
    Private Start As Date

    Public Sub New(ByVal MemoryType As Byte, ByVal Year As Integer)
        ' Every MemoryType other than 1 uses the 1970 UTC start, so dates come out with Kind Utc
        ' there, and Unspecified for type 1.
        Start = If(MemoryType = 1, New Date(Year, 1, 1), New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc))
    End Sub

    Public Function StampToDate(ByVal T_Stamp As Long) As Date
        ' E.g. MemoryType 1 and T_Stamp 90061 (86400 + 3600 + 60 + 1) give 2 January of Year at
        ' 01:01:01.
        Return Start.AddSeconds(T_Stamp)
    End Function
End Class
