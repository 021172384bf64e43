' Opens, converts and saves the program's settings, data and measurement files through shared
' dialogs on MDIForm1, and keeps the recent-files menu. Settings files (.msf/.bsf) are read as
' ASCII key=value text into a dictionary and handed to MySettings. Data files (.dd2) are Jet
' databases read over OleDb, and their Setting table decides which memory parts MyAnalyzes gets.
' Older .ddf and .mmc files first get a new .dd2 target through SaveDataFile, are converted into
' it, and then go through OpenDataFile. Most successful opens and saves end in LastFilesAdd, which
' rebuilds the recent-file menu entries from the menu items' own Tag and Text.
Option Explicit On
Imports MSET2.xb_Deklaracije

Module Datoteka
    ''' <summary>
    ''' Unicode import; the caller must pass a buffer already filled to the size given in nSize, and
    ''' the result is the count of characters written into it. Only ReadIniFile calls it.
    ''' </summary>
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32
    ''' <summary>
    ''' Set only after a data connection has opened, so it can be closed from OpenDataFile's Err
    ''' path. If an error comes before that point, it still holds the connection of the previous
    ''' successful open, if there was one.
    ''' </summary>
    Private MyOpenConnection As OleDb.OleDbConnection
    ''' <summary>
    ''' Counts successful settings saves in this session. A new file's proposed name uses the next
    ''' value, e.g. after two saves a new file for device type X is proposed as "X-3".
    ''' </summary>
    Private FileCounter As Integer = 0

#Region "Open File"
    'Open Settings file - .msf .bsf
    Public Sub OpenSettings()
        ' The dialog belongs to MDIForm1, so the InitialDirectory set after a successful open
        ' carries over to the next call.
        Dim OpenFD As OpenFileDialog = MDIForm1.OpenSettDialog

        With OpenFD
            .Filter = ResLang.GetString("Res10_MDI_B3_13") & " |*.msf;*.bsf"
            .FilterIndex = 1
            .FileName = ""
            .RestoreDirectory = True

            ' A failed open exits before the recent list and ZakleniToolbarMDI; a cancelled dialog
            ' still reaches ZakleniToolbarMDI.
            If .ShowDialog(MDIForm1) = Windows.Forms.DialogResult.OK Then
                If Not OpenSettingFile(.FileName, False) Then Exit Sub
                LastFilesAdd(.FileName)
                ' Remembers the opened file's folder for the next use of this shared dialog.
                .InitialDirectory = System.IO.Path.GetDirectoryName(.FileName)
            End If
        End With

        Call ZakleniToolbarMDI()
    End Sub

    'Open Data file - .dd2 .ddf .mmc
    Public Sub OpenData(ByVal FilterIndex As Byte)
        Dim OpenFD As OpenFileDialog = MDIForm1.OpenDataDialog
        Dim FileName As String

        With OpenFD
            ' The order of the filter pairs fixes the FilterIndex values used below: 1 is .dd2, 2
            ' is .mmc and 3 is .ddf.
            .Filter = ResLang.GetString("Res10_MDI_B3_21") & "|*.dd2|" & _
                ResLang.GetString("Res10_MDI_B3_31") & "|*.mmc|" & _
                ResLang.GetString("Res10_MDI_B3_22") & "|*.ddf"
            .FilterIndex = FilterIndex
            .FileName = ""
            .RestoreDirectory = True

            If .ShowDialog(MDIForm1) = Windows.Forms.DialogResult.OK Then
                FileName = .FileName
                ' The branch follows the filter the user left selected, not the extension of the
                ' picked file, so a file picked under the .dd2 filter is always opened as a
                ' database.
                Select Case .FilterIndex
                    Case 1
                        If Not OpenDataFile(FileName) Then Exit Sub
                    Case 2
                        ' OpenSD takes FileName ByRef and, on success, replaces it with the path
                        ' of the .dd2 it wrote and opened.
                        If Not OpenSD(FileName) Then Exit Sub
                        MyAnalyzes.FileName = FileName
                    Case 3
                        ' ConvertDDFtoDD2 also replaces FileName with the new .dd2 path, so
                        ' OpenDataFile opens the converted copy and the recent list gets that
                        ' copy.
                        If Not ConvertDDFtoDD2(FileName) Then Exit Sub
                        If Not OpenDataFile(FileName) Then Exit Sub
                        MyAnalyzes.FileName = FileName
                End Select

                LastFilesAdd(FileName)
                ' .FileName is still the file the user picked, so the remembered folder is the
                ' source's folder, not the folder of a converted copy.
                .InitialDirectory = System.IO.Path.GetDirectoryName(.FileName)
            End If
        End With

        Call ZakleniToolbarMDI()
    End Sub

    'Open - Menu clicked
    Public Sub OpenMenu(ByVal FileName As String)
        Dim Ext As String

        ' A recent-file entry may point to a file that has been moved or deleted since; such a
        ' click only shows a message.
        If Not System.IO.File.Exists(FileName) Then
            MsgBox(ResLang.GetString("Res99_02_Err_File_02"), MsgBoxStyle.Information, MyApp.Name)
            Exit Sub
        End If

        ' The type comes from the last three characters, lowercased, e.g. "D:\Log.DD2" gives
        ' "dd2". An extension that matches no Case opens nothing but still goes to LastFilesAdd.
        Ext = LCase(Right(FileName, 3))

        Select Case Ext
            Case "msf", "bsf"
                If Not OpenSettingFile(FileName, True) Then Exit Sub
            Case "dd2"
                If Not OpenDataFile(FileName) Then Exit Sub
            Case "ddf"
                ' Only converts here; FileName comes back as the new .dd2 path, and that path goes
                ' to the recent list.
                If Not ConvertDDFtoDD2(FileName) Then Exit Sub
            Case "mmc"
                ' OpenSD opens the converted .dd2 itself and returns its path in FileName.
                If Not OpenSD(FileName) Then Exit Sub
        End Select

        LastFilesAdd(FileName)
        Call ZakleniToolbarMDI()
    End Sub

    'Open Setting File -------------------------------------------------------------------------------------------
    Public Function OpenSettingFile(ByVal FileName As String, ByVal MsgSaveChanges As Boolean) As Boolean
        ' Any run-time error from here on jumps to Err, which closes both streams, clears
        ' frmNastavitve.lblSettInfo and returns False.
        On Error GoTo Err
        MDIForm1.Cursor = Cursors.WaitCursor

        Dim CrcOK As Boolean = True
        Dim Section As String = ""
        Dim Key As String
        Dim Value As String
        Dim Ver As String = ""
        Dim Device As String = ""
        Dim RawData() As Byte
        Dim SectionData As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim FileStream As IO.FileStream
        Dim msSettings As IO.MemoryStream
        Dim mySr As IO.StreamReader

        'If frmNastavitve visible, BringToFront
        frmNastavitve.BringToFront()

        'Save Changes
        If MySettings.Changes Then
            ' Answering No leaves the form as it was and returns False, the default value of the
            ' function.
            If MsgSettingsNotSaved(frmNastavitve.lblSettInfo.Text) = vbNo Then
                MDIForm1.Cursor = Cursors.Default
                Exit Function
            End If
        End If

        'Hide info, clear grid1, hide edit control
        'clear treeview1
        Call frmNastavitve.InfoHide()
        ' The form is emptied before the file is read, so a file that fails later leaves it empty.
        frmNastavitve.Grid1.Rows.Clear()
        Call frmNastavitve.HideEditControls()
        frmNastavitve.Tree1.Nodes.Clear()
        ' Lets the cleared controls repaint before the blocking read.
        Application.DoEvents()

        'Load file to RawData
        FileStream = New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
        ' The whole file is loaded into memory. The loop is needed because FileStream.Read may
        ' return fewer bytes than requested; a zero return ends it early.
        ReDim RawData(CInt(FileStream.Length - 1))
        Dim FileSizeBytes As Integer = CInt(FileStream.Length)
        Dim CurrentOffset As Integer = 0
        While FileSizeBytes > 0
            Dim BytesRead As Integer = FileStream.Read(RawData, CurrentOffset, FileSizeBytes)
            If BytesRead = 0 Then Exit While
            CurrentOffset += BytesRead
            FileSizeBytes = FileSizeBytes - BytesRead
        End While

        ' The file must hold at least three bytes; a shorter or empty one makes Array.Copy raise,
        ' which ends in Err.
        Dim Signature(2) As Byte
        Array.Copy(RawData, Signature, 3)

        If System.Text.Encoding.ASCII.GetString(Signature) = "FPC" Then
            ' Data starting with ASCII "FPC" is replaced by Converter's output, and CrcOK False
            ' goes on to MySettings.OpenSettings.
            RawData = Converter.Converter.Convert(RawData)
            CrcOK = False
        End If

        msSettings = New IO.MemoryStream(RawData)
        mySr = New IO.StreamReader(msSettings, System.Text.Encoding.ASCII)
        Do While mySr.Peek() >= 0
            Value = mySr.ReadLine()
            ' A line such as "[Main]" sets Section to "Main"; every following key belongs to it
            ' until the next bracketed line.
            If Value.StartsWith("[") And Value.EndsWith("]") Then
                Section = Value.Substring(1, Value.Length - 2)
            Else
                ' Lines starting with ";" are skipped. Every other line is split at its first "=",
                ' e.g. "Version=1.00" gives Key "Version" and Value "1.00". A line without "=", a
                ' blank one included, makes Substring raise and ends in Err.
                If Not Value.StartsWith(";") Then
                    Key = Value.Substring(0, Value.IndexOf("="))
                    Value = Value.Substring(Value.IndexOf("=") + 1)

                    ' Keys of sections other than Main, Settings and Source are ignored.
                    Select Case Section
                        Case "Main"
                            If Key = "Version" Then
                                Ver = Value
                                ' Only the exact text "1.00" is accepted; a rejected file returns
                                ' False before MySettings is touched.
                                If Ver <> "1.00" Then
                                    'Nepravilna oblika datoteke. Opcija ni na voljo
                                    MsgBox(ResLang.GetString("Res99_02_Err_File_09"), MsgBoxStyle.Information, MyApp.Name)
                                    FileStream.Close()
                                    msSettings.Close()
                                    MDIForm1.Cursor = Cursors.Default
                                    Return False
                                End If
                            End If
                            If Key = "Type" Then
                                ' The type is trimmed and must be a key of MySMA.Devices. A file
                                ' with no Type line keeps Device as "" and passes it on unchecked.
                                Device = Value.Trim() 'Main.Type
                                If Not MySMA.Devices.ContainsKey(Device) Then
                                    'Nepravilna oblika datoteke. Opcija ni na voljo
                                    MsgBox(ResLang.GetString("Res99_02_Err_File_09"), MsgBoxStyle.Information, MyApp.Name)
                                    FileStream.Close()
                                    msSettings.Close()
                                    MDIForm1.Cursor = Cursors.Default
                                    Return False
                                End If
                            End If
                        Case "Settings"
                            ' The first occurrence of a key wins; later duplicates in the file are
                            ' dropped.
                            If Not SectionData.ContainsKey(Key) Then
                                SectionData.Add(Key, Value)
                            End If
                        Case "Source"
                            If Key = "SerNo" Then
                                MySettings.Info.SerNoSavedFile = Value 'FPC420/430
                            End If
                    End Select
                End If
            End If
        Loop

        ' Runs only after the whole file has been parsed, so the settings, device type and CRC
        ' flag reach MySettings together.
        MySettings.OpenSettings(Device, FileName, CrcOK, SectionData, True)
        frmNastavitve.ShowSettings(FileName)

        'Hide MDI status bar
        Call MdiStatusBar_Hide()
        If Not IsNothing(FileStream) Then FileStream.Close()
        If Not IsNothing(msSettings) Then msSettings.Close()
        MDIForm1.Cursor = Cursors.Default
        Return True
        Exit Function
Err:
        MDIForm1.Cursor = Cursors.Default
        If Not IsNothing(FileStream) Then FileStream.Close()
        If Not IsNothing(msSettings) Then msSettings.Close()
        frmNastavitve.lblSettInfo.Text = "" 'If frmNastavitve not created/visible
        Call MsgNapakaOdpri(Err.Number, Err.Description, Err.Source)
        Call MdiStatusBar_Hide()
        Return False
    End Function

    'Open Data File -------------------------------------------------------------------------------------------
    Public Function OpenDataFile(ByVal FileName As String) As Boolean
        ' Any run-time error jumps to Err, which closes the kept connection, hides the status bar
        ' and returns False.
        On Error GoTo Err
        Dim DataVersion As String = "2.0"
        MDIForm1.Cursor = Cursors.WaitCursor

        'Clear MyAnalyzes 
        MyAnalyzes.Parts.Clear()
        MyAnalyzes.DbConnection = Nothing

        'Create connection
        MyAnalyzes.DbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & FileName)
        MyAnalyzes.DbConnection.Open()
        MyOpenConnection = MyAnalyzes.DbConnection

        'Check File version
        '_________________________________________________________________________________________________________
        Dim MyCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand("SELECT * FROM Setting WHERE Param='Version'", MyAnalyzes.DbConnection)
        ' Setting is a table of Param/Value rows, and each lookup reads only its first matching
        ' row. A missing row makes Read return False and the following MyReader("Value") raise,
        ' which ends in Err.
        Dim MyReader As OleDb.OleDbDataReader = MyCommand.ExecuteReader()
        MyReader.Read()
        DataVersion = MyReader("Value")
        ' Only version "2.0" is opened; ConvertDDFtoDD2 writes this version into the files it
        ' converts.
        If DataVersion <> "2.0" Then
            Call MdiStatusBar_Hide()
            Call MsgDatotekaNapacnaVerzija()
            MyAnalyzes.DbConnection.Close()
            MDIForm1.Cursor = Cursors.Default
            Return False
        End If

        'Read Type, Memory
        '_________________________________________________________________________________________________________
        MyCommand = New OleDb.OleDbCommand("SELECT * FROM Setting WHERE Param='Type'", MyAnalyzes.DbConnection)
        MyReader = MyCommand.ExecuteReader()
        MyReader.Read()
        MyAnalyzes.TypeOM = MyReader("Value")
        ' The memory type comes from the device table; a Type that is not a key of MySMA.Devices
        ' raises and ends in Err.
        MyAnalyzes.MemoryType = MySMA.Devices(MyAnalyzes.TypeOM).Memory

        'Read from Database
        '___________________________________________________________________________________________
        MyCommand = New OleDb.OleDbCommand("SELECT * FROM Setting WHERE Param='I_SoftVer'", MyAnalyzes.DbConnection)
        MyReader = MyCommand.ExecuteReader()
        MyReader.Read()
        ' The stored software version is hexadecimal text, e.g. "1A" becomes 26 through
        ' Convert.ToInt32(..., 16), before Decode_SoftVer formats it with the gama's VerS_Dec.
        Dim SoftVer As String = MyReader("Value")
        ' Type is looked up through the device entry and then used again as a key of MySMA.Devices
        ' to find the gama.
        Dim Type As String = MySMA.Devices(MyAnalyzes.TypeOM).Type
        SoftVer = DecodeSettMeas.Decode_SoftVer(Convert.ToInt32(SoftVer, 16), MySMA.DevGamas(MySMA.Devices(Type).Gama).VerS_Dec)
        ' MemorySett has to be filled before the loop below, because every part is chosen from its
        ' Settings.
        MyAnalyzes.MemorySett.ReadSettingsFromDatabase(MyAnalyzes.DbConnection, MyAnalyzes.TypeOM, "Memory", SoftVer)

        'Create Analyzes
        '___________________________________________________________________________________________
        MyAnalyzes.DateFunctions = New objDateFunctions(MyAnalyzes.MemoryType, Year(Now))

        ' The five arrays are parallel, and index i describes one part. E.g. index 5 is part "8"
        ' with flag Q_Standard, length setting Q_Period, part type 4 and table Q_Data. Parts are
        ' keyed by these strings, not by index, and the keys are distinct, so Parts.Add never
        ' meets a duplicate.
        Dim MemoryParts As String() = {"1", "2", "3", "4", "5", "8", "7", "6"}
        Dim FlagParts As String() = {"M_Count_A", "M_Count_B", "M_Count_C", "M_Count_D", "A_Flag", "Q_Standard", "Nothing", "Q_Standard"}
        Dim FlagLengths As String() = {"M_Time_A", "M_Time_B", "M_Time_C", "M_Time_D", "Nothing", "Q_Period", "Nothing", "Nothing"}
        Dim PartTypes As String() = {"1", "1", "1", "1", "2", "4", "5", "3"}
        Dim RepTables As String() = {"RecordsA", "RecordsB", "RecordsC", "RecordsD", "Alarms", "Q_Data", "", "Q_Report"}

        Dim RepParts As Byte
        Dim SelectedBytes As Integer

        'Create all memory parts
        For RepParts = 0 To UBound(MemoryParts)
            'Get selected bytes
            SelectedBytes = 0
            ' A part without a length setting keeps SelectedBytes at 0. The setting's Text is
            ' converted implicitly to Integer, so non-numeric text raises and ends in Err.
            If MyAnalyzes.MemorySett.Settings.ContainsKey(FlagLengths(RepParts)) Then
                SelectedBytes = MyAnalyzes.MemorySett.Settings.Item(FlagLengths(RepParts)).Text()
            End If

            'Check whether Table is empty
            'Create New MemoryPart
            If MyAnalyzes.MemorySett.Settings.ContainsKey(FlagParts(RepParts)) And _
                DatabaseContainsTable(MyAnalyzes.DbConnection, RepTables(RepParts)) Then
                Dim OneMemoryPart As New clsMemoryPart(MyAnalyzes, MemoryParts(RepParts), CByte(PartTypes(RepParts)), 0, 0, 0, SelectedBytes, 0, 0, 0, 0, False)
                ' The part is added to Parts before it reads its recorded parameters.
                MyAnalyzes.Parts.Add(MemoryParts(RepParts), OneMemoryPart)
                OneMemoryPart.GetRecordedParameters()
            End If
        Next

        'Open MDI Progress Bar
        Call MdiStatusBar_Ini("Open", MyAnalyzes.Parts.Count * 2 + 2, ProgressBarStyle.Blocks)

        'Quality
        Const Q_Standard As String = "Q_Standard"
        Const Q_SigV_Kak As String = "Q_SigV_Kak"
        ' The quality block runs only when the memory settings hold Q_Standard.
        If MyAnalyzes.MemorySett.Settings.ContainsKey(Q_Standard) Then
            Dim Standard As Byte
            Dim RegWithStd As Byte = &HA4 '164
            If MyAnalyzes.MemorySett.Settings.ContainsKey(Q_SigV_Kak) Then
                RegWithStd = &HD4 '212
            End If

            ' The standard number is the decimal value of the first register of the Q_Standard
            ' setting.
            Standard = MyAnalyzes.MemorySett.Settings(Q_Standard).Reg(1).New_ValueDec
            MyAnalyzes.LoadQualityDatabase(Standard, RegWithStd)

            ' Reset first so a marker left from the previously opened file does not remain;
            ' standard 0 skips the default check.
            MyAnalyzes.InfoPrint.NonDefault = ""
            If Standard > 0 Then
                'Preveri če so posamezne postavke druge
                If Not MySMA.QualityDefaults(Standard).ValidateDefaultValeus(MyAnalyzes.MemorySett.Settings) Then
                    MyAnalyzes.InfoPrint.NonDefault = " - (#) " & ResLang.GetString("Res85_CustomLimits")
                End If
            End If

            ' Set whether or not the limits match the standard's defaults.
            MyAnalyzes.InfoPrint.Standard = MyAnalyzes.MemorySett.Settings(Q_Standard).Text
        End If
        Call MdiStatusBar_Povecaj(1)

        'Report Info classes
        Dim MyMemoryPartListElement As KeyValuePair(Of String, clsMemoryPart)
        For Each MyMemoryPartListElement In MyAnalyzes.Parts
            ' Each part's report info is built from its own table name and part type over the
            ' connection that is still open.
            MyMemoryPartListElement.Value.ReportInfo = New objReportPartInfo(MyMemoryPartListElement.Value.TableName, MyMemoryPartListElement.Value.PartType, MyAnalyzes.DbConnection)
            Call MdiStatusBar_Povecaj(1)
        Next

        'Date
        '___________________________________________________________________________________________
        MyCommand = New OleDb.OleDbCommand("SELECT * FROM Setting WHERE Param='Date'", MyAnalyzes.DbConnection)
        MyReader = MyCommand.ExecuteReader()
        MyReader.Read()

        'MDI statusbar
        Call MdiStatusBar_Povecaj(1)

        ' The report date is the Value of the Date row read above.
        MyAnalyzes.ReportDate = MyReader("Value")
        MyAnalyzes.FileName = FileName
        ' Called while the connection is still open; it is closed only afterwards.
        frmAnalize.ShowAnalyzes(FileName)

        'Close and Dispose
        Call MdiStatusBar_Hide() 'Close MDI ProgressBar
        MyCommand.Dispose()
        MyReader.Close()
        ' On success the connection is closed but stays in MyAnalyzes.DbConnection and
        ' MyOpenConnection.
        MyAnalyzes.DbConnection.Close()
        MDIForm1.Cursor = Cursors.Default
        Return True
        Exit Function
Err:
        ' Nothing when the first open of the session fails before its connection is kept.
        If Not IsNothing(MyOpenConnection) Then MyOpenConnection.Close()
        Call MdiStatusBar_Hide()
        frmAnalize.lblInfo.Text = ""
        MDIForm1.Cursor = Cursors.Default
        Call MsgNapakaOdpri(Err.Number, Err.Description, Err.Source)
        Return False
    End Function

    Public Function DatabaseContainsTable(ByVal DbConnection As OleDb.OleDbConnection, ByVal TableName As String) As Boolean
        ' The restriction array limits the schema rows to user tables of type "TABLE". The
        ' connection must already be open.
        Dim DatabaseTable As DataTable = DbConnection.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        Dim i As Integer

        For i = 0 To DatabaseTable.Rows.Count - 1
            ' An exact, case-sensitive comparison, e.g. "alarms" does not match a table named
            ' "Alarms".
            If DatabaseTable.Rows(i)("TABLE_NAME").ToString = TableName Then Return True
        Next

        Return False
    End Function
#End Region

#Region "Save File"
    'Save FileName
    Public Sub SaveFile(ByVal SaveAs As Boolean)
        ' Needs an active MDI child, since its Name chooses the save path; a child with any other
        ' name saves nothing.
        If MDIForm1.ActiveMdiChild.Name = "frmNastavitve" Then Call SaveSettingFile(SaveAs)
        ' MyAnalyzes.FileName is passed ByRef, so VB writes the chosen target back into the
        ' property on return and the form keeps working on the copy.
        If MDIForm1.ActiveMdiChild.Name = "frmAnalize" Then Call SaveDataFile(MyAnalyzes.FileName, True, True)
        Call MdiStatusBar_Hide()
        Call ZakleniToolbarMDI()
    End Sub

    'Save Settings
    Public Sub SaveSettingFile(ByVal SaveAs As Boolean)
        On Error GoTo Err
        Dim FileName As String = MySettings.Info.FileName
        Dim FileExt As String = IO.Path.GetExtension(FileName)
        Dim DeviceType As String = MySettings.Info.DeviceTypeOM
        Dim FileDefault As String = ""

        'New File 
        If FileName = "" Then
            SaveAs = True
            FileName = DeviceType
            FileDefault = "-" & (FileCounter + 1)
        Else
            ' A plain Save onto a read-only file turns into Save As after the message.
            If (Not SaveAs) AndAlso IsFileReadOnly(FileName) Then 'Save
                SaveAs = True
                Call MsgReadOnlyFile()
            End If
        End If

        If SaveAs Then
            Dim SaveDlg As SaveFileDialog = MDIForm1.SaveSettDlg
            ' Devices registered in MyDevices by serial number get their own dialog instance, so
            ' each dialog keeps its own folder.
            If MyDevices.Devices.ContainsKey(MySettings.Info.SerNo) Then SaveDlg = MDIForm1.SaveSettMyDev

            With SaveDlg
                Do 'Loop if choose ReadOnly filename
                    .Filter = ResLang.GetString("Res10_MDI_B3_11") & " |*.msf"
                    ' The .bsf format is offered only for the FPC200 and FPC400 gamas; for the
                    ' others the filter lists .msf alone.
                    If MySMA.Devices(DeviceType).Gama = "FPC200" Or _
                        MySMA.Devices(DeviceType).Gama = "FPC400" Then
                        .Filter = ResLang.GetString("Res10_MDI_B3_11") & " |*.msf|" & ResLang.GetString("Res10_MDI_B3_12") & " |*.bsf"
                    End If

                    'Filter index
                    Select Case FileExt
                        Case ".msf"
                            .FilterIndex = 1
                        Case ".bsf"
                            .FilterIndex = 2
                        Case Else
                            If MySettings.Info.FileFormatText Then
                                .FilterIndex = 1
                            Else
                                .FilterIndex = 2
                            End If
                    End Select

                    'FilterIndex = MSF
                    If .FilterIndex = 1 Then FileName = FileName & FileDefault

                    ' The extension is removed because the dialog adds the one of the selected
                    ' filter.
                    .FileName = IO.Path.GetFileNameWithoutExtension(FileName)

                    ' Settings read from a known meter start in that device's default folder,
                    ' which is created first if it is missing.
                    If MySettings.Info.SourceIsMeter And MyDevices.Devices.ContainsKey(MySettings.Info.SerNo) Then
                        .InitialDirectory = MyDevices.Devices(MySettings.Info.SerNo).PathDefaultFolder
                        'Create if not exist
                        Call CreateDirectory(MyDevices.Devices(MySettings.Info.SerNo).PathDefaultFolder)
                    Else
                        .RestoreDirectory = True
                    End If

                    ' Cancel leaves the Sub without saving and without changing FileCounter.
                    If .ShowDialog(MDIForm1) <> Windows.Forms.DialogResult.OK Then Exit Sub
                    ' A read-only target is refused and the dialog opens again.
                    If Not IsFileReadOnly(.FileName) Then Exit Do
                    Call MsgReadOnlyFile()
                Loop

                FileName = .FileName

                ' For meter devices the next dialog starts in MyOptions.PathSettings; otherwise it
                ' starts in the folder just chosen.
                If MySettings.Info.SourceIsMeter And MyDevices.Devices.ContainsKey(MySettings.Info.SerNo) Then
                    .InitialDirectory = MyOptions.PathSettings
                Else
                    .InitialDirectory = System.IO.Path.GetDirectoryName(.FileName)
                End If

                ' The saved format and extension follow the filter, e.g. "Plant" saved under
                ' filter 1 becomes "Plant.msf" and sets FileFormatText to True.
                If .FilterIndex = 1 Then
                    MySettings.Info.FileFormatText = True
                    If Not FileName.ToLower.EndsWith(".msf") Then
                        FileName = FileName & ".msf"
                    End If
                Else
                    MySettings.Info.FileFormatText = False
                    If Not FileName.ToLower.EndsWith(".bsf") Then
                        FileName = FileName & ".bsf"
                    End If
                End If
            End With
        End If

        'Save file
        MySettings.SaveSettings(FileName, True)
        LastFilesAdd(FileName)
        ' The counter grows on every successful save, not only when a new file is saved.
        FileCounter = FileCounter + 1
        frmNastavitve.lblSettInfo.Text = FileName
        frmNastavitve.SettingGridRefresh()
        Exit Sub
Err:
        ' Errors are only reported; the label and the recent list keep their previous values.
        Call MsgNapakaShrani(Err.Number, Err.Description, Err.Source)
    End Sub

    'Save Datafile
    Public Function SaveDataFile(ByRef FileName As String, ByVal AddLastFiles As Boolean, ByVal CopyFile As Boolean) As Boolean
        On Error GoTo Err
        ' FileName is the source path on entry and is replaced by the chosen target only on
        ' success.
        Dim NewName As String = FileName
        Dim TargetName As String = ""
        Dim OpenedFile As String = frmAnalize.lblInfo.Text
        With MDIForm1.SaveDataDlg
            Do 'Loop if choose ReadOnly filename
                ' One known extension is stripped for the proposed name, e.g. "Log.DDF" is
                ' proposed as "Log".
                If (Right(StrConv(NewName, VbStrConv.Lowercase), 4) = ".dd2") Or _
                (Right(StrConv(NewName, VbStrConv.Lowercase), 4) = ".ddf") Or _
                (Right(StrConv(NewName, VbStrConv.Lowercase), 4) = ".mmc") Then
                    NewName = Left(NewName, NewName.Length - 4)
                End If

                .Filter = ResLang.GetString("Res10_MDI_B3_21") & "|*.dd2"
                .FilterIndex = 1
                .FileName = NewName
                .RestoreDirectory = True
                ' Cancel returns False, the default value, and FileName is left unchanged.
                If .ShowDialog(MDIForm1) <> Windows.Forms.DialogResult.OK Then Exit Function 'If Canceled return FALSE
                If Not IsFileReadOnly(.FileName) Then Exit Do
                Call MsgReadOnlyFile()
            Loop

            'Datafile already opened
            If .FileName = OpenedFile Then
                Call MsgFileAlreadyOpened(.FileName)
                Return False
            End If

            TargetName = .FileName
            .InitialDirectory = System.IO.Path.GetDirectoryName(.FileName)
        End With

        ' With CopyFile False the target is only chosen here; the caller writes it, as OpenSD
        ' does.
        If CopyFile Then
            ' An existing target is removed first, because File.Copy without overwrite raises when
            ' the target exists.
            Call DeleteFile(TargetName) 'Remove file if exist
            ' If the target is still there after the delete, the save stops with a message before
            ' File.Copy is tried.
            If System.IO.File.Exists(TargetName) Then
                Call MsgNapakaFileDostop(Err.Number, Err.Description, Err.Source)
                Return False
            End If
            System.IO.File.Copy(FileName, TargetName)
        End If

        ' Callers passing False add the final path to the recent list themselves after opening it.
        If AddLastFiles Then LastFilesAdd(TargetName)
        FileName = TargetName
        Return True
        Exit Function
Err:
        Call MsgNapakaShrani(Err.Number, Err.Description, Err.Source)
        Return False
    End Function

    'Save Measurement
    Public Function SaveMeasurementFile(ByVal FileName As String) As Boolean
        On Error GoTo Err
        With MDIForm1.SaveMeasDlg 'SaveFileDialog
            ' Measurements from a known device start in its default folder; the FileName argument
            ' is only the proposed name.
            If MyDevices.Devices.ContainsKey(MyMeasurements.SerNo) Then
                .InitialDirectory = MyDevices.Devices(MyMeasurements.SerNo).PathDefaultFolder
            End If

            Do 'Loop if choose ReadOnly filename
                .Filter = ResLang.GetString("Res24_Export_1_Excel") & "|*.xlsx"
                .FilterIndex = 1
                .FileName = FileName
                .RestoreDirectory = True
                If .ShowDialog(MDIForm1) <> Windows.Forms.DialogResult.OK Then Exit Function 'If Canceled return FALSE
                If Not IsFileReadOnly(.FileName) Then Exit Do
                Call MsgReadOnlyFile()
            Loop

            .InitialDirectory = System.IO.Path.GetDirectoryName(.FileName)
            ' MyMeasurements writes the workbook; its errors go to Err and return False.
            MyMeasurements.SaveFile(.FileName)
        End With

        Return True
        Exit Function
Err:
        Call MsgNapakaShrani(Err.Number, Err.Description, Err.Source)
        Return False
    End Function

    'Open SD - convert .mmc to .dd2
    Public Function OpenSD(ByRef FileName As String) As Boolean
        ' Steps run in order: confirm, choose the .dd2 target without copying, let clsMemory write
        ' it from the .mmc, then open it.
        On Error GoTo Err
        If Not MsgConvertSDFile() Then Return False
        Dim NewFileName As String = FileName

        ' With CopyFile False nothing is copied; NewFileName only receives the target the reader
        ' will write.
        If Not SaveDataFile(NewFileName, False, False) Then Return False

        MDIForm1.Cursor = Cursors.WaitCursor

        'Read SD
        MyFlash = New clsMemory
        Dim ReadOK As Boolean = MyFlash.ReadSD(FileName, NewFileName)
        ' The reader is released right after the read, whatever its result.
        MyFlash = Nothing
        If Not ReadOK Then
            ' A failed read removes the partly written target.
            Call DeleteFile(NewFileName)
            Return False
        End If

        'Open DD2
        If Not OpenDataFile(NewFileName) Then Return False
        LastFilesAdd(NewFileName)
        FileName = NewFileName

        Call MdiStatusBar_Hide()
        MDIForm1.Cursor = Cursors.Default
        Return True

        Exit Function
Err:
        Call MdiStatusBar_Hide()
        MyFlash = Nothing
        frmAnalize.lblInfo.Text = ""
        MDIForm1.Cursor = Cursors.Default
        Call MsgNapakaFileConvert(Err.Number, Err.Description, Err.Source)
        Return False
    End Function

#End Region

    'Export
    Public Sub ExportAnalyzes()
        On Error GoTo Err
        MDIForm1.Cursor = Cursors.WaitCursor

        'Check Delete file
        Call DeleteFile(MyAnalyzes.InfoExport.FileName)

        'Check read only - File
        If System.IO.File.Exists(MyAnalyzes.InfoExport.FileName) Then
            Call MsgNapakaFileDostop(Err.Number, Err.Description, Err.Source)
            Exit Sub
        End If

        'Export Analyzes
        '_________________________________________________________________________________________________________
        Call MdiStatusBar_Ini("Export", 0, ProgressBarStyle.Blocks)

        ' The second argument tells the exporter whether to open the file after writing it.
        Dim de As New objDataExport(MyAnalyzes, frmExport.chkOpenFile.Checked)
        de.Export()

        Call MdiStatusBar_Hide()
        MDIForm1.Cursor = Cursors.Default
        Exit Sub
Err:
        'Statusbar
        '_________________________________________________________________________________________________________
        Call MdiStatusBar_Hide()
        MDIForm1.Cursor = Cursors.Default
        Call MsgNapakaExport(Err.Number, Err.Description, Err.Source)
    End Sub

    Public Sub GeneratePqReport()
        'vedno generiram datoteko .pdf in jo odprem

        On Error GoTo ErrHand
        MDIForm1.Cursor = Cursors.WaitCursor

        ' The report is the one selected on the quality page; a key that is not in Reports raises
        ' and goes to ErrHand.
        Dim QualityReport As objQualityReport = frmAnalize.PageQuality.QualityReports.Reports(frmAnalize.PageQuality.SelectedReportKey)
        Dim FileNameReportNumber As String = QualityReport.ReportNumber
        ' Built from the data file's folder, a localized prefix, IzlusciNiz applied to
        ' ReportNumber, the full ReportNumber and the data file's base name. A "/" of
        ' ReportNumber goes into the name as "-", so it names no folder.
        Dim ReportFileName As String = System.IO.Path.GetDirectoryName(MyAnalyzes.FileName) & "\" & ResLang.GetString("Res87_ReportPQ_1") & " " & Funkcije.IzlusciNiz("/", FileNameReportNumber, 1) & "_" & Replace(FileNameReportNumber, "/", "-") & " - " & System.IO.Path.GetFileNameWithoutExtension(MyAnalyzes.FileName) & ".pdf"
        Dim Report As New objReportGenerator(QualityReport, frmAnalize.PageQuality.SelectedReportKey, MyApp.Language)

        Report.CreateReport()
        Report.SaveReport(ReportFileName)
        ' Opens the saved PDF with the application the shell has associated with .pdf.
        Process.Start(ReportFileName)

        MDIForm1.Cursor = Cursors.Default
        Exit Sub

ErrHand:
        MDIForm1.Cursor = Cursors.Default
        Call MsgNapakaExport(Err.Number, Err.Description, Err.Source)
    End Sub

    'Ini Files
    Public Function ReadIniFile(ByVal FileName As String, ByVal SectionName As String, ByVal KeyName As String) As String
        Dim rc As Int32
        ' The buffer holds 1024 characters, so longer values come back cut off by the API to fit
        ' the buffer.
        Dim ip_cBufferValue As String = Space(1024)

        ' An empty key name returns "" without calling the API; a missing section or key also
        ' gives "" through the empty default.
        If KeyName <> "" Then
            'Read
            rc = GetPrivateProfileString(SectionName, KeyName, "", ip_cBufferValue, ip_cBufferValue.Length(), LTrim(RTrim(FileName)))
            ' rc is the number of characters copied, so the padding spaces of the buffer are cut
            ' off.
            If rc > 0 Then Return ip_cBufferValue.Substring(0, rc)
        End If

        Return ""
    End Function

    Public Sub WriteIniFile(ByVal FileName As String, ByVal SectionName As String, ByVal KeyName As String, ByVal Value As String)
        ' Creates the file, section or key when missing; an empty KeyName writes nothing.
        If KeyName <> "" Then WritePrivateProfileString(SectionName, KeyName, Value, LTrim(RTrim(FileName)))
    End Sub

    'Other
    Public Sub ConvertDDFtoDD2_Energy(ByVal Db As OleDb.OleDbConnection, ByVal MemoryType As Byte)
        Dim IZhodnaEnota As Byte
        Dim IZhodniOblikaIzpisa As Short
        Dim Command As OleDb.OleDbCommand
        Dim MyReader As OleDb.OleDbDataReader
        Dim CurCommand As OleDb.OleDbCommand
        Dim OutValue As String
        Dim CurValue As Object

        ' Each of the four energy channels i = 0..3 is read from E_unit{i} and E_stat{i} and
        ' written as a new row E_En{i+1}. A channel without E_unit keeps unit 1 and format 0, and
        ' its row is still written.
        For i As Byte = 0 To 3
            IZhodnaEnota = 1
            IZhodniOblikaIzpisa = 0
            OutValue = ""

            'Energy Units
            '_________________________________________________________________________________________________________
            Command = New OleDb.OleDbCommand("SELECT * FROM Setting WHERE Param=?", Db)
            Command.Parameters.AddWithValue("@Param", "E_unit" & i)
            MyReader = Command.ExecuteReader()
            If MyReader.HasRows Then
                MyReader.Read()
                'IZhodnaEnota
                '........................................................................................
                CurValue = MyReader("Value")
                ' CurValue is compared by late binding; values other than 0 to 3 keep the default
                ' unit 1, e.g. 1 gives 3.
                If CurValue = 0 Then
                    IZhodnaEnota = 1
                ElseIf CurValue = 1 Then
                    IZhodnaEnota = 3
                ElseIf CurValue = 2 Then
                    IZhodnaEnota = 2
                ElseIf CurValue = 3 Then
                    IZhodnaEnota = 16
                End If

                'IZhodniOblikaIzpisa 
                '........................................................................................
                Command = New OleDb.OleDbCommand("SELECT * FROM Setting WHERE Param=?", Db)
                Command.Parameters.AddWithValue("@Param", "E_stat" & i)
                MyReader = Command.ExecuteReader()
                If MyReader.HasRows Then
                    MyReader.Read()
                    IZhodniOblikaIzpisa = MyReader("Value")

                    ' Only units 1 and 2 remap formats 0 and 1; other formats keep their stored
                    ' value.
                    Select Case IZhodnaEnota
                        Case 1
                            If IZhodniOblikaIzpisa = 0 Then IZhodniOblikaIzpisa = 9
                            If IZhodniOblikaIzpisa = 1 Then IZhodniOblikaIzpisa = 6
                        Case 2
                            If IZhodniOblikaIzpisa = 0 Then IZhodniOblikaIzpisa = 3
                            If IZhodniOblikaIzpisa = 1 Then IZhodniOblikaIzpisa = 12
                        Case 16
                            ' Unit 16 is replaced by the format plus 13, e.g. format 2 gives unit
                            ' 15, while the format itself keeps its stored value.
                            IZhodnaEnota = IZhodniOblikaIzpisa + 13
                    End Select
                End If
            End If

            'SAVE TO DATABASE
            '________________________________________________________________________________________________________
            If MemoryType = 1 Then
                ' For memory type 1 only the format is stored, raised by &H80 when the unit is 2,
                ' e.g. format 3 becomes 131.
                If IZhodnaEnota = 2 Then IZhodniOblikaIzpisa += &H80
                OutValue = DecodeSettMeas.CodeHex(IZhodniOblikaIzpisa, 4, "")
            Else
                ' Other memory types store the unit code followed by the format code in one value.
                OutValue = DecodeSettMeas.CodeHex(IZhodnaEnota, 4, "") & DecodeSettMeas.CodeHex(IZhodniOblikaIzpisa, 4, "")
            End If

            'Write to Database
            Dim SQLString As String = "INSERT INTO [Setting] ([Param],[Value]) VALUES (?,?)"
            CurCommand = New OleDb.OleDbCommand(SQLString, Db)
            CurCommand.Parameters.AddWithValue("@Param", "E_En" & (i + 1))
            CurCommand.Parameters.AddWithValue("@Value", OutValue)
            CurCommand.ExecuteNonQuery()
        Next i
    End Sub

    Public Sub ConvertDDFtoDD2_TextValues(ByVal Db As OleDb.OleDbConnection, ByVal Key As String)
        Dim Command As OleDb.OleDbCommand
        Dim MyReader As OleDb.OleDbDataReader
        Dim CurCommand As OleDb.OleDbCommand
        Dim OutValue As String

        'Does parameter exist ?
        '_________________________________________________________________________________________________________
        Command = New OleDb.OleDbCommand("SELECT * FROM Setting WHERE Param=?", Db)
        Command.Parameters.AddWithValue("@Param", Key)
        MyReader = Command.ExecuteReader()
        ' Read runs before HasRows is checked; a missing key exits with no change.
        MyReader.Read()
        If Not MyReader.HasRows Then Exit Sub

        'Value
        '........................................................................................
        OutValue = DecodeSettMeas.CodeHex(MyReader("Value") & "", 0, "Str")
        If OutValue <> "" Then
            Dim SQLString As String = "UPDATE Setting SET [Value] = ? WHERE Param=?"
            CurCommand = New OleDb.OleDbCommand(SQLString, Db)
            CurCommand.Parameters.AddWithValue("@Value", OutValue)
            CurCommand.Parameters.AddWithValue("@Param", Key)
            CurCommand.ExecuteNonQuery()
        End If
    End Sub

    Public Function ConvertDDFtoDD2(ByRef FileName As String) As Boolean
        ' The user confirms first; then SaveDataFile copies the .ddf to the chosen .dd2, and every
        ' later step changes only that copy, never the source.
        If Not MsgConvertDataFile() Then Return False
        Dim NewFileName As String = FileName
        Dim CurCommand As OleDb.OleDbCommand

        'Save .DD2
        If Not SaveDataFile(NewFileName, False, True) Then Return False

        ' Set after the copy, so errors from here on close the connection, hide the status bar and
        ' return False.
        On Error GoTo Err
        ' The maximum of 8 matches the steps for memory types 1 and 2: four common steps plus
        ' three extra for type 1 and one at the end, or one plus three for type 2.
        Call MdiStatusBar_Ini("Convert", 8, ProgressBarStyle.Blocks)

        'Create connection
        Dim myConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & NewFileName)
        myConnection.Open()

        Dim SQLString As String
        Dim MyReader As OleDb.OleDbDataReader

        'Alter all columns + Update Setting
        SQLString = "ALTER TABLE [Setting] ALTER COLUMN [Value] TEXT(80)"
        CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
        CurCommand.ExecuteNonQuery()
        Call MdiStatusBar_Povecaj(1)

        'Memory Type
        '_________________________________________________________________________________________________________
        Dim Command As OleDb.OleDbCommand = New OleDb.OleDbCommand("SELECT * FROM Setting WHERE Param='Type'", myConnection)
        MyReader = Command.ExecuteReader()
        MyReader.Read()
        Dim TypeOM As String = MyReader("Value")
        ' An unknown Type raises here and ends in Err with the partly converted copy left as it
        ' is.
        Dim MemoryType As Byte = MySMA.Devices(TypeOM).Memory
        Call MdiStatusBar_Povecaj(1)

        If MemoryType = 1 Then
            Call MdiStatusBar_Povecaj(1)
        End If

        'Date
        '_________________________________________________________________________________________________________
        Command = New OleDb.OleDbCommand("SELECT * FROM Setting WHERE Param='Date'", myConnection)
        MyReader = Command.ExecuteReader()
        MyReader.Read()
        ' Only a date that does not already parse is converted; its text is cut into four
        ' 4-character pieces, characters 1–4, 5–8, 9–12 and 13–16.
        If Not IsDate(MyReader("Value")) Then
            SQLString = "UPDATE Setting SET [Value] = ? WHERE Param='Date'"
            CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
            CurCommand.Parameters.AddWithValue("@Value", DecodeSettMeas.Decode_DateTime_Memory(Mid(MyReader("Value"), 1, 4), Mid(MyReader("Value"), 5, 4), Mid(MyReader("Value"), 9, 4), Mid(MyReader("Value"), 13, 4)))
            CurCommand.ExecuteNonQuery()
        End If
        Call MdiStatusBar_Povecaj(1)

        If MemoryType = 1 Then
            Call MdiStatusBar_Povecaj(1)
        End If

        'Version
        '_________________________________________________________________________________________________________
        SQLString = "UPDATE Setting SET [Value] = '2.0' WHERE Param='Version'"
        CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
        CurCommand.ExecuteNonQuery()

        ConvertDDFtoDD2_TextValues(myConnection, "I_Type")
        ConvertDDFtoDD2_TextValues(myConnection, "S_Desc1")
        ConvertDDFtoDD2_TextValues(myConnection, "S_Desc2")
        ConvertDDFtoDD2_TextValues(myConnection, "S_Desc5")
        ConvertDDFtoDD2_TextValues(myConnection, "S_Currency")
        Call MdiStatusBar_Povecaj(1)

        If MemoryType = 1 Then
            Call MdiStatusBar_Povecaj(1)
        End If

        'Energy Format
        '_________________________________________________________________________________________________________
        ConvertDDFtoDD2_Energy(myConnection, MemoryType)

        'OpenDatabase - SQLDatabase
        '_________________________________________________________________________________________________________
        If MemoryType = 2 Then
            ConvertDDFtoDD2_TextValues(myConnection, "I_SerNo")

            SQLString = "INSERT INTO [Setting] ([Param],[Value]) VALUES ('I_Out_01','0009')"
            CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
            CurCommand.ExecuteNonQuery()

            SQLString = "INSERT INTO [Setting] ([Param],[Value]) VALUES ('I_Out_02','0009')"
            CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
            CurCommand.ExecuteNonQuery()

            SQLString = "INSERT INTO [Setting] ([Param],[Value]) VALUES ('I_Out_03','0009')"
            CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
            CurCommand.ExecuteNonQuery()

            SQLString = "INSERT INTO [Setting] ([Param],[Value]) VALUES ('I_Out_04','0009')"
            CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
            CurCommand.ExecuteNonQuery()

            SQLString = "INSERT INTO [Setting] ([Param],[Value]) VALUES ('I_Out_A','0000')"
            CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
            CurCommand.ExecuteNonQuery()

            SQLString = "INSERT INTO [Setting] ([Param],[Value]) VALUES ('I_Out_B','0000')"
            CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
            CurCommand.ExecuteNonQuery()
            Call MdiStatusBar_Povecaj(1)

            'QualityReportStyle
            '_________________________________________________________________________________________________________
            'Q_Data
            '........................................................................................
            If MySMA.Devices(TypeOM).QualityReportStyle > 0 Then
                'add StartMili
                SQLString = "ALTER TABLE [Q_Data] ADD [StartMili] INT"
                CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
                CurCommand.ExecuteNonQuery()

                'update StartMili
                SQLString = "UPDATE Q_Data SET [StartMili] = '0'"
                CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
                CurCommand.ExecuteNonQuery()

                'add EndMili
                SQLString = "ALTER TABLE [Q_Data] ADD [EndMili] INT"
                CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
                CurCommand.ExecuteNonQuery()

                'update EndMili
                SQLString = "UPDATE Q_Data SET [EndMili] = '0'"
                CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
                CurCommand.ExecuteNonQuery()

                'add Flag
                SQLString = "ALTER TABLE [Q_Data] ADD [Flag] BIT"
                CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
                CurCommand.ExecuteNonQuery()
                Call MdiStatusBar_Povecaj(1)

                'End = End + T_Stamp
                SQLString = "UPDATE Q_Data SET [End] = [T_Stamp] + [End]"
                CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
                CurCommand.ExecuteNonQuery()

                'T_Stamp = T_Stamp + Start
                SQLString = "UPDATE Q_Data SET [T_Stamp] = [T_Stamp] + [Start]"
                CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
                CurCommand.ExecuteNonQuery()

                'Drop Index 1
                SQLString = "DROP INDEX [Index1] ON [Q_Data]"
                CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
                CurCommand.ExecuteNonQuery()

                'Drop Start
                SQLString = "ALTER TABLE [Q_Data] DROP COLUMN [Start]"
                CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
                CurCommand.ExecuteNonQuery()
                Call MdiStatusBar_Povecaj(1)

                'Q_Report 
                '........................................................................................
                'Quality events and Log are switched, we need to switch the parameter number
                Command = New OleDb.OleDbCommand("SELECT * FROM Q_Report WHERE Parameter=70", myConnection)
                MyReader = Command.ExecuteReader()
                Call MdiStatusBar_Povecaj(1)
                If MyReader.HasRows Then
                    'Update Q_Report
                    SQLString = "UPDATE Q_Report SET [Parameter] = 72 WHERE Parameter=71"
                    CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
                    CurCommand.ExecuteNonQuery()

                    SQLString = "UPDATE Q_Report SET [Parameter] = 71 WHERE Parameter=70"
                    CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
                    CurCommand.ExecuteNonQuery()

                    'Update Q_Data
                    SQLString = "UPDATE Q_Data SET [Code] = 72 WHERE Code=71"
                    CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
                    CurCommand.ExecuteNonQuery()

                    SQLString = "UPDATE Q_Data SET [Code] = 71 WHERE Code=70"
                    CurCommand = New OleDb.OleDbCommand(SQLString, myConnection)
                    CurCommand.ExecuteNonQuery()
                End If
            Else
                Call MdiStatusBar_Povecaj(3)
            End If
        Else
            ' One step for memory types other than 2, matching the single step of the I_Out
            ' inserts.
            Call MdiStatusBar_Povecaj(1)
        End If

        myConnection.Close()
        myConnection.Dispose()
        myConnection = Nothing

        ' The caller gets the new path only on success.
        FileName = NewFileName
        Call MdiStatusBar_Hide()
        Return True
        Exit Function
Err:
        If Not IsNothing(myConnection) Then myConnection.Close()
        Call MdiStatusBar_Hide()
        Call MsgNapakaFileConvert(Err.Number, Err.Description, Err.Source)
        Return False
    End Function

    'Last Files
    '_________________________________________________________________________________________________________
    Public Sub LastFilesAdd(ByVal FileName As String)
        Dim StackCol As New Collection
        ' An empty name leaves the menu unchanged.
        If FileName = "" Then Exit Sub

        Try
            'Move Elements from Menu to Collection
            For Each mnuItem As Object In MDIForm1.FileMenu.DropDownItems
                If mnuItem.Name Like "mnuFile*" And mnuItem.Text <> "" Then
                    ' A tag that appears twice makes Add raise, and the Catch below drops the
                    ' whole update.
                    StackCol.Add(New ComboItem(mnuItem.Tag, mnuItem.Text), mnuItem.Tag)
                End If
            Next

            'If new opened file exists in collection
            If StackCol.Contains(FileName) Then StackCol.Remove(FileName)

            'Add new element to collection as the first; Before needs an element to stand before
            If StackCol.Count > 0 Then
                StackCol.Add(New ComboItem(FileName, Funkcije.DatotekaKratkoIme(FileName, 40)), FileName, 1)
            Else
                StackCol.Add(New ComboItem(FileName, Funkcije.DatotekaKratkoIme(FileName, 40)), FileName)
            End If

            'Remove LastElement in collection
            If StackCol.Count > 5 Then StackCol.Remove(6)

            'Add Elements from Collection to Menu 
            Dim ItemNumber As Byte

            'Add Elements to Menu
            For Each mnuItem As Object In MDIForm1.FileMenu.DropDownItems
                If mnuItem.Name Like "mnuFile*" Then
                    ' The slot number is the last character of the item name, e.g. "mnuFile3"
                    ' shows entry 3; slots above the count keep their old text and visibility.
                    ItemNumber = Right(mnuItem.Name, 1)
                    If ItemNumber <= StackCol.Count Then
                        'Write Text in Menu
                        mnuItem.Text = StackCol.Item(ItemNumber).ToString()

                        'Write FileName in TAG
                        mnuItem.Tag = StackCol.Item(ItemNumber).Key

                        mnuItem.Visible = True
                    End If
                End If
            Next

            If StackCol.Count > 0 Then MDIForm1.SeparatorLastFiles.Visible = True
        Catch
        End Try
    End Sub

    'SaveFile---------------------------
    Public Function IsFileReadOnly(ByVal FileName As String) As Boolean
        ' An empty or missing file counts as writable, so new targets pass the dialog loops.
        If FileName = "" Then Return False
        If System.IO.File.Exists(FileName) = False Then Return False

        Dim attr As System.IO.FileAttributes
        attr = IO.File.GetAttributes(FileName)
        Return (attr And IO.FileAttributes.ReadOnly) <> 0
    End Function

    Public Sub DeleteFile(ByVal FileName As String)
        ' File.Delete raises when the file cannot be removed; callers rely on their own error
        ' handlers.
        If System.IO.File.Exists(FileName) Then System.IO.File.Delete(FileName)
    End Sub

    Public Sub CreateDirectory(ByVal Path As String)
        ' Creation errors are swallowed, so the caller goes on whether or not the folder exists.
        If System.IO.Directory.Exists(Path) Then Exit Sub

        Try
            System.IO.Directory.CreateDirectory(Path)
        Catch ex As Exception
        End Try
    End Sub

    Public Function DirectoryIsWriteAccess(ByVal Path As String) As Boolean
        Dim dir As IO.DirectoryInfo
        Dim bIsReadOnly As Boolean

        If Not System.IO.Directory.Exists(Path) Then Return False

        dir = My.Computer.FileSystem.GetDirectoryInfo(Path)
        ' Only the ReadOnly attribute is checked, not access rights, and a missing folder gives
        ' False.
        bIsReadOnly = (dir.Attributes And IO.FileAttributes.ReadOnly) > 0

        Return Not (bIsReadOnly)
    End Function

End Module
