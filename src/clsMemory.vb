''' <summary>
''' Reads an SD card file (.mmc) into a new data file (.dd2). The .mmc is text: [Setting] holds
''' Param=Value lines; every other [Table] holds a line of ";"-separated column names, then one
''' ";"-separated row a line.
''' </summary>
Public Class clsMemory
    ''' <summary>
    ''' Returns True once every line is written; on any exception it shows the convert error box and
    ''' returns False, and whatever part of Dd2File was already created stays on disk.
    ''' </summary>
    Public Function ReadSD(ByVal MmcFile As String, ByVal Dd2File As String) As Boolean
        Dim ConnString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Dd2File
        Dim Table As String = ""
        Dim Columns() As String = Nothing

        Try
            Dim Lines() As String = IO.File.ReadAllLines(MmcFile)
            ' A file that does not start with [Setting] is rejected before Dd2File is touched.
            If Lines.Length = 0 OrElse Lines(0).Trim <> "[Setting]" Then Throw New IO.InvalidDataException(ResLang.GetString("Res99_02_Err_File_09"))

            ' Any existing Dd2File is removed first, so that Create makes a fresh database.
            Call DeleteFile(Dd2File)
            CreateObject("ADOX.Catalog").Create(ConnString)
            Using Db As New OleDb.OleDbConnection(ConnString)
                Db.Open()
                For Each Line As String In Lines
                    Line = Line.Trim
                    If Line = "" Then Continue For

                    ' A header switches the current table and resets Columns, so the next line of
                    ' a non-Setting table is read as its column names.
                    If Line.StartsWith("[") And Line.EndsWith("]") Then
                        Table = Line.Substring(1, Line.Length - 2)
                        Columns = Nothing
                        If Table = "Setting" Then
                            Execute(Db, "CREATE TABLE [Setting] ([Param] TEXT(50), [Value] TEXT(80))")
                            ' Version 2.0 is always the first row; a Version line in the file is
                            ' skipped below, so the table holds only one Version.
                            Execute(Db, "INSERT INTO [Setting] ([Param],[Value]) VALUES ('Version','2.0')")
                        End If
                    ElseIf Table = "Setting" Then
                        If IzlusciNiz("=", Line, 1) <> "Version" Then
                            ' IzlusciNiz gives the key, and the value is everything after the
                            ' first "=", so "A=x=y" stores "x=y" whole.
                            Execute(Db, "INSERT INTO [Setting] ([Param],[Value]) VALUES (?,?)", IzlusciNiz("=", Line, 1), Line.Substring(Line.IndexOf("=") + 1))
                        End If
                    ElseIf Columns Is Nothing Then
                        Columns = Line.Split(";"c)
                        ' T_Stamp becomes INT and every other column DOUBLE.
                        Execute(Db, "CREATE TABLE [" & Table & "] (" & String.Join(", ", Columns.Select(Function(Column) "[" & Column & "] " & If(Column = "T_Stamp", "INT", "DOUBLE"))) & ")")
                    Else
                        ' Val reads each field's leading number, so an empty or non-numeric field
                        ' becomes 0.
                        Dim Values() As Object = Line.Split(";"c).Select(Function(Field) CObj(Val(Field))).ToArray()
                        ' A row whose field count differs from the header's aborts the whole
                        ' conversion.
                        If Values.Length <> Columns.Length Then Throw New IO.InvalidDataException(Line)
                        Execute(Db, "INSERT INTO [" & Table & "] VALUES (" & String.Join(",", Enumerable.Repeat("?", Values.Length)) & ")", Values)
                    End If
                Next
            End Using
            Return True
        Catch ex As Exception
            Call MsgNapakaFileConvert(Err.Number, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    Private Sub Execute(ByVal Db As OleDb.OleDbConnection, ByVal Sql As String, ByVal ParamArray Values() As Object)
        Dim Command As New OleDb.OleDbCommand(Sql, Db)
        For i As Integer = 0 To Values.Length - 1
            Command.Parameters.AddWithValue("@P" & i, Values(i))
        Next
        Command.ExecuteNonQuery()
        Command.Dispose()
    End Sub
End Class
