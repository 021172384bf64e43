''' <summary>
''' The program's message boxes, with ResLang text and MyApp.Name as title.
''' </summary>
Module Sporocila
    ''' <summary>
    ''' When set, answers every message box in place of the user (the tests set it); Nothing in the
    ''' program, so every box shows.
    ''' </summary>
    Friend Odgovor As Func(Of String, MsgBoxResult)

    ''' <summary>Every message box of the program, Datoteka's included, comes through here.</summary>
    Public Function MsgBox(ByVal Prompt As String, ByVal Buttons As MsgBoxStyle, ByVal Title As String) As MsgBoxResult
        ' With Odgovor set, no box appears and Buttons and Title are ignored; the answer depends
        ' only on the prompt, so a test's Func must return the value the caller checks, e.g. Yes
        ' for the convert questions.
        If Odgovor IsNot Nothing Then Return Odgovor(Prompt)
        ' Interaction is named in full because this module's own MsgBox hides it; an unqualified
        ' call would call this function again.
        Return Interaction.MsgBox(Prompt, Buttons, Title)
    End Function

    ''' <summary>
    ''' Text is appended directly to the resource text, so a caller that wants a new line must start
    ''' Text with vbCrLf, as MsgSettingsNotSaved does.
    ''' </summary>
    Private Function Vprasaj(ByVal Key As String, Optional ByVal Text As String = "") As MsgBoxResult
        Return MsgBox(ResLang.GetString(Key) & Text, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, MyApp.Name)
    End Function

    Public Function MsgSettingsNotSaved(ByVal Text As String) As MsgBoxResult
        ' The raw result is returned, so the caller can act on No as well as on Yes.
        Return Vprasaj("Res99_01_Msg_01", vbCrLf & Text)
    End Function

    Public Function MsgConvertSDFile() As Boolean
        ' Only Yes gives True; No, or any other answer Odgovor returns, gives False.
        Return Vprasaj("Res99_01_Msg_02") = MsgBoxResult.Yes
    End Function

    Public Function MsgConvertDataFile() As Boolean
        Return Vprasaj("Res99_01_Msg_03") = MsgBoxResult.Yes
    End Function

    Public Sub MsgReadOnlyFile()
        MsgBox(ResLang.GetString("Res99_02_Err_File_03"), MsgBoxStyle.Information, MyApp.Name)
    End Sub

    Public Sub MsgFileAlreadyOpened(ByVal FileName As String)
        MsgBox(ResLang.GetString("Res99_02_Err_File_04") & vbCrLf & FileName, MsgBoxStyle.Information, MyApp.Name)
    End Sub

    Public Sub MsgDatotekaNapacnaVerzija()
        MsgBox(ResLang.GetString("Res99_02_Err_File_05"), MsgBoxStyle.Information, MyApp.Name)
    End Sub

    'Error boxes
    Private Sub MsgNapaka(ByVal Key As String, ByVal Number As Integer, ByVal Description As String, ByVal Source As String)
        ' The box reads: resource text, a new line, then the description followed by number and
        ' source in brackets, e.g. "Description (53, Src)".
        MsgBox(ResLang.GetString(Key) & vbCrLf & Description & " (" & Number & ", " & Source & ")", MsgBoxStyle.Critical, MyApp.Name)
    End Sub

    ''' <summary>
    ''' The five public error boxes differ only in their resource key.
    ''' </summary>
    Public Sub MsgNapakaOdpri(ByVal Number As Integer, ByVal Description As String, ByVal Source As String)
        MsgNapaka("Res99_02_Err_File_01", Number, Description, Source)
    End Sub

    Public Sub MsgNapakaShrani(ByVal Number As Integer, ByVal Description As String, ByVal Source As String)
        MsgNapaka("Res99_02_Err_File_06", Number, Description, Source)
    End Sub

    Public Sub MsgNapakaFileDostop(ByVal Number As Integer, ByVal Description As String, ByVal Source As String)
        MsgNapaka("Res99_02_Err_File_07", Number, Description, Source)
    End Sub

    Public Sub MsgNapakaFileConvert(ByVal Number As Integer, ByVal Description As String, ByVal Source As String)
        MsgNapaka("Res99_02_Err_File_08", Number, Description, Source)
    End Sub

    Public Sub MsgNapakaExport(ByVal Number As Integer, ByVal Description As String, ByVal Source As String)
        MsgNapaka("Res99_02_Err_File_10", Number, Description, Source)
    End Sub
End Module
