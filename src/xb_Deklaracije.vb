''' <summary>
''' The program's globals and its start.
''' </summary>
Module xb_Deklaracije
    Public MyApp As objMyApp
    ''' <summary>
    ''' Looks up the "MSET2.Lang" resources in this assembly; each GetString call may pass a
    ''' culture, as objReportGenerator does.
    ''' </summary>
    Public ResLang As New Resources.ResourceManager("MSET2.Lang", GetType(xb_Deklaracije).Assembly)
    Public MySettings As clsSettings
    Public MySMA As clsSMA
    Public MyDevices As clsMyDevices
    Public MyOptions As clsOptions
    Public MyAnalyzes As clsAnalyzes
    Public MyMeasurements As clsMeasurements
    Public MyFlash As clsMemory

    Public Sub Main()
        ' The globals must exist before Application.Run, because the forms read them as soon as
        ' they load.
        Call CreateGlobals()
        Application.EnableVisualStyles()
        Application.Run(MDIForm1)
    End Sub

    ''' <summary>
    ''' Creates the globals; SMA.xml and MSET2.ini are read from the program's folder.
    ''' </summary>
    Public Sub CreateGlobals()
        ' The folder of the assembly is used, not the current directory, so the ini and xml files
        ' are found wherever the program is started.
        Dim AppPath As String = IO.Path.GetDirectoryName(GetType(xb_Deklaracije).Assembly.Location)
        Dim IniFile As String = IO.Path.Combine(AppPath, "MSET2.ini")

        ' The language is taken from the current UI culture at start.
        MyApp = New objMyApp With {.Name = My.Application.Info.Title, .Language = Globalization.CultureInfo.CurrentUICulture.Name}
        MySMA = New clsSMA(IO.Path.Combine(AppPath, "SMA.xml"))
        MyOptions = New clsOptions(IniFile)
        ' MyOptions and MyDevices read the same ini file.
        MyDevices = New clsMyDevices(IniFile)
        MySettings = New clsSettings
        MyAnalyzes = New clsAnalyzes
        MyMeasurements = New clsMeasurements
    End Sub
End Module

Public Class objMyApp
    Public Name As String, Language As String
End Class
