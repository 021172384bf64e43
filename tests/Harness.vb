Imports System.IO
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program through its own Sub Main on a UI thread, once for all tests, and runs each
''' test there. Message boxes are answered by Answer and kept in Messages, so none shows.
''' </summary>
Module Harness
    Public Messages As New List(Of String)
    Public Answer As MsgBoxResult = MsgBoxResult.Yes
    Private Main As Form, Started As Boolean

    Public ReadOnly Property Forms As Global.MSET2.My.MyProject.MyForms
        Get
            Return Global.MSET2.My.MyProject.Forms
        End Get
    End Property

    Public Sub Ui(ByVal Test As Action)
        If Not Started Then Start()
        Started = True
        Dim Failure As Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
        Messages.Clear()
        Answer = MsgBoxResult.Yes
        Main.Invoke(New MethodInvoker(Sub()
                                          Try
                                              Test()
                                          Catch ex As Exception
                                              Failure = Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)
                                          End Try
                                      End Sub))
        If Failure IsNot Nothing Then Failure.Throw()
    End Sub

    Private Sub Start()
        Sporocila.Odgovor = Function(Prompt)
                                Messages.Add(Prompt)
                                Return Answer
                            End Function
        Dim Program As New Thread(AddressOf xb_Deklaracije.Main) With {.IsBackground = True}
        Program.SetApartmentState(ApartmentState.STA)
        Program.Start()
        For i As Integer = 1 To 300
            Thread.Sleep(100)
            Try
                Main = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(Window) TypeOf Window Is MDIForm1 AndAlso Window.IsHandleCreated)
            Catch
            End Try
            If Main IsNot Nothing Then Exit For
        Next
    End Sub

    ''' <summary>Writes Text to a new file of a new temporary folder and returns its path.</summary>
    Public Function NewFile(ByVal Name As String, ByVal Text As String) As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "mset2-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, Name), Text)
        Return Path.Combine(Folder, Name)
    End Function

    Public Const Msf As String = "[Main]" & vbCrLf & "Version=1.00" & vbCrLf & "Type=FPC420" & vbCrLf & "[Source]" & vbCrLf & "SerNo=12345" & vbCrLf &
        "[Settings]" & vbCrLf & "M_Count_A=0001" & vbCrLf & "M_Time_A=003C" & vbCrLf & "S_Desc1=Plant" & vbCrLf

    ''' <summary>An SD card file: records on 5, 6 and 7 March 2024 10:00 UTC, quality reports of
    ''' 10 January 2025 and 1 December 2024, limit Q_Lim_Volt 96 against the default 95.</summary>
    Public Const Mmc As String = "[Setting]" & vbLf & "Type=FPC230" & vbLf & "I_SoftVer=0069" & vbLf & "Date=2024-03-08 12:00:00" & vbLf &
        "M_Count_A=0001" & vbLf & "M_Time_A=003C" & vbLf & "Q_Standard=0001" & vbLf & "Q_Lim_Volt=0060" & vbLf & "Q_Lim_Freq=0063" & vbLf &
        "[RecordsA]" & vbLf & "T_Stamp;U1;I1" & vbLf & "1709632800;230.1;5.2" & vbLf & "1709719200;229.8;4.9" & vbLf & "1709805600;231;5" & vbLf &
        "[Q_Report]" & vbLf & "T_Stamp;Parameter;Value" & vbLf & "1736467200;1;9990" & vbLf & "1736467200;2;9400" & vbLf & "1733011200;1;10000" & vbLf

    ''' <summary>Makes a .dd2 from Mmc through clsMemory.ReadSD and opens it as Datoteka does.</summary>
    Public Function OpenMmc() As String
        Dim Dd2 As String = Path.ChangeExtension(NewFile("Card.mmc", Mmc), ".dd2")
        Assert.True(New clsMemory().ReadSD(Path.ChangeExtension(Dd2, ".mmc"), Dd2))
        Assert.True(OpenDataFile(Dd2))
        Return Dd2
    End Function
End Module
