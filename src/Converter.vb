Namespace Converter
    ''' <summary>
    ''' Reads a binary settings file (.bsf): "FPC" followed by the deflated text of the settings.
    ''' </summary>
    Public Class Converter
        Public Shared Function Convert(ByVal Data As Byte()) As Byte()
            Using Input As New IO.MemoryStream(Data, 3, Data.Length - 3),
                Zip As New IO.Compression.DeflateStream(Input, IO.Compression.CompressionMode.Decompress),
                Output As New IO.MemoryStream
                Zip.CopyTo(Output)
                Return Output.ToArray()
            End Using
        End Function
    End Class
End Namespace
