''' <summary>
''' Device data from SMA.xml: devices, their gammas, the quality standards' default limits and
''' the quality report's parameters.
''' </summary>
Public Class clsSMA
    ''' <summary>
    ''' Add throws on a repeated Name, so a duplicate entry in SMA.xml stops the constructor.
    ''' </summary>
    Public Devices As New Dictionary(Of String, objDevice)
    Public DevGamas As New Dictionary(Of String, objDevGama)
    Public QualityDefaults As New Dictionary(Of Integer, objQualityDefault)
    Public QualityParams As New List(Of objQualityParam)

    Public Sub New(ByVal FileName As String)
        Dim Xml As New Xml.XmlDocument
        Xml.Load(FileName)

        For Each Node As Xml.XmlElement In Xml.SelectNodes("/SMA/Gama")
            ' GetAttribute gives "" for a missing attribute, and "" cannot convert to Integer, so
            ' every Gama needs VerS_Dec.
            DevGamas.Add(Node.GetAttribute("Name"), New objDevGama With {.VerS_Dec = Node.GetAttribute("VerS_Dec")})
        Next
        For Each Node As Xml.XmlElement In Xml.SelectNodes("/SMA/Device")
            Devices.Add(Node.GetAttribute("Name"), New objDevice With {.Type = Node.GetAttribute("Type"), .Gama = Node.GetAttribute("Gama"),
                        .Memory = Node.GetAttribute("Memory"), .QualityReportStyle = Node.GetAttribute("QualityReportStyle")})
        Next
        For Each Node As Xml.XmlElement In Xml.SelectNodes("/SMA/Quality")
            Dim Standard As New objQualityDefault With {.Name = Node.GetAttribute("Name")}
            ' Limit values stay as text, because ValidateDefaultValeus compares them as text.
            For Each Limit As Xml.XmlElement In Node.SelectNodes("Limit")
                Standard.Limits.Add(Limit.GetAttribute("Key"), Limit.GetAttribute("Value"))
            Next
            ' Keyed by the Standard attribute converted to Integer, not by Name.
            QualityDefaults.Add(Node.GetAttribute("Standard"), Standard)
        Next
        For Each Node As Xml.XmlElement In Xml.SelectNodes("/SMA/Param")
            ' P100 goes through Val, so a missing value gives 0; Percent is True only for exactly
            ' "1".
            QualityParams.Add(New objQualityParam With {.Key = Node.GetAttribute("Key"), .Text = Node.GetAttribute("Text"),
                              .LimitKey = Node.GetAttribute("LimitKey"), .UnitKey = Node.GetAttribute("UnitKey"),
                              .SortIndex = Node.GetAttribute("SortIndex"), .P100 = Val(Node.GetAttribute("P100")),
                              .Percent = Node.GetAttribute("Percent") = "1"})
        Next
    End Sub
End Class

Public Class objDevice
    Public Type As String, Gama As String
    Public Memory As Byte, QualityReportStyle As Byte
End Class

Public Class objDevGama
    Public VerS_Dec As Integer
End Class

Public Class objQualityDefault
    Public Name As String
    Public Limits As New Dictionary(Of String, String)

    ''' <summary>False when a setting of the standard's limits differs from its default.</summary>
    Public Function ValidateDefaultValeus(ByVal Settings As Dictionary(Of String, objSetting)) As Boolean
        For Each Limit As KeyValuePair(Of String, String) In Limits
            ' A limit with no matching setting counts as default; the comparison uses
            ' objSetting.Text, so a value of "003C" matches a limit of "60".
            If Settings.ContainsKey(Limit.Key) AndAlso Settings(Limit.Key).Text <> Limit.Value Then Return False
        Next
        Return True
    End Function
End Class
