''' <summary>
''' Decodes and codes the values the meter stores as hexadecimal registers.
''' </summary>
Module DecodeSettMeas
    ''' <summary>Value / 10^VerS_Dec with that many decimals, e.g. 105, 2 gives "1.05".</summary>
    Public Function Decode_SoftVer(ByVal Value As Integer, ByVal VerS_Dec As Integer) As String
        Return (Value / 10 ^ VerS_Dec).ToString("F" & VerS_Dec, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Four 4-hex-digit registers: year; month·256+day; hour·256+minute; second·256.
    ''' </summary>
    Public Function Decode_DateTime_Memory(ByVal R1 As String, ByVal R2 As String, ByVal R3 As String, ByVal R4 As String) As Date
        Dim R2Dec As Integer = Convert.ToInt32(R2, 16), R3Dec As Integer = Convert.ToInt32(R3, 16)
        Return New Date(Convert.ToInt32(R1, 16), R2Dec \ 256, R2Dec Mod 256, R3Dec \ 256, R3Dec Mod 256, Convert.ToInt32(R4, 16) \ 256)
    End Function

    ''' <summary>
    ''' Value as upper-case hex padded to Length digits; with Type "Str" each character as two hex
    ''' digits (Length 0: as long as needed). "" for an empty value.
    ''' </summary>
    Public Function CodeHex(ByVal Value As Object, ByVal Length As Integer, ByVal Type As String) As String
        If CStr(Value) = "" Then Return ""
        If Type <> "Str" Then Return Hex(Value).PadLeft(Length, "0"c)

        Dim Out As New System.Text.StringBuilder
        For Each Character As Char In CStr(Value)
            Out.Append(Hex(AscW(Character)).PadLeft(2, "0"c))
        Next
        Return Out.ToString.PadRight(Length, "0"c)
    End Function
End Module
