''' <summary>
''' A device's settings, from a settings file (.msf text, .bsf binary) or a data file's Setting
''' table.
''' </summary>
Public Class clsSettings
    Public Settings As New Dictionary(Of String, objSetting)
    Public Changes As Boolean
    Public Info As New objSettingsInfo

    Public Sub OpenSettings(ByVal Device As String, ByVal FileName As String, ByVal CrcOK As Boolean, ByVal Data As Dictionary(Of String, String), ByVal FromFile As Boolean)
        ' A fresh dictionary, so settings from a previous file never remain.
        Settings = New Dictionary(Of String, objSetting)
        For Each Pair As KeyValuePair(Of String, String) In Data
            Settings.Add(Pair.Key, New objSetting(Pair.Key, Pair.Value))
        Next

        With Info
            .FileName = FileName
            .DeviceTypeOM = Device
            ' SerNo is copied from SerNoSavedFile, which this method does not set, so it holds
            ' whatever was stored there before.
            .SerNo = .SerNoSavedFile
            .CrcOK = CrcOK
            ' Only a .bsf extension, in any case, gives the binary format; any other extension, or
            ' none, saves as text.
            .FileFormatText = LCase(IO.Path.GetExtension(FileName)) <> ".bsf"
            .SourceIsMeter = Not FromFile
        End With
        ' A freshly loaded file counts as unchanged.
        Changes = False
    End Sub

    ''' <summary>
    ''' Writes [Main], [Source] and [Settings]: as text when Info.FileFormatText, else as .bsf,
    ''' "FPC" followed by the same text deflated.
    ''' </summary>
    Public Sub SaveSettings(ByVal FileName As String, ByVal ClearChanges As Boolean)
        Dim Text As New System.Text.StringBuilder
        Text.AppendLine("[Main]").AppendLine("Version=1.00").AppendLine("Type=" & Info.DeviceTypeOM)
        Text.AppendLine("[Source]").AppendLine("SerNo=" & Info.SerNo)
        Text.AppendLine("[Settings]")
        For Each Setting As objSetting In Settings.Values
            Text.AppendLine(Setting.Key & "=" & Setting.Value)
        Next
        ' ASCII encoding writes any character above 127 as "?".
        Dim Data() As Byte = System.Text.Encoding.ASCII.GetBytes(Text.ToString)

        If Info.FileFormatText Then
            IO.File.WriteAllBytes(FileName, Data)
        Else
            Using Output As New IO.FileStream(FileName, IO.FileMode.Create)
                ' Three plain bytes, then raw deflate data, which is the layout Converter.Convert
                ' reads by skipping 3 bytes.
                Output.Write(System.Text.Encoding.ASCII.GetBytes("FPC"), 0, 3)
                ' Disposing Zip writes the last compressed block, so it must close before Output
                ' does.
                Using Zip As New IO.Compression.DeflateStream(Output, IO.Compression.CompressionMode.Compress)
                    Zip.Write(Data, 0, Data.Length)
                End Using
            End Using
        End If

        Info.FileName = FileName
        ' When ClearChanges is False, Changes keeps its value after the write.
        If ClearChanges Then Changes = False
    End Sub

    Public Sub ReadSettingsFromDatabase(ByVal Db As OleDb.OleDbConnection, ByVal TypeOM As String, ByVal Source As String, ByVal SoftVer As String)
        Dim Command As New OleDb.OleDbCommand("SELECT * FROM Setting", Db)
        Dim Reader As OleDb.OleDbDataReader = Command.ExecuteReader()

        Settings = New Dictionary(Of String, objSetting)
        Do While Reader.Read()
            ' The first row for a Param wins and later ones are skipped; & "" turns a DBNull Value
            ' into "".
            If Not Settings.ContainsKey(Reader("Param")) Then Settings.Add(Reader("Param"), New objSetting(Reader("Param"), Reader("Value") & ""))
        Loop
        Reader.Close()
        ' The other Info fields keep their previous values.
        Info.DeviceTypeOM = TypeOM
        Info.SoftVer = SoftVer
    End Sub
End Class

Public Class objSettingsInfo
    Public FileName As String = "", DeviceTypeOM As String = "", SerNo As String = "", SerNoSavedFile As String = "", SoftVer As String = ""
    ''' <summary>
    ''' FileFormatText starts True, so a new object saves as text until OpenSettings is given a .bsf
    ''' name.
    ''' </summary>
    Public FileFormatText As Boolean = True, SourceIsMeter As Boolean, CrcOK As Boolean
End Class

''' <summary>
''' One setting. A Value of 4-hex-digit registers, e.g. "003C0001", gives Reg(1) = 60 and
''' Reg(2) = 1; other text gives no registers.
''' </summary>
Public Class objSetting
    Public Key As String
    Public Reg As New Dictionary(Of Integer, objRegister)
    Private MyValue As String

    Public Sub New(ByVal Key As String, ByVal Value As String)
        Me.Key = Key
        ' Assigning through the property means Reg is built in the constructor too.
        Me.Value = Value
    End Sub

    Public Property Value As String
        Get
            Return MyValue
        End Get
        Set(ByVal NewValue As String)
            MyValue = NewValue
            Reg.Clear()
            ' Reg is cleared first, so old registers never stay; only whole groups of 4 hex digits
            ' make registers, so a 7-digit value or "" gives none.
            If Not System.Text.RegularExpressions.Regex.IsMatch(NewValue, "^([0-9A-Fa-f]{4})+$") Then Exit Property
            For i As Integer = 1 To NewValue.Length \ 4
                ' For "003C0001": i = 1 reads Substring(0,4) = "003C" = 60, and i = 2 reads
                ' Substring(4,4) = "0001" = 1.
                Reg.Add(i, New objRegister With {.New_ValueDec = Convert.ToInt32(NewValue.Substring(4 * (i - 1), 4), 16)})
            Next
        End Set
    End Property

    ''' <summary>The register as a number for a one-register value, else Value.</summary>
    Public ReadOnly Property Text As String
        Get
            ' E.g. "00FF" gives "255"; two or more registers, or non-hex text, give Value
            ' unchanged.
            If Reg.Count = 1 Then Return CStr(Reg(1).New_ValueDec)
            Return Value
        End Get
    End Property
End Class

Public Class objRegister
    Public New_ValueDec As Integer
End Class
