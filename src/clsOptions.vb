''' <summary>
''' [Options] of MSET2.ini; a missing file or key gives the default.
''' </summary>
Public Class clsOptions
    Public PathSettings As String

    Public Sub New(ByVal IniFile As String)
        PathSettings = ReadIniFile(IniFile, "Options", "PathSettings")
        If PathSettings = "" Then PathSettings = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "MSET2")
    End Sub
End Class

''' <summary>
''' The user's own devices: [MyDevices] 1=SerNo, 2=... of MSET2.ini, each with a [SerNo] section.
''' </summary>
Public Class clsMyDevices
    Public Devices As New Dictionary(Of String, objMyDevice)

    Public Sub New(ByVal IniFile As String)
        Dim i As Integer = 1
        Dim SerNo As String = ReadIniFile(IniFile, "MyDevices", "1")
        Do While SerNo <> ""
            Devices(SerNo) = New objMyDevice With {.PathDefaultFolder = ReadIniFile(IniFile, SerNo, "PathDefaultFolder")}
            i += 1
            SerNo = ReadIniFile(IniFile, "MyDevices", CStr(i))
        Loop
    End Sub
End Class

Public Class objMyDevice
    Public PathDefaultFolder As String
End Class
