''' <summary>
''' Two data holders with public fields and no methods or validation: one holds string keys, display
''' texts, Int16 bounds and flags for a quality parameter, and the other holds an export's date
''' range, file name, file type and time zone.
''' </summary>
Public Class objQualityParam
    Public Key As String, SettKey As String, Group As String, LimitKey As String, ReferenceKey1 As String, ReferenceKey2 As String, UnitKey As String, ChartKey As String
    Public Text As String, ShowPercent As String, ShowPercent1 As String, ShowPercentText As String, ShowPercentText1 As String, ShowAbs As String, ShowAbs1 As String, ShowAbsText As String, ShowAbsText1 As String
    Public FromKey As Int16, ToKey As Int16
    Public P100 As Single
    Public TableStyle As Byte, Statistics As Byte, SortIndex As Byte, BinaryPosition As Byte, MultiPhasePosition As Byte
    Public Flagging As Boolean, Percent As Boolean, Phase3 As Boolean, ShowCode As Boolean, Bipolar As Boolean
End Class
Public Class objInfoExport
    Public StartDate As Date, EndDate As Date
    ''' <summary>
    ''' TimeZone, like each String field in both classes, stays Nothing until a caller assigns it.
    ''' </summary>
    Public FileName As String, FileType As Byte, TimeZone As TimeZoneInfo
End Class
