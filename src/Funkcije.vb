''' <summary>
''' Shared helpers: text fields, short file names, the status-bar progress and the menu state.
''' </summary>
Module Funkcije
    ''' <summary>The Index-th (1-based) field of Text split by Delim; "" when there is none.</summary>
    Public Function IzlusciNiz(ByVal Delim As String, ByVal Text As String, ByVal Index As Integer) As String
        Dim Fields() As String = Split(Text, Delim)
        If Index < 1 Or Index > Fields.Length Then Return ""
        Return Fields(Index - 1)
    End Function

    ''' <summary>
    ''' FileName unchanged when it fits MaxLen, else root + "..." + the tail of folders that fits,
    ''' the file name always kept, e.g. "/.../Data/Log.dd2".
    ''' </summary>
    Public Function DatotekaKratkoIme(ByVal FileName As String, ByVal MaxLen As Integer) As String
        If FileName.Length <= MaxLen Then Return FileName

        Dim Root As String = IO.Path.GetPathRoot(FileName)
        Dim Folder As String = IO.Path.GetDirectoryName(FileName)
        Dim Tail As String = IO.Path.DirectorySeparatorChar & IO.Path.GetFileName(FileName)
        Do While Folder IsNot Nothing AndAlso Folder.Length > Root.Length
            Dim Longer As String = IO.Path.DirectorySeparatorChar & IO.Path.GetFileName(Folder) & Tail
            If (Root & "..." & Longer).Length > MaxLen Then Exit Do
            Tail = Longer
            Folder = IO.Path.GetDirectoryName(Folder)
        Loop
        Return Root & "..." & Tail
    End Function

    'MDI status bar
    Public Sub MdiStatusBar_Ini(ByVal Text As String, ByVal Maximum As Integer, ByVal Style As ProgressBarStyle)
        MDIForm1.StatusText.Text = Text
        With MDIForm1.StatusProgress
            .Value = 0
            .Maximum = Maximum
            .Style = Style
            .Visible = True
        End With
        MDIForm1.Refresh()
    End Sub

    Public Sub MdiStatusBar_Povecaj(ByVal Steps As Integer)
        With MDIForm1.StatusProgress
            .Value = Math.Min(.Value + Steps, .Maximum)
        End With
    End Sub

    Public Sub MdiStatusBar_Hide()
        MDIForm1.StatusText.Text = ""
        MDIForm1.StatusProgress.Visible = False
    End Sub

    ''' <summary>
    ''' Enables the File menu items that the active window and the open files allow.
    ''' </summary>
    Public Sub ZakleniToolbarMDI()
        Dim Child As String = ""
        If MDIForm1.ActiveMdiChild IsNot Nothing Then Child = MDIForm1.ActiveMdiChild.Name
        Dim DataOpen As Boolean = frmAnalize.lblInfo.Text <> ""

        MDIForm1.mnuSave.Enabled = (Child = "frmNastavitve" Or Child = "frmAnalize")
        MDIForm1.mnuSaveAs.Enabled = MDIForm1.mnuSave.Enabled
        MDIForm1.mnuExport.Enabled = DataOpen
        MDIForm1.mnuReport.Enabled = DataOpen AndAlso frmAnalize.PageQuality.SelectedReportKey <> ""
        MDIForm1.mnuSaveMeas.Enabled = MyMeasurements.Values.Rows.Count > 0
    End Sub
End Module

Public Class ComboItem
    Public Key As Object
    Private Text As String

    Public Sub New(ByVal Key As Object, ByVal Text As String)
        Me.Key = Key
        Me.Text = Text
    End Sub

    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class
